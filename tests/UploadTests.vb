' clsCommSvr: uploads, images, e-mail, manager login, customer GPS, sync log and push notifications
Public Class UploadTests

    <Fact>
    Public Sub VerifyManagerLogin_ChecksTheDecryptedPassword()
        Dim strUser As String = NewCode("U")
        ' EncryptedPwd is stored as the user's pwd. The plain ws_pass is accepted and wrong is
        ' refused, so the check compares the plain password against the stored value.
        Sql("INSERT INTO TBL_ADM_USER (user_id, pwd) VALUES (@p0, @p1)", strUser, EncryptedPwd)

        Assert.Equal("true", CallService("VerifyManagerLogin", "strUserID", strUser, "strPassword", "ws_pass"))
        Assert.Equal("false", CallService("VerifyManagerLogin", "strUserID", strUser, "strPassword", "wrong"))
    End Sub

    ' a zip holding DataSet XML of two TBL_TXN_DN rows of strRep, as entry DN.xml
    Private Function ZipOfTwoDNs(ByVal strRep As String) As Byte()
        ' The DataSet and table names become the XML root and row element names, so DN.xml holds
        ' two TBL_TXN_DN elements, each with dn_no and salesrep_code.
        Dim ds As New DataSet("NewDataSet")
        With ds.Tables.Add("TBL_TXN_DN")
            .Columns.Add("dn_no")
            .Columns.Add("salesrep_code")
            .Rows.Add("DN1", strRep)
            .Rows.Add("DN2", strRep)
        End With
        Dim objStream As New MemoryStream
        ' Passing True for leaveOpen keeps objStream usable after the archive is disposed.
        ' Disposing the archive is what writes the zip's directory, so ToArray has to run after
        ' End Using.
        Using objZip As New ZipArchive(objStream, ZipArchiveMode.Create, True)
            ds.WriteXml(objZip.CreateEntry("DN.xml").Open())
        End Using
        Return objStream.ToArray()
    End Function

    <Fact>
    Public Sub SendFile_InsertsTheRowsOnlyWhenTheLengthMatches()
        Dim strRep As String = NewCode("R")
        Dim bytZip() As Byte = ZipOfTwoDNs(strRep)
        ' the connection string names another database: the rows go into the service's own
        Dim args() As Object = {"bytFile", bytZip, "lngFileLen", bytZip.Length + 1, "strSalesRepCode", strRep, "strTableName", "TBL_TXN_DN",
                                "strConn", AppConnectionString.Replace("ws_authentication", "postgres"), "strFileName", "DN.xml", "strZipFileName", "DN.zip"}

        ' A declared length one byte more than the zip makes SendFile answer False and insert
        ' nothing.
        Assert.Equal("False", CallService("SendFile", args))
        Assert.Equal(0, Sql("SELECT dn_no FROM TBL_TXN_DN WHERE salesrep_code = @p0", strRep).Rows.Count)
        ' args(3) is the value of lngFileLen, and setting it to the real length lets the same zip
        ' through, so both rows are inserted.
        args(3) = bytZip.Length
        Assert.Equal("True", CallService("SendFile", args))
        Assert.Equal(2, Sql("SELECT dn_no FROM TBL_TXN_DN WHERE salesrep_code = @p0", strRep).Rows.Count)
    End Sub

    <Fact>
    Public Sub SendFileAndroid_InsertsTheRowsOfTheBase64Zip()
        Dim strRep As String = NewCode("R")

        ' lngFileLenght is 0 here and the call still succeeds, so unlike SendFile the length does
        ' not gate this Base64 upload.
        Assert.Equal("True", CallService("SendFileAndroid", "bytFileB64string", Convert.ToBase64String(ZipOfTwoDNs(strRep)), "lngFileLenght", 0, "strSalesRepCode", strRep,
                                         "strTableName", "TBL_TXN_DN", "strFileName", "DN.xml", "strZipFileName", "DN.zip"))
        Assert.Equal({"DN1", "DN2"}, Sql("SELECT dn_no FROM TBL_TXN_DN WHERE salesrep_code = @p0 ORDER BY dn_no", strRep).Rows.Cast(Of DataRow).Select(Function(dr) dr("dn_no")))
    End Sub

    <Fact>
    Public Sub SendImageFiles_SaveTheImageAndRecordIt()
        Dim strTxn As String = NewCode("T")
        Dim bytImage() As Byte = Guid.NewGuid().ToByteArray()

        Assert.Equal("True", CallService("SendImageFile", "bytFileB64string", Convert.ToBase64String(bytImage), "strTxnNo", strTxn, "strCatCode", "CAT", "strSubCatCode", "SUB"))
        Assert.Equal("True", CallService("SendImageSOHdrFile", "bytFileB64string", Convert.ToBase64String(bytImage), "strTxnNo", strTxn))

        ' SendImageFile names the image txn_CAT_SUB.jpg and SendImageSOHdrFile names it
        ' txn_SO_HDR.jpg. Each saves the decoded bytes under HostFolder's img folder and records
        ' one TBL_TXN_IMG row for that name.
        For Each strName In {strTxn & "_CAT_SUB.jpg", strTxn & "_SO_HDR.jpg"}
            Assert.Equal(bytImage, File.ReadAllBytes(Path.Combine(HostFolder, "img", strName)))
            Assert.Equal(1, Sql("SELECT 1 FROM TBL_TXN_IMG WHERE txn_no = @p0 AND img_name = @p1", strTxn, strName).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub uploadMSSImages_SaveTheImageAndRecordIt()
        Dim strTxn As String = NewCode("T")
        Dim bytImage() As Byte = Guid.NewGuid().ToByteArray()
        ' The values sit at odd indices, and index 13 holds strSubQuesCodePosition, which ends the
        ' saved file name, as in txn_TI_Q_S_1.jpg.
        Dim args() As Object = {"bytFileB64string", Convert.ToBase64String(bytImage), "strTxnNo", strTxn, "strSalesrepCode", "R1", "strTitleCode", "TI",
                                "strQuesCode", "Q", "strSubQuesCode", "S", "strSubQuesCodePosition", "1"}

        Assert.Equal("True", CallService("uploadMSSImage", args))
        ' Position 2 gives the V2 upload its own file name, so the two rows stay separate. V2
        ' takes the same list with visit date, customer code and customer name appended.
        args(13) = "2"
        Assert.Equal("True", CallService("uploadMSSImageV2", args.Concat({"strVisitDate", "2026-12-15", "strCustCode", "CU1", "strCustName", "Shop"}).ToArray()))

        Assert.Equal(bytImage, File.ReadAllBytes(Path.Combine(HostFolder, "img", strTxn & "_TI_Q_S_1.jpg")))
        Dim dt As DataTable = Sql("SELECT img_name, visit_date, cust_code, cust_name FROM TBL_TXN_MSS_IMG WHERE txn_no = @p0 AND salesrep_code = 'R1' ORDER BY img_name", strTxn)
        ' The first call stores empty strings rather than NULL for the visit date and the
        ' customer, while the V2 row carries the values that were sent.
        Assert.Equal({strTxn & "_TI_Q_S_1.jpg", "", "", ""}, dt.Rows(0).ItemArray)
        Assert.Equal({strTxn & "_TI_Q_S_2.jpg", "2026-12-15", "CU1", "Shop"}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub uploadImageGeneral_ReplacesAFileOnlyWhenAskedTo()
        Dim strImgPath As String = Directory.CreateTempSubdirectory().FullName
        ' The config key is C followed by the new rep's code, and that rep was created with this
        ' temporary folder, which is where the upload is read back from.
        Dim strKey As String = "C" & NewDeviceUser(strImgPath)

        ' The reply is strURL with the file name appended. With override N, a second upload under
        ' the same name gives False and keeps the first bytes; with Y, it replaces them and
        ' returns the URL again.
        Assert.Equal("http://img/a.jpg", CallService("uploadImageGeneral", "bytFile", Convert.ToBase64String({1, 2}), "strFileName", "a.jpg", "strDbConfigKey", strKey, "strURL", "http://img/", "strOverideString", "N"))
        Assert.Equal("False", CallService("uploadImageGeneral", "bytFile", Convert.ToBase64String({3}), "strFileName", "a.jpg", "strDbConfigKey", strKey, "strURL", "http://img/", "strOverideString", "N"))
        Assert.Equal(New Byte() {1, 2}, File.ReadAllBytes(Path.Combine(strImgPath, "a.jpg")))
        Assert.Equal("http://img/a.jpg", CallService("uploadImageGeneral", "bytFile", Convert.ToBase64String({3}), "strFileName", "a.jpg", "strDbConfigKey", strKey, "strURL", "http://img/", "strOverideString", "Y"))
        Assert.Equal(New Byte() {3}, File.ReadAllBytes(Path.Combine(strImgPath, "a.jpg")))
    End Sub

    <Fact>
    Public Sub SendEmail_MailsTheTransactionToTheAddress()
        Dim strRep As String = NewDeviceUser()
        Dim strTxn As String = NewCode("T")

        ' A valid login sends the mail and answers true, while a wrong password answers false.
        Assert.Equal("true", CallService("SendEmail", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "ws_pass", "strEmail", strRep & "@example.com", "strTxnNo", strTxn))
        Assert.Equal("false", CallService("SendEmail", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "wrong", "strEmail", strRep & "@example.com", "strTxnNo", "T0"))

        ' The pause gives the mail time to reach mail.log. The log must then hold a To header with
        ' the address and the transaction number.
        Threading.Thread.Sleep(500)
        Dim strMail As String = File.ReadAllText(Path.Combine(HostFolder, "mail.log"))
        Assert.Contains("To: " & strRep & "@example.com", strMail)
        Assert.Contains("Transaction " & strTxn, strMail)
    End Sub

    <Fact>
    Public Sub UpdateCustomerGPS_SetsTheCustomersPosition()
        Dim strCust As String = NewCode("CU")
        Sql("INSERT INTO TBL_MST_CUST (cust_code) VALUES (@p0)", strCust)

        ' The parameter name strLagtitude is kept as spelt. The coordinates arrive as strings but
        ' come back as decimals, gps_date comes back as the string sent, and an unknown customer
        ' code gives false.
        Assert.Equal("true", CallService("UpdateCustomerGPS", "strSalesrepCode", "R1", "strCustCode", strCust, "strLagtitude", "3.1412", "strLongitude", "101.6865", "strDate", "2026-12-15"))
        Assert.Equal({3.1412D, 101.6865D, "2026-12-15"}, Sql("SELECT latitude, longitude, gps_date FROM TBL_MST_CUST WHERE cust_code = @p0", strCust).Rows(0).ItemArray)
        Assert.Equal("false", CallService("UpdateCustomerGPS", "strSalesrepCode", "R1", "strCustCode", "nobody", "strLagtitude", "1", "strLongitude", "1", "strDate", "2026-12-15"))
    End Sub

    <Fact>
    Public Sub ADM_Sync_InsertThenUpdate_SetsTheEndDate()
        Dim strRep As String = NewCode("R")
        ' Both calls share these pairs. Update adds end_date and must find the row that Insert
        ' wrote for the rep, since an unknown rep gives False.
        Dim args() As String = {"start_date", "2026-12-15 08:00", "action", "DL", "table_name", "TBL_MST_STOCK", "version", "1.5"}

        Assert.Equal("True", CallService("ADM_Sync_Insert", {"salesrep_code", strRep}.Concat(args).ToArray()))
        Assert.Equal("True", CallService("ADM_Sync_Update", {"salesrep_code", strRep, "end_date", "2026-12-15 08:05"}.Concat(args).ToArray()))
        Assert.Equal("2026-12-15 08:05", CStr(Sql("SELECT end_date FROM TBL_ADM_SYNC_ANDROID WHERE salesrep_code = @p0", strRep).Rows(0)("end_date")))
        Assert.Equal("False", CallService("ADM_Sync_Update", {"salesrep_code", "nobody", "end_date", "2026-12-15 08:05"}.Concat(args).ToArray()))
    End Sub

    <Fact>
    Public Sub SaveUserDevicePushToken_KeepsOneRowPerDevice()
        Dim strRep As String = NewCode("R")
        ' Two saves for the same rep and device id D1, each with a different token, leave a single
        ' row holding the later token.
        For Each strToken In {"TOKEN1", "TOKEN2"}
            Assert.Equal("true", CallService("SaveUserDevicePushToken", "strSalesrepCode", strRep, "strTeamCode", "TM", "strDeviceToken", strToken, "strDeviceName", "Pixel",
                                             "strDeviceVersion", "14", "strDeviceId", "D1", "strDeviceType", "Android"))
        Next

        Assert.Equal({"TOKEN2"}, Sql("SELECT device_token FROM TBL_ADM_USER_DEVICE WHERE salesrep_code = @p0", strRep).Rows.Cast(Of DataRow).Select(Function(dr) dr("device_token")))
    End Sub

    <Fact>
    Public Sub PushNotifications_ListTheUnreadOnes()
        Dim strRep As String = NewCode("R")
        ' Picking a multiple of 10 ensures that intId + 1 never equals an intId chosen this way.
        Dim intId As Integer = New Random().Next(1, 1000000) * 10
        Sql("INSERT INTO TBL_TXN_PUSH_NOTIFICATION (push_id, salesrep_code, title, message, status) VALUES (@p0, @p2, 'Hi', 'One', 'N'), (@p1, @p2, 'Yo', 'Two', 'N')", intId, intId + 1, strRep)

        ' Both unread rows come back as id, title and message joined by bars, each followed by a
        ' colon, with the lower id first.
        Assert.Equal(intId & "|Hi|One:" & intId + 1 & "|Yo|Two:", CallService("getPushNotification", "strSalesrepCode", strRep))
        ' Marking one notification read drops it from the next list, and an id of 1 gives False.
        Assert.Equal("True", CallService("udpatePushNotification", "strSalesrepCode", strRep, "strPushID", intId.ToString()))
        Assert.Equal(intId + 1 & "|Yo|Two:", CallService("getPushNotification", "strSalesrepCode", strRep))
        Assert.Equal("False", CallService("udpatePushNotification", "strSalesrepCode", strRep, "strPushID", "1"))
    End Sub

End Class
