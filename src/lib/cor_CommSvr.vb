Imports System.IO.Compression
Imports System.Net.Mail
Imports cor_DB
Imports cor_Crypto
Imports cor_Compress
Imports Newtonsoft.Json

Namespace Global.cor_CommSvr

    ' What the devices download and upload, on the database of the server/database/userid/password settings
    ' unless the caller passes a connection string
    Public Class clsCommSvr

#Region "Downloads"

        ''' <summary>
        ''' Both keys must match, so a contract number shared by several reps returns only the
        ''' caller's rows, duplicates included, as DataSet XML without a schema.
        ''' </summary>
        Public Function GetContractListByWebService(ByVal strContractNo As String, ByVal strSalesrepCode As String) As Byte()
            Return ToXML(Retrieve("TBL_TXN_CONTRACT", "SELECT * FROM TBL_TXN_CONTRACT WHERE contract_no = @p0 AND salesrep_code = @p1", strContractNo, strSalesrepCode))
        End Function

        ''' <summary>
        ''' Every row of that PO number comes back, in no set order; an unknown number gives XML
        ''' with no row elements.
        ''' </summary>
        Public Function GetRecList2(ByVal strPONo As String) As Byte()
            Return ToXML(Retrieve("TBL_TXN_PO", "SELECT * FROM TBL_TXN_PO WHERE po_no = @p0", strPONo))
        End Function

        ' stock of the plant and location, prd_code from..to, of each group given
        Public Function GetRecList(ByVal strSalesrepCode As String, ByVal strPlantCode As String, ByVal strStrLocCode As String, ByVal strPrdGrpCode As String, ByVal strPrdGrp4Code As String, ByVal strPrdCodeFrom As String, ByVal strPrdCodeTo As String) As Byte()

            ' A group clause is appended only when its code is non-empty; Nothing also compares
            ' equal to "" in VB, so either means any group. With strPrdGrpCode "G2" and
            ' strPrdGrp4Code "", the text ends "BETWEEN @p2 AND @p3 AND prd_grp_code = @p4". The
            ' range compares text, so from "P1" to "P5" takes P2 but not P9.
            Dim strSQL As String = "SELECT * FROM TBL_MST_STOCK WHERE plant_code = @p0 AND strloc_code = @p1 AND prd_code BETWEEN @p2 AND @p3" &
                                   IIf(strPrdGrpCode = "", "", " AND prd_grp_code = @p4") &
                                   IIf(strPrdGrp4Code = "", "", " AND prd_grp4_code = @p5")

            ' All six values are always passed in @p order, so @p4 and @p5 keep their numbers
            ' whether or not their clauses were appended.
            Return ToXML(Retrieve("TBL_MST_STOCK", strSQL, strPlantCode, strStrLocCode, strPrdCodeFrom, strPrdCodeTo, strPrdGrpCode, strPrdGrp4Code))

        End Function

        ''' <summary>
        ''' The XML carries an inline xs:schema ahead of the rows. The variants below return the
        ''' same RetrieveView result in other forms: the schema alone, the rows alone, a zip of
        ''' either, JSON, or pipe-separated text.
        ''' </summary>
        Public Function DownloadTableStructure(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return ToXML(RetrieveView(strSalesrepCode, strView, strSQL), XmlWriteMode.WriteSchema)
        End Function

        ''' <summary>
        ''' WriteXmlSchema writes only the columns, so no row values appear even though RetrieveView
        ''' still runs the full query.
        ''' </summary>
        Public Function DownloadTableStructureXML(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return ToXMLSchema(RetrieveView(strSalesrepCode, strView, strSQL))
        End Function

        ''' <summary>
        ''' The zip holds one entry named after the view, e.g. TBL_ADM_TXN_NO.xml, whose bytes are
        ''' exactly what DownloadTableStructureXML returns.
        ''' </summary>
        Public Function DownloadTableStructureXMLWithZip(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return New clsCompress().CompressBytes(DownloadTableStructureXML(strSalesrepCode, strView, strSQL), strView & ".xml")
        End Function

        ''' <summary>
        ''' This returns the rows only, with no schema, as ToXML's default IgnoreSchema mode writes
        ''' them.
        ''' </summary>
        Public Function DownloadTableStructureXMLData(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return ToXML(RetrieveView(strSalesrepCode, strView, strSQL))
        End Function

        ''' <summary>
        ''' This is the same one-entry zip as DownloadTableStructureXMLWithZip, named strView &amp;
        ''' ".xml", but it wraps the row XML.
        ''' </summary>
        Public Function DownloadTableStructureXMLDataWithZip(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return New clsCompress().CompressBytes(DownloadTableStructureXMLData(strSalesrepCode, strView, strSQL), strView & ".xml")
        End Function

        ''' <summary>
        ''' Json.NET writes a DataTable as an array with one object per row, keyed by column name,
        ''' here encoded as UTF-8.
        ''' </summary>
        Public Function DownloadTableStructureJsonData(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()
            Return Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(RetrieveView(strSalesrepCode, strView, strSQL)))
        End Function

        ' the column names, then a line a row, fields joined by "|"
        Public Function DownloadTableStructureTextData(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As Byte()

            Dim dt As DataTable = RetrieveView(strSalesrepCode, strView, strSQL)
            Dim sb As New StringBuilder

            ' The header keeps the column order of the query, e.g. salesrep_code|txn_type|txn_no.
            sb.AppendLine(String.Join("|", dt.Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName)))
            For Each dr As DataRow In dt.Rows
                ' Values are joined by their ToString, so a DBNull field shows as nothing between
                ' two bars; AppendLine ends each line with Environment.NewLine.
                sb.AppendLine(String.Join("|", dr.ItemArray))
            Next

            Return Encoding.UTF8.GetBytes(sb.ToString())

        End Function

        ' the schema of every table of the database
        Public Function DownloadTableStructure() As Byte()

            Dim ds As New DataSet
            Dim objStream As New MemoryStream

            Try
                ' information_schema returns names as PostgreSQL stores them, lower case for
                ' unquoted names; each name both names the DataTable and is spliced into the
                ' SELECT.
                For Each dr As DataRow In Retrieve("TABLES", "SELECT table_name FROM information_schema.tables WHERE table_schema = 'public' ORDER BY table_name").Rows
                    ' WHERE 1 = 0 returns no rows but still fills the columns, so each table adds
                    ' only its structure to the set.
                    ds.Tables.Add(Retrieve(dr("table_name"), "SELECT * FROM " & dr("table_name") & " WHERE 1 = 0"))
                Next
                ' One schema document describes every table of the set together.
                ds.WriteXmlSchema(objStream)
                Return objStream.ToArray()
            Finally
                ds = Nothing
                objStream = Nothing
            End Try

        End Function

        Public Function DownloadCustContTableStructureXML(ByVal strSalesrepCode As String, ByVal strTable As String) As Byte()
            ' This uses the same empty-query approach as the whole-database download, but for the
            ' one table the caller names, spliced into the SQL as given.
            Return ToXMLSchema(Retrieve(strTable, "SELECT * FROM " & strTable & " WHERE 1 = 0"))
        End Function

        Public Function DownloadCustContData(ByVal strSalesrepCode As String, ByVal strCustCode As String, ByVal strContCode As String, ByVal strTable As String) As Byte()
            ' The named table must have cust_code and cont_code columns; its rows come back
            ' without a schema, under the caller's table name.
            Return ToXML(Retrieve(strTable, "SELECT * FROM " & strTable & " WHERE cust_code = @p0 AND cont_code = @p1", strCustCode, strContCode))
        End Function

        ''' <summary>
        ''' Each GetTO method below is a single-key lookup through RetrieveByKey: every row whose
        ''' key column equals the value, with the table name as the row element name.
        ''' </summary>
        Public Function GetTODetailByWebService(ByVal strSalesrepCode As String, ByVal strToNo As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_TXN_TO_DTL", "to_no", strToNo))
        End Function

        Public Function GetTOCustDetailByWebService(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_MST_CUST", "cust_code", strCustCode))
        End Function

        Public Function GetTOCustShipToAddrByWebService(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_MST_CUST_SHIPTO", "cust_code", strCustCode))
        End Function

        Public Function GetTOCustContAcctByWebService(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_MST_CUST_CONT", "cust_code", strCustCode))
        End Function

        Public Function GetTOOrdHdrByWebService(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_TXN_TO_ORD_HDR", "ord_ref_no", strOrdRefNo))
        End Function

        Public Function GetTOOrdDtlByWebService(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_TXN_TO_ORD_DTL", "ord_ref_no", strOrdRefNo))
        End Function

        Public Function GetTOOrdImagesByWebService(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_TXN_TO_ORD_IMG", "ord_ref_no", strOrdRefNo))
        End Function

        Public Function GetTOOrdOTCAddrByWebService(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()
            Return ToXML(RetrieveByKey("TBL_TXN_TO_ORD_OTC_ADDR", "ord_ref_no", strOrdRefNo))
        End Function

#End Region

#Region "Uploads"

        ' bytFile is the zip strZipFileName; its entry strFileName holds DataSet XML of rows of strTableName
        Public Function Upload(ByVal bytFile() As Byte, ByVal lngFileLen As Long, ByVal strSalesRepCode As String, ByVal strTableName As String, ByVal strConn As String, ByVal strFileName As String, ByVal strZipFileName As String) As String

            Dim objZip As ZipArchive = Nothing
            Dim ds As New DataSet
            Dim objDB As New clsDB

            Try
                ' A length that differs from the declared one returns "False" before anything is
                ' read or written.
                If bytFile.Length <> lngFileLen Then
                    Return "False"
                End If

                ' GetEntry gives Nothing for a missing entry name, so the Open that follows throws
                ' instead of returning "False".
                objZip = New ZipArchive(New MemoryStream(bytFile))
                ' When the XML carries no inline schema, ReadXml infers every column as text, so
                ' each value reaches GetCommand as a String and goes in untyped for PostgreSQL to
                ' convert.
                ds.ReadXml(objZip.GetEntry(strFileName).Open())

                objDB.ConnectionString = strConn
                ' ds.Tables gives Nothing when no table has this name, and the With block then
                ' fails on .Columns.
                With ds.Tables(strTableName)
                    Dim strColumns As String = String.Join(", ", .Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName))
                    ' Placeholders are numbered by column ordinal, so @p0 matches ItemArray(0);
                    ' for columns a, b, c the statement reads INSERT INTO t (a, b, c) VALUES (@p0,
                    ' @p1, @p2).
                    Dim strValues As String = String.Join(", ", .Columns.Cast(Of DataColumn).Select(Function(dc) "@p" & dc.Ordinal))
                    For Each dr As DataRow In .Rows
                        ' Each row is its own INSERT on a fresh connection with no shared
                        ' transaction, so an error part way leaves the earlier rows in place and
                        ' the exception reaches the caller.
                        objDB.Execute("INSERT INTO " & strTableName & " (" & strColumns & ") VALUES (" & strValues & ")", dr.ItemArray)
                    Next
                End With

                Return "True"

            Finally
                objZip = Nothing
                ds = Nothing
                objDB = Nothing
            End Try

        End Function

        Public Function UploadImage(ByVal bytFileB64string As String, ByVal strConn As String, ByVal strTxnNo As String, ByVal strCatCode As String, ByVal strSubCatCode As String) As String

            ' Transaction T1 gives T1_SO_HDR.jpg; the same three codes always give the same name,
            ' and WriteAllBytes replaces an existing file.
            Dim strFileName As String = strTxnNo & "_" & strCatCode & "_" & strSubCatCode & ".jpg"

            ' The file is written before the row is inserted, so if the insert throws, the image
            ' stays on disk with no TBL_TXN_IMG row.
            SaveImage(bytFileB64string, ConfigurationManager.AppSettings("img_path"), strFileName)
            ' strConn chooses the database for the row, while the image folder always comes from
            ' the img_path app setting.
            Execute(strConn, "INSERT INTO TBL_TXN_IMG (txn_no, cat_code, sub_cat_code, img_name) VALUES (@p0, @p1, @p2, @p3)", strTxnNo, strCatCode, strSubCatCode, strFileName)

            Return "True"

        End Function

        Public Function GenerateSOHeaderImageUpload(ByVal bytFileB64string As String, ByVal strConn As String, ByVal strTxnNo As String) As String
            ' A sales order header image is stored with category SO and subcategory HDR.
            Return UploadImage(bytFileB64string, strConn, strTxnNo, "SO", "HDR")
        End Function

        Public Function uploadMSSImage(ByVal bytFileB64string As String, ByVal strSalesrepCode As String, ByVal strTxnNo As String, ByVal strTitleCode As String, ByVal strQuesCode As String, ByVal strSubQuesCode As String, ByVal strSubQuesCodePosition As String, Optional ByVal strVisitDate As String = "", Optional ByVal strCustCode As String = "", Optional ByVal strCustName As String = "") As String

            ' Five codes make the name, e.g. T1_A_Q1_S1_2.jpg; unlike UploadImage, the row goes to
            ' the database of the app settings.
            Dim strFileName As String = strTxnNo & "_" & strTitleCode & "_" & strQuesCode & "_" & strSubQuesCode & "_" & strSubQuesCodePosition & ".jpg"

            SaveImage(bytFileB64string, ConfigurationManager.AppSettings("img_path"), strFileName)
            ' The optional visit and customer fields default to empty strings and are stored as
            ' such, not as nulls.
            Execute(GetConnString(), "INSERT INTO TBL_TXN_MSS_IMG (txn_no, salesrep_code, title_code, ques_code, sub_ques_code, sub_ques_code_position, visit_date, cust_code, cust_name, img_name) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                    strTxnNo, strSalesrepCode, strTitleCode, strQuesCode, strSubQuesCode, strSubQuesCodePosition, strVisitDate, strCustCode, strCustName, strFileName)

            Return "True"

        End Function

        ' saves into the img_path of the comm server setting strDbConfigKey; an existing file only when strOverideString is "Y"
        Public Function uploadImageGeneral(ByVal bytFile As String, ByVal strFileName As String, ByVal strDbConfigKey As String, ByVal strURL As String, ByVal strOverideString As String) As String

            ' Rows(0) throws when the setting code is unknown, so a missing setting surfaces as an
            ' exception rather than "False".
            Dim strImgPath As String = Retrieve("TBL_ADM_COMM_SVR_SETTING", "SELECT img_path FROM TBL_ADM_COMM_SVR_SETTING WHERE comm_svr_setting_code = @p0", strDbConfigKey).Rows(0)("img_path")

            ' The existence check only blocks when strOverideString is not "Y"; with "Y",
            ' WriteAllBytes replaces the existing file.
            If File.Exists(Path.Combine(strImgPath, strFileName)) And strOverideString <> "Y" Then
                Return "False"
            End If
            SaveImage(bytFile, strImgPath, strFileName)

            ' The result is the caller's prefix followed by the name, e.g. "img/" and "a.jpg" give
            ' "img/a.jpg", so strURL must carry its own trailing separator.
            Return strURL & strFileName

        End Function

#End Region

        Public Function SendEmail(ByVal strEmail As String, ByVal strTxnNo As String) As Boolean

            ' No host or sender is set here, so both come from the application's mail settings;
            ' Send throws on failure, so the method returns True or throws.
            Dim objSmtp As New SmtpClient
            Dim objMail As New MailMessage

            Try
                With objMail
                    .To.Add(strEmail)
                    .Subject = "Transaction " & strTxnNo
                    .Body = "Transaction " & strTxnNo & " has been received."
                End With
                objSmtp.Send(objMail)
                Return True
            Finally
                objMail = Nothing
                objSmtp = Nothing
            End Try

        End Function

        Public Function ManagerLogin(ByVal strConn As String, ByVal strUserID As String, ByVal strPassword As String) As Boolean

            Dim objDB As New clsDB
            Dim dt As DataTable

            Try
                objDB.ConnectionString = strConn
                dt = objDB.Retrieve("SELECT pwd FROM TBL_ADM_USER WHERE user_id = @p0", strUserID)
                ' AndAlso keeps Rows(0) from being read for an unknown user, who gets False.
                ' Otherwise the stored pwd is decrypted and compared exactly, case included, with
                ' the plain password.
                Return dt.Rows.Count > 0 AndAlso New clsDecryption().TripleDESDecrypt(dt.Rows(0)("pwd")) = strPassword
            Finally
                objDB = Nothing
            End Try

        End Function

        Public Function UpdateCustGPS(ByVal strSalesrepCode As String, ByVal strCustCode As String, ByVal strLatitude As String, ByVal strLongitude As String, ByVal strDate As String) As Boolean
            ' The result is True when at least one row with that cust_code changed, so an unknown
            ' code gives False.
            Return Execute(GetConnString(), "UPDATE TBL_MST_CUST SET latitude = @p0, longitude = @p1, gps_date = @p2 WHERE cust_code = @p3", strLatitude, strLongitude, strDate, strCustCode) > 0
        End Function

        Public Function ADM_SYNC_INSERT_ANDROID(ByVal strSalesrepCode As String, ByVal strStartDate As String, ByVal strAction As String, ByVal strTableName As String, ByVal strVersion As String) As String

            ' This records the start of a sync step; ADM_SYNC_UPDATE_ANDROID later finds the row
            ' by the same five values to set its end date.
            Execute(GetConnString(), "INSERT INTO TBL_ADM_SYNC_ANDROID (salesrep_code, start_date, action, table_name, version) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    strSalesrepCode, strStartDate, strAction, strTableName, strVersion)

            Return "True"

        End Function

        Public Function ADM_SYNC_UPDATE_ANDROID(ByVal strSalesrepCode As String, ByVal strEndDate As String, ByVal strStartDate As String, ByVal strAction As String, ByVal strTableName As String, ByVal strVersion As String) As String
            ' All five values must equal those given at insert, the start date text included, or
            ' nothing matches and the result is "False".
            Return (Execute(GetConnString(), "UPDATE TBL_ADM_SYNC_ANDROID SET end_date = @p0 WHERE salesrep_code = @p1 AND start_date = @p2 AND action = @p3 AND table_name = @p4 AND version = @p5",
                            strEndDate, strSalesrepCode, strStartDate, strAction, strTableName, strVersion) > 0).ToString()
        End Function

        Public Function SaveUserDevicePushToken(ByVal strSalesrepCode As String, ByVal strTeamCode As String, ByVal strDeviceToken As String, ByVal strDeviceName As String, ByVal strDeviceVersion As String, ByVal strDeviceId As String, ByVal strDeviceType As String) As String

            ' Deleting first keeps one row per rep and device id, so registering again replaces
            ' the token; the two statements use separate connections, so a failed insert leaves
            ' the device with no row.
            Execute(GetConnString(), "DELETE FROM TBL_ADM_USER_DEVICE WHERE salesrep_code = @p0 AND device_id = @p1", strSalesrepCode, strDeviceId)
            Execute(GetConnString(), "INSERT INTO TBL_ADM_USER_DEVICE (salesrep_code, team_code, device_token, device_name, device_version, device_id, device_type) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    strSalesrepCode, strTeamCode, strDeviceToken, strDeviceName, strDeviceVersion, strDeviceId, strDeviceType)

            Return "True"

        End Function

        ' unread notifications as "push_id|title|message:" each
        Public Function DownloadPushNotification(ByVal strSalesrepCode As String) As String

            Dim sb As New StringBuilder

            ' Only status 'N' is listed, in push_id order; UpdatePushNotification sets 'R', which
            ' drops the item from later downloads.
            For Each dr As DataRow In Retrieve("TBL_TXN_PUSH_NOTIFICATION", "SELECT push_id, title, message FROM TBL_TXN_PUSH_NOTIFICATION WHERE salesrep_code = @p0 AND status = 'N' ORDER BY push_id", strSalesrepCode).Rows
                ' Push 5 titled Hi with message Go adds "5|Hi|Go:"; with no unread items the
                ' result is an empty string.
                sb.Append(dr("push_id") & "|" & dr("title") & "|" & dr("message") & ":")
            Next

            Return sb.ToString()

        End Function

        Public Function UpdatePushNotification(ByVal strSalesrepCode As String, ByVal strPushID As String) As String
            ' This gives "True" whenever the rep's push_id exists, even if it was already marked
            ' read, since the WHERE does not test status.
            Return (Execute(GetConnString(), "UPDATE TBL_TXN_PUSH_NOTIFICATION SET status = 'R' WHERE salesrep_code = @p0 AND push_id = @p1", strSalesrepCode, strPushID) > 0).ToString()
        End Function

#Region "Helpers"

        Private Function GetConnString() As String
            ' The connection is built from the four app settings; every method here that takes no
            ' connection string runs on this database.
            Return "server=" & ConfigurationManager.AppSettings("server") & ";" &
                   "database=" & ConfigurationManager.AppSettings("database") & ";" &
                   "User ID=" & ConfigurationManager.AppSettings("userid") & ";" &
                   "password=" & ConfigurationManager.AppSettings("password")
        End Function

        ' rows of strSQL as a DataTable named strTable
        Private Function Retrieve(ByVal strTable As String, ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable

            Dim objDB As New clsDB
            Dim dt As DataTable

            Try
                objDB.ConnectionString = GetConnString()
                dt = objDB.Retrieve(strSQL, values)
                ' WriteXml needs a table name, and the name becomes the element of each row, so
                ' clients read the table back under the name given here.
                dt.TableName = strTable
                Return dt
            Finally
                objDB = Nothing
            End Try

        End Function

        Private Function RetrieveByKey(ByVal strTable As String, ByVal strKeyColumn As String, ByVal strKey As String) As DataTable
            ' Table and key column names are spliced into the SQL; only the key value is a
            ' parameter.
            Return Retrieve(strTable, "SELECT * FROM " & strTable & " WHERE " & strKeyColumn & " = @p0", strKey)
        End Function

        ' strSQL as given, or else every row of strView for the sales rep
        Private Function RetrieveView(ByVal strSalesrepCode As String, ByVal strView As String, ByVal strSQL As String) As DataTable
            ' When strSQL is given it runs unchanged and strSalesrepCode filters nothing, but the
            ' result is still named strView.
            If strSQL = "" Then
                Return Retrieve(strView, "SELECT * FROM " & strView & " WHERE salesrep_code = @p0", strSalesrepCode)
            End If
            Return Retrieve(strView, strSQL)
        End Function

        Private Function Execute(ByVal strConn As String, ByVal strSQL As String, ByVal ParamArray values() As Object) As Integer

            Dim objDB As New clsDB

            Try
                objDB.ConnectionString = strConn
                ' This returns ExecuteNonQuery's count of affected rows, which the Boolean results
                ' above compare with zero.
                Return objDB.Execute(strSQL, values)
            Finally
                objDB = Nothing
            End Try

        End Function

        Private Function ToXML(ByVal dt As DataTable, Optional ByVal enuMode As XmlWriteMode = XmlWriteMode.IgnoreSchema) As Byte()

            Dim objStream As New MemoryStream

            Try
                ' IgnoreSchema writes rows only; WriteSchema adds the inline xs:schema first.
                dt.WriteXml(objStream, enuMode)
                Return objStream.ToArray()
            Finally
                objStream = Nothing
            End Try

        End Function

        Private Function ToXMLSchema(ByVal dt As DataTable) As Byte()

            Dim objStream As New MemoryStream

            Try
                ' Only the schema is written; the rows of dt are left out.
                dt.WriteXmlSchema(objStream)
                Return objStream.ToArray()
            Finally
                objStream = Nothing
            End Try

        End Function

        Private Sub SaveImage(ByVal bytFileB64string As String, ByVal strImgPath As String, ByVal strFileName As String)
            ' CreateDirectory does nothing when the folder exists; an invalid Base64 string throws
            ' after it, before any file is written.
            Directory.CreateDirectory(strImgPath)
            File.WriteAllBytes(Path.Combine(strImgPath, strFileName), Convert.FromBase64String(bytFileB64string))
        End Sub

#End Region

    End Class

End Namespace
