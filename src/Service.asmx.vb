Imports cor_DB
Imports cor_CommSvr
Imports adm_PDAUser
Imports System.Web.Services
Imports cor_Crypto
Imports txn_SFA
Imports cor_Compress
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration


''' <summary>
''' An ASMX web service that mobile sales clients call to check logins, download data as byte arrays
''' or delimited strings, and upload files, images, GPS points, sync records and push-token details.
''' Most web methods create a helper object such as clsCommSvr, clsTXNNO or clsSTKALLC, call one of
''' its methods, and then drop the reference. Several of them first build a SQL Server connection
''' string from the server, database, userid and password app settings. Authentication is the shared
''' gate: the credentialed download methods call it first and return Nothing or an empty string when
''' it fails, while other methods reach their helper without any login. Failures reach the client in
''' one of two ways: as a new Exception that keeps only the original message and arrives as a SOAP
''' fault, or as the message text returned in place of the result.
''' </summary>
<System.ComponentModel.ToolboxItem(False)> _
  <WebService(Namespace:="http://tempuri.org/")> _
  <System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
  Public Class Service
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Rewrites a fixed text file on the server in place and then returns "Hello" whatever the file
    ''' held. All lines are read into memory before the file is emptied, so each line is written
    ''' back in its original order. A missing file raises FileNotFoundException to the client,
    ''' because nothing here catches it.
    ''' </summary>
    <WebMethod()> _
Public Function HelloWorld() As String
        Dim lines() As String = File.ReadAllLines("d:\test.txt")
        File.WriteAllText("d:\test.txt", "")
        For i = 0 To lines.Length - 1
            ' The last line is appended without vbNewLine. A file holding "a", LF, "b", LF
            ' therefore comes back as "a", CRLF, "b" with no final break. An empty file yields
            ' zero lines and stays empty.
            If i = lines.Length - 1 Then
                File.AppendAllText("d:\test.txt", lines(i))
            Else
                File.AppendAllText("d:\test.txt", lines(i) + vbNewLine)
            End If
        Next

        Return "Hello"
    End Function

    ''' <summary>
    ''' Returns stock-level text for a rep who passes Authentication. It asks clsTXNNO.Get_Stk_Level
    ''' for the product-from code, plant and storage location, then joins column index 2 of every
    ''' returned row with no separator between values.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadStockByWebService(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strPlantCode As String, ByVal strStrLocCode As String, ByVal strPrdGrpCode As String, ByVal strPrdGrp4Code As String, ByVal strPrdCodeFrom As String, ByVal strPrdCodeTo As String) As String

        Dim objDecryption As clsDecryption
        Dim objTXNNo As clsTXNNO
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strConn As String
        ' The string is built from four app settings. A missing key adds empty text, for example
        ' "server=;", so the problem only shows when the helper opens the connection.
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")
        Dim sb As New System.Text.StringBuilder

        objDecryption = New clsDecryption
        objTXNNo = New clsTXNNO

        Try
            objTXNNo.ConnectionString = strConn
            ' On a failed login dt stays the empty DataTable from its declaration. The loop below
            ' then runs zero times and the method returns "".
            If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then dt = objTXNNo.Get_Stk_Level(strPrdCodeFrom, strPlantCode, strStrLocCode)
            For i = 0 To dt.Rows.Count - 1

                ' Values are run together, so rows holding "10" and "5" produce "105".
                sb.Append(dt.Rows(i).Item(2).ToString())

            Next

        Catch ex As Exception
            ' Only the message text is carried over. The new Exception has no InnerException and
            ' its own stack trace, and ASP.NET sends it to the client as a SOAP fault.
            Throw New Exception(ex.Message)
        Finally
            objTXNNo = Nothing
            objDecryption = Nothing
        End Try

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Returns contract bytes from clsCommSvr.GetContractListByWebService for a contract number and
    ''' rep code. No password is taken, and any error reaches the client as a SOAP fault carrying
    ''' the original message.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadContract(ByVal strContractNo As String, ByVal strSalesrepCode As String) As Byte()

        ' WebService method to download contract in sw_data
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr
                bytFile = .GetContractListByWebService(strContractNo, strSalesrepCode)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function
    ''' <summary>
    ''' Has the same body and helper call as DownloadContract, so both web method names give the
    ''' same bytes for the same arguments.
    ''' </summary>
    <WebMethod()> _
 Public Function DownloadContractByWebService(ByVal strContractNo As String, ByVal strSalesrepCode As String) As Byte()

        ' WebService method to download contract in sw_data
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr
                bytFile = .GetContractListByWebService(strContractNo, strSalesrepCode)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Sends an email for a transaction through clsCommSvr.SendEmail, but only after Authentication
    ''' accepts the rep, mobile code and password. On a failed login the function name is never
    ''' assigned, so VB returns the Boolean default False. There is no Try block, so an exception
    ''' from the helper reaches the client as a SOAP fault.
    ''' </summary>
    <WebMethod()> _
    Public Function SendEmail(ByVal strSalesRepCode As String, ByVal strMobileCode As String, ByVal strPwd As String, ByVal strEmail As String, ByVal strTxnNo As String) As Boolean

        ' WebService Method Add on 20070425
        Dim objCommSvr As clsCommSvr

        If Authentication(strSalesRepCode, strMobileCode, strPwd) = True Then

            objCommSvr = New clsCommSvr
            With objCommSvr
                SendEmail = .SendEmail(strEmail, strTxnNo)
            End With

        End If
    End Function

 ''' <summary>
 ''' Checks manager credentials with clsCommSvr.ManagerLogin against the configured database. Any
 ''' exception is caught and reported as False, including one from a bad connection string, so the
 ''' caller sees the same answer for an error as for a rejected login.
 ''' </summary>
 <WebMethod()> _
    Public Function VerifyManagerLogin(ByVal strUserID As String, ByVal strPassword As String) As Boolean

        Dim objCommSvr As clsCommSvr
        Dim bAuth As Boolean = False
        Dim strADMConnectionstring As String

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                          "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                          "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                          "password=" & ConfigurationSettings.AppSettings("password")


        Try

            objCommSvr = New clsCommSvr

            With objCommSvr
                bAuth = .ManagerLogin(strADMConnectionstring, strUserID, strPassword)
            End With

        Catch ex As Exception
            Return False
        Finally
            objCommSvr = Nothing
        End Try

        Return bAuth

    End Function

   ''' <summary>
   ''' Passes a Base64 image string, the transaction number, the category codes and the configured
   ''' connection string to clsCommSvr.UploadImage, and returns the helper's text. The result starts
   ''' as "False", and an exception returns its message instead of raising a fault, so clients have
   ''' to interpret the returned text.
   ''' </summary>
   <WebMethod()> _
    Public Function SendImageFile(ByVal bytFileB64string As String, ByVal strTxnNo As String, ByVal strCatCode As String, ByVal strSubCatCode As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"
        Dim strADMConnectionstring As String

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                          "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                          "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                          "password=" & ConfigurationSettings.AppSettings("password")


        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                strResult = .UploadImage(bytFileB64string, strADMConnectionstring, strTxnNo, strCatCode, strSubCatCode)

            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResult

    End Function


    ''' <summary>
    ''' Stores a customer's latitude and longitude for the given date through
    ''' clsCommSvr.UpdateCustGPS and returns its Boolean. The coordinates stay strings the whole
    ''' way, and no Authentication step runs here.
    ''' </summary>
    <WebMethod()>
Public Function UpdateCustomerGPS(ByVal strSalesrepCode As String, ByVal strCustCode As String, ByVal strLagtitude As String, ByVal strLongitude As String, ByVal strDate As String) As Boolean

        Dim objCommSvr As New clsCommSvr
        UpdateCustomerGPS = False
        Dim strFilename As String = ""

        Try
            With objCommSvr
                UpdateCustomerGPS = .UpdateCustGPS(strSalesrepCode, strCustCode, strLagtitude, strLongitude, strDate)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the stock list from clsCommSvr.GetRecList after Authentication succeeds. The list is
    ''' filtered by plant, storage location, two product groups and a product code range. A failed
    ''' login leaves bytFile as Nothing, which the client receives as an empty result rather than an
    ''' error.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadStock(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strPlantCode As String, ByVal strStrLocCode As String, ByVal strPrdGrpCode As String, ByVal strPrdGrp4Code As String, ByVal strPrdCodeFrom As String, ByVal strPrdCodeTo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr
                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .GetRecList(strSalesrepCode, strPlantCode, strStrLocCode, strPrdGrpCode, strPrdGrp4Code, strPrdCodeFrom, strPrdCodeTo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function


    ''' <summary>
    ''' Returns bytes for one purchase-order number from clsCommSvr.GetRecList2. No credentials are
    ''' taken, and errors arrive as SOAP faults.
    ''' </summary>
    <WebMethod()> _
Public Function DownloadPO(ByVal strPONO As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr
                bytFile = .GetRecList2(strPONO)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Copies a data-reader value into a variable or property. A non-null value is converted to
    ''' String and trimmed, so " 12 " becomes "12". DBNull becomes String.Empty when T is String, 0
    ''' when T is Integer, and Nothing for any other T. Because dbObj is ByRef, VB copies a property
    ''' argument in and writes it back after the call, which is how Build_Stock's call updates
    ''' Stock.Avai_Stock.
    ''' </summary>
    Private Shared Sub SetValue(Of T)(ByRef dbObj As Object, ByRef dbOri As Object, Optional ByVal dfValue As Object = Nothing)

        If (Not IsDBNull(dbOri)) Then

            dbObj = Trim(dbOri)

        Else

            If GetType(T) Is GetType(String) Then

                dbObj = String.Empty

            ElseIf GetType(T) Is GetType(Integer) Then

                dbObj = 0

            Else

                dbObj = Nothing

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a Stock from the reader's current row by walking every column name. It fills
    ''' Avai_Stock only when a column with that name is present; other columns are ignored, and a
    ''' missing column leaves the property Nothing. The reader has to be positioned on a row by the
    ''' caller, since indexing by name needs a current row.
    ''' </summary>
    Public Shared Function Build_Stock(ByRef reader As IDataReader) As Stock

        Dim obj As New Stock

        With obj

            For index As Integer = 0 To reader.FieldCount - 1
                Select Case reader.GetName(index)
                    Case "Avai_Stock" : SetValue(Of String)(.Avai_Stock, reader("Avai_Stock"), String.Empty)
                End Select
            Next

        End With

        Return obj

    End Function


    ''' <summary>
    ''' Returns table-structure bytes from clsCommSvr.DownloadTableStructure for the rep, using the
    ''' view name and SQL text the client supplies. This happens only after Authentication accepts
    ''' the rep code, mobile code and password; a failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function Download(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in sw_data
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructure(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Performs the login check that the credentialed download methods call, and is also exposed as
    ''' a web method. It loads the stored record for the rep and mobile code through
    ''' clsPDAUserQuery.GetPwd, decrypts the first row's pwd column with TripleDESDecrypt, and
    ''' compares the result with the supplied password. No matching row, a mismatch, or any
    ''' exception from the query or the decryption all give False.
    ''' </summary>
    <WebMethod()> _
Public Function Authentication(ByVal strSalesRepCode As String, ByVal strMobileCode As String, ByVal strPwd As String) As Boolean

        Dim bAuth As Boolean = False
        Dim dtPwd As DataTable
        Dim objDec As clsDecryption
        Dim objEnc As clsEncryption
        Dim objPDAUsrQ As clsPDAUserQuery

        Dim strEncryptedPwd As String = ""
        Dim strCommSetting As String = ""

        Try
            objPDAUsrQ = New clsPDAUserQuery

            With objPDAUsrQ.clsProperties
                .strSalesRepCode = strSalesRepCode
                .strMobileCode = strMobileCode
            End With
            dtPwd = objPDAUsrQ.GetPwd()

            ' Only the first row is examined, so if GetPwd returns several rows, the first one
            ' decides the outcome.
            If dtPwd.Rows.Count > 0 Then
                strEncryptedPwd = dtPwd.Rows(0).Item("pwd").ToString
                strCommSetting = dtPwd.Rows(0).Item("comm_svr_setting_code").ToString

                objDec = New clsDecryption
                If strPwd = objDec.TripleDESDecrypt(strEncryptedPwd) Then
                    bAuth = True
                End If
            Else
                bAuth = False
            End If

            Return bAuth

        Catch ex As Exception
            Return False
        Finally
            objDec = Nothing
            objEnc = Nothing
            objPDAUsrQ = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns bytes from the parameterless clsCommSvr.DownloadTableStructure overload. No
    ''' credentials are checked.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadTable() As Byte()


        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                bytFile = .DownloadTableStructure()

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Checks the password the same way Authentication does. On success it returns a connection
    ''' string, built by GetEncryptedPwdAndroid from the rep's comm_svr_setting_code. An unknown rep
    ''' and mobile pair, or a wrong password, gives "", and any exception gives its message. A
    ''' caller therefore receives a "server=..." string, an empty string, or error text in the same
    ''' return value.
    ''' </summary>
    <WebMethod()> _
    Public Function Pass(ByVal strSalesRepCode As String, ByVal strMobileCode As String, ByVal strPwd As String) As String


        Dim dtPwd As DataTable
        Dim objDec As clsDecryption
        Dim objEnc As clsEncryption
        Dim objPDAUsrQ As clsPDAUserQuery

        Dim strEncryptedPwd As String = ""
        Dim strTmp As String = ""
        Dim strCommSetting As String = ""

        Try
            objPDAUsrQ = New clsPDAUserQuery

            With objPDAUsrQ.clsProperties
                .strSalesRepCode = strSalesRepCode
                .strMobileCode = strMobileCode
            End With
            dtPwd = objPDAUsrQ.GetPwd()

            If dtPwd.Rows.Count > 0 Then
                strEncryptedPwd = dtPwd.Rows(0).Item("pwd").ToString
                strCommSetting = dtPwd.Rows(0).Item("comm_svr_setting_code").ToString

                objDec = New clsDecryption
                If strPwd = objDec.TripleDESDecrypt(strEncryptedPwd) Then

                    objEnc = New clsEncryption

                    If Not IsDBNull(GetEncryptedPwdAndroid(strCommSetting)) Then
                        ' The helper returns either the connection string or, if its own lookup
                        ' fails, the exception text. That value is passed on unchanged as this
                        ' method's result.
                        strTmp = GetEncryptedPwdAndroid(strCommSetting)
                    End If
                End If
            Else
                strTmp = ""
            End If

            Pass = strTmp

        Catch ex As Exception
            Return ex.Message
        Finally
            objDec = Nothing
            objEnc = Nothing
            objPDAUsrQ = Nothing
        End Try

    End Function

    ' Returns the ADO connection string
    Public Function GetConnString(ByVal strSalesRepCode As String, ByVal strMobileCode As String, ByVal strPwd As String) As String


        ' Follows the same steps and gives the same results as Pass. This method carries no
        ' WebMethod attribute, so it can only be called from server code and not over SOAP.
        Dim dtPwd As DataTable
        Dim objDec As clsDecryption
        Dim objEnc As clsEncryption
        Dim objPDAUsrQ As clsPDAUserQuery

        Dim strEncryptedPwd As String = ""
        Dim strTmp As String = ""
        Dim strCommSetting As String = ""

        Try
            objPDAUsrQ = New clsPDAUserQuery

            With objPDAUsrQ.clsProperties
                .strSalesRepCode = strSalesRepCode
                .strMobileCode = strMobileCode
            End With
            dtPwd = objPDAUsrQ.GetPwd()

            If dtPwd.Rows.Count > 0 Then
                strEncryptedPwd = dtPwd.Rows(0).Item("pwd").ToString
                strCommSetting = dtPwd.Rows(0).Item("comm_svr_setting_code").ToString

                objDec = New clsDecryption
                If strPwd = objDec.TripleDESDecrypt(strEncryptedPwd) Then

                    objEnc = New clsEncryption

                    If Not IsDBNull(GetEncryptedPwdAndroid(strCommSetting)) Then
                        strTmp = GetEncryptedPwdAndroid(strCommSetting)
                    End If
                End If
            Else
                strTmp = ""
            End If

            GetConnString = strTmp

        Catch ex As Exception
            Return ex.Message
        Finally
            objDec = Nothing
            objEnc = Nothing
            objPDAUsrQ = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the rep's latest transaction numbers as one colon-terminated string. Each row
    ''' contributes column 0 followed directly by column 1 and then a colon. For example, rows
    ''' ("SO","0005") and ("DN","0012") give "SO0005:DN0012:". A failed login gives "".
    ''' </summary>
    <WebMethod()> _
    Public Function GetLastestTxnNo(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String) As String

        Dim objDecryption As clsDecryption
        Dim objTXNNo As clsTXNNO
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strConn As String
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")
        Dim sb As New System.Text.StringBuilder

        objDecryption = New clsDecryption
        objTXNNo = New clsTXNNO

        Try
            objTXNNo.ConnectionString = strConn
            ' Get_Txn_No takes no arguments, so the rep code has to be placed on clsProperties
            ' before it runs.
            objTXNNo.clsProperties.salesrep_code = strSalesrepCode
            If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then dt = objTXNNo.Get_Txn_No()
            For i = 0 To dt.Rows.Count - 1

                sb.Append(dt.Rows(i).Item(0).ToString() & dt.Rows(i).Item(1).ToString() & ":")

            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objTXNNo = Nothing
            objDecryption = Nothing
        End Try

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reads one comm-server setting row and returns its eleven columns joined by "|". Column 7
    ''' (db_user_pwd) is replaced by its TripleDES-decrypted text, so the shape is
    ''' server_ip|server_name|db_ip|db_port|db_name|link_server_name|db_user_id|password|url|proxy|sync_status.
    ''' If no row matches, Rows(0) throws and the exception message is returned in place of the
    ''' string.
    ''' </summary>
    Private Function GetEncryptedPwd(ByVal strCommSetting As String) As String

        Dim objDB As clsDB
        Dim dt As DataTable

        Dim strSQL As String
        Dim strServerIP As String
        Dim strServerName As String
        Dim strDBIP As String
        Dim strDBPort As String
        Dim strDBName As String
        Dim strDBUserID As String
        Dim strDBPwd As String
        Dim strUrl As String
        Dim strProxy As String
        Dim strPwd As String
        Dim strTmp As String
        Dim strSyncStatus As String
        Dim strConn As String
        Dim objDec As clsDecryption


        ' Uses the shared server, userid and password keys together with the alternate database
        ' key, whereas GetEncryptedPwdAndroid takes all four values from the alternate key set.
        strConn = "server=" & ConfigurationManager.AppSettings("server") & ";" & _
                  "database=" & ConfigurationManager.AppSettings("echoplus_database") & ";" & _
                  "User ID=" & ConfigurationManager.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationManager.AppSettings("password")

        dt = Nothing
        strSQL = ""
        strPwd = ""
        strTmp = ""

        Try

            ' Rows whose sync_operation is 'D' are excluded. Single quotes in the code are doubled
            ' so the value stays inside the SQL literal; for example, A'B becomes A''B.
            strSQL = " SELECT server_ip, server_name, db_ip, db_port, db_name,link_server_name, db_user_id, db_user_pwd, url, proxy,sync_status FROM TBL_ADM_COMM_SVR_SETTING" & _
                     " WHERE sync_operation <> 'D'" & _
                     " AND comm_svr_setting_code='" & Replace(strCommSetting, "'", "''") & "'"

            objDB = New clsDB
            With objDB
                .ConnectionString = strConn
                dt = .Retrieve(strSQL)
            End With
            ' A DBNull or empty stored password both give an empty password segment. Only
            ' non-empty text is passed to the decryption.
            If Not IsDBNull(dt.Rows(0).Item(7)) Then
                If dt.Rows(0).Item(7) <> "" Then
                    objDec = New clsDecryption
                    strPwd = objDec.TripleDESDecrypt(dt.Rows(0).Item(7))

                Else
                    strPwd = ""
                End If
            Else
                strPwd = ""
            End If

            strTmp = dt.Rows(0).Item(0) & "|" & _
                    dt.Rows(0).Item(1) & "|" & _
                    dt.Rows(0).Item(2) & "|" & _
                    dt.Rows(0).Item(3) & "|" & _
                    dt.Rows(0).Item(4) & "|" & _
                    dt.Rows(0).Item(5) & "|" & _
                    dt.Rows(0).Item(6) & "|" & _
                    strPwd & "|" & _
                    dt.Rows(0).Item(8) & "|" & _
                    dt.Rows(0).Item(9) & "|" & _
                    dt.Rows(0).Item(10)

            Return strTmp

        Catch ex As Exception
            Return ex.Message
        Finally
            objDB = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads the same setting row as GetEncryptedPwd but returns a connection string. The server
    ''' comes from server_ip (column 0), the database from db_name (4), the User ID from db_user_id
    ''' (6), and the password from the decrypted db_user_pwd. For example, values srv1, sales and u1
    ''' with a password that decrypts to p give "server=srv1;database=sales;User ID=u1;password=p".
    ''' An empty stored password leaves the string ending in "password=".
    ''' </summary>
    Private Function GetEncryptedPwdAndroid(ByVal strCommSetting As String) As String

        Dim objDB As clsDB
        Dim dt As DataTable

        Dim strSQL As String
        Dim strServerIP As String
        Dim strServerName As String
        Dim strDBIP As String
        Dim strDBPort As String
        Dim strDBName As String
        Dim strDBUserID As String
        Dim strDBPwd As String
        Dim strUrl As String
        Dim strProxy As String
        Dim strPwd As String
        Dim strTmp As String
        Dim strSyncStatus As String
        Dim strConn As String
        Dim objDec As clsDecryption


        ' All four parts come from the alternate key set, so this lookup can read from a different
        ' server than the other methods in this class.
        strConn = "server=" & ConfigurationManager.AppSettings("echoplus_server") & ";" & _
                  "database=" & ConfigurationManager.AppSettings("echoplus_database") & ";" & _
                  "User ID=" & ConfigurationManager.AppSettings("echoplus_userid") & ";" & _
                  "password=" & ConfigurationManager.AppSettings("echoplus_password")

        dt = Nothing
        strSQL = ""
        strPwd = ""
        strTmp = ""

        Try

            strSQL = " SELECT server_ip, server_name, db_ip, db_port, db_name,link_server_name, db_user_id, db_user_pwd, url, proxy,sync_status FROM TBL_ADM_COMM_SVR_SETTING" & _
                     " WHERE sync_operation <> 'D'" & _
                     " AND comm_svr_setting_code='" & Replace(strCommSetting, "'", "''") & "'"

            objDB = New clsDB
            With objDB
                .ConnectionString = strConn
                dt = .Retrieve(strSQL)
            End With
            If Not IsDBNull(dt.Rows(0).Item(7)) Then
                If dt.Rows(0).Item(7) <> "" Then
                    objDec = New clsDecryption
                    strPwd = objDec.TripleDESDecrypt(dt.Rows(0).Item(7))

                Else
                    strPwd = ""
                End If
            Else
                strPwd = ""
            End If

            ' Only four of the eleven selected columns are used, and on any failure the exception
            ' message is returned instead. Pass and GetConnString hand either result back to their
            ' caller unchanged.
            strTmp = "server=" & dt.Rows(0).Item(0) & _
                  ";database=" & dt.Rows(0).Item(4) & _
                  ";User ID=" & dt.Rows(0).Item(6) & _
                  ";password=" & strPwd


            Return strTmp

        Catch ex As Exception
            Return ex.Message
        Finally
            objDB = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Uploads a file through clsCommSvr.Upload and returns Upload's text, or the exception message
    ''' if it throws. The strConn value sent by the client is overwritten with the configured
    ''' connection string before use, so the upload always goes to the configured database.
    ''' </summary>
    <WebMethod()> _
Public Function SendFile(ByVal bytFile() As Byte, ByVal lngFileLen As Long, ByVal strSalesRepCode As String, ByVal strTableName As String, ByVal strConn As String, ByVal strFileName As String, ByVal strZipFileName As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")

        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                SendFile = .Upload(bytFile, lngFileLen, strSalesRepCode, strTableName, strConn, strFileName, strZipFileName)
            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs Upload on a zip read from a fixed path under the web root, using fixed table, file and
    ''' rep values, and returns Upload's text or the exception message. If the file is missing, the
    ''' open fails and the Catch returns that message.
    ''' </summary>
    <WebMethod()> _
    Public Function TestSendFile() As String

        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"

        Try
            Dim bytFile() As Byte

            Dim objFileReader As New System.IO.FileStream("C:\Inetpub\wwwroot\ws_Authentication\TBL_TXN_DN_10000229_20071115180000_0.zip", System.IO.FileMode.Open)
            Dim xmlr As XmlReader = New XmlTextReader("TBL_TXN_COLL_HDR_10000229_20071114140229_1.zip")
            ' ReDim takes the upper bound, so Length - 1 gives exactly Length slots; a 1,000-byte
            ' file fills indexes 0 to 999 with the single Read below.
            ReDim bytFile(objFileReader.Length - 1)
            objFileReader.Read(bytFile, 0, objFileReader.Length)
            objFileReader.Close()

            objCommSvr = New clsCommSvr
            Dim strZipFileName As String = "TBL_TXN_DN_10000229_20071115180000_0.zip"
            Dim strFileName As String = "TBL_TXN_DN_10000229_20071115180000_0.xml"
            Dim strConn As String = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                    "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                    "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                    "password=" & ConfigurationSettings.AppSettings("password")
            Dim strTableName As String = "TBL_TXN_DN"
            Dim strSalesRepCode As String = "10000428"


            With objCommSvr

                TestSendFile = .Upload(bytFile, bytFile.Length, strSalesRepCode, strTableName, strConn, strFileName, strZipFileName)
            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the server's local time formatted with the caller's .NET format string. An empty
    ''' format falls back to the default set below. In custom formats "/" and ":" stand for the
    ''' culture's date and time separators, so the output can follow the server culture. An invalid
    ''' format makes ToString throw FormatException, and its message is returned instead of a time.
    ''' </summary>
    <WebMethod()> _
    Public Function GetServerDatetime(ByVal strDateFormat As String) As String

        ' Scopes: to Get Server Datetime for the PDA Datetime Compare

        Dim strTmp As String
        Dim dt As DateTime
        Try
            If strDateFormat = "" Then
                strDateFormat = "yyyy/MM/dd HH:mm:ss"
            End If
            dt = DateTime.Now()
            strTmp = dt.ToString(strDateFormat)
            Return strTmp
        Catch ex As Exception
            Return ex.Message
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Decides whether the device clock is within 24 hours of the server clock and returns "True"
    ''' or "False" as text, or an exception message. Both times are formatted with the same format
    ''' and parsed back before they are subtracted, so both sides carry the same precision.
    ''' </summary>
    <WebMethod()> _
    Public Function CompareServerDatetime(ByVal strDateFormat As String, ByVal strPDADatetime As String) As String

        ' Scopes: Compare Server Datetime with PDA Datetime, if diff exceeds one day active = false else active = true

        Dim strServerDT As String
        Dim dtServer, dtPDA As DateTime
        Dim strRes As String = "False"
        Dim tc = New TimeSpan(24, 0, 0)

        Try
            If strDateFormat = "" Then
                strDateFormat = "yyyy/MM/dd H:mm:ss"
            End If
            Dim dt As DateTime
            dt = DateTime.Now()
            strServerDT = dt.ToString(strDateFormat)

            ' DateTime.Parse follows the server culture. A string with no offset comes back with
            ' Unspecified kind, which ToLocalTime treats as UTC and shifts by the server's offset.
            ' A string with an offset or a Z suffix is already local, so ToLocalTime leaves it
            ' unchanged.
            dt = DateTime.Parse(strPDADatetime)
            Dim dt2 As DateTime
            dt2 = dt.ToLocalTime()
            ' Formatting drops anything the format omits. For example, a format without seconds
            ' reduces both times to whole minutes before the comparison.
            strPDADatetime = dt2.ToString(strDateFormat)
            ' If the formatted text cannot be parsed back as a date, the comparison is skipped and
            ' the result stays "False".
            If IsDate(strServerDT) And IsDate(strPDADatetime) Then
                dtServer = DateTime.Parse(strServerDT)
                dtPDA = DateTime.Parse(strPDADatetime)

                Dim dtDiff As TimeSpan = dtServer.Subtract(dtPDA)
                ' The comparison is strictly less-than on the unsigned gap. Server 10:00 and
                ' device 09:30 on the same day differ by 30 minutes and give "True". A gap of
                ' exactly 24 hours or more, in either direction, gives "False".
                If dtDiff.Duration < (tc) Then
                    strRes = "True"
                End If
            End If
            Return strRes
        Catch ex As Exception
            Return ex.Message
        Finally
        End Try


    End Function

    ''' <summary>
    ''' Writes one stock-allocation record through clsSTKALLC.Create for the rep, product, unit and
    ''' start date, with the used quantity. The client's strConn is replaced by the configured
    ''' connection string. A Create result of 0 gives "True", any other value gives "Duplicate
    ''' Record", and an exception returns its message.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateStkAllc(ByVal strSalesRepCode As String, ByVal strConn As String, ByVal strPrdCode As String, ByVal strUOM As String, ByVal strStartDate As String, ByVal dblUsedQty As Double) As String

        ' Purpose: on Hand stock allocation for product written into trade_data snw_stock_allocation

        Dim objSTKALLC As clsSTKALLC
        Dim strResult As String = "False"
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")

        Try

            objSTKALLC = New clsSTKALLC

            With objSTKALLC

                .ConnectionString = strConn
                .clsProperties.salesrep_code = strSalesRepCode
                .clsProperties.prd_code = strPrdCode
                .clsProperties.uom_code = strUOM
                .clsProperties.start_date = strStartDate
                .clsProperties.used_qty = dblUsedQty
                ' Every record created through this method gets idoc 1 and an empty doc.
                .clsProperties.idoc = 1
                .clsProperties.doc = ""

                If .Create() = 0 Then
                    ' Assigning the Boolean True to this String variable stores the text "True".
                    strResult = True
                Else
                    strResult = "Duplicate Record"
                End If

            End With
            objSTKALLC = Nothing


            Return strResult

        Catch ex As Exception

            Return ex.Message

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the numeric value of the app setting named by Application, as text. Val reads
    ''' leading digits and stops at the first character it cannot use, so "3.2b" yields 3.2 and text
    ''' with no leading number yields 0. The Double is then formatted with the current culture's
    ''' decimal separator.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVersion(ByVal Application As String) As String

        Return Val(ConfigurationManager.AppSettings(Application)).ToString()

    End Function

    ''' <summary>
    ''' Returns any app setting by key, but gives Nothing for keys whose lowercase form ends in
    ''' "userid" or "password", such as "DB_UserID" or "smtp_password". A key that is not configured
    ''' also returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function GetKeyValue(ByVal strKey As String) As String

        Dim strTmp As String = ConfigurationManager.AppSettings(strKey)
        ' Like with a leading * matches any prefix, and LCase makes the suffix test ignore letter
        ' case.
        If LCase(strKey) Like "*userid" Or LCase(strKey) Like "*password" Then strTmp = Nothing

        Return strTmp

    End Function


    ''' <summary>
    ''' Returns the bytes of the file whose path is stored in the app setting named by strfile. If
    ''' the file does not exist, the function name is never assigned and the client gets Nothing.
    ''' There is no Catch, so read errors reach the client as a SOAP fault.
    ''' </summary>
    <WebMethod()> _
    Public Function GetUpdate(ByVal strfile As String) As Byte()

        Dim byte_File() As Byte
        Dim objFileReader As FileStream = Nothing

        Try
            If System.IO.File.Exists(ConfigurationManager.AppSettings(strfile)) Then
                objFileReader = System.IO.File.Open(ConfigurationManager.AppSettings(strfile), IO.FileMode.Open)
                ' ReDim takes the upper bound, so Length - 1 sizes the array to exactly Length
                ' bytes. A zero-length file gives ReDim(-1), which is an empty array.
                ReDim byte_File(objFileReader.Length - 1)
                objFileReader.Read(byte_File, 0, objFileReader.Length)
                objFileReader.Close()

                GetUpdate = byte_File
            End If
        Finally
            objFileReader = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds one zip of product images for a rep and returns its bytes. It gets the rep's
    ''' comm_svr_setting_code through GetPwd and reads that setting's img_path. It then recreates a
    ''' folder named after the rep code under that path, copies one file per product-code prefix
    ''' into it, compresses the folder with clsCompress, reads the zip, and deletes both the folder
    ''' and the zip. No password is taken, and any failure becomes a SOAP fault that carries the
    ''' original message.
    ''' </summary>
    <WebMethod()> _
    Public Function GetPrdImg(ByVal strSalesRepCode As String, ByVal strMobileCode As String, ByVal aryPrdCode() As String) As Byte()

        Dim objPDAUsrQ As clsPDAUserQuery = New clsPDAUserQuery()
        Dim objDB As clsDB = Nothing

        Dim dtPwd As DataTable = Nothing
        Dim dt As DataTable = Nothing
        Dim imgDirInfo As DirectoryInfo = Nothing
        Dim imgDirFileInfo() As FileInfo = Nothing
        Dim objFileReader As FileStream = Nothing
        Dim strADMImgPath As String = ""
        Dim strCommSetting As String = ""
        Dim strAppConnectionString As String = ""
        Dim strSQL As String = ""
        Dim byte_File() As Byte
        Dim imgDirInfoDest As DirectoryInfo
        Dim objCompress As clsCompress

        objPDAUsrQ.clsProperties.strSalesRepCode = strSalesRepCode
        objPDAUsrQ.clsProperties.strMobileCode = strMobileCode

        Try

            dtPwd = objPDAUsrQ.GetPwd()
            ' Rows(0) throws when the rep and mobile pair has no record, which sends control to
            ' the Catch.
            strCommSetting = dtPwd.Rows(0)("comm_svr_setting_code")

            strAppConnectionString = "server=" & ConfigurationManager.AppSettings("server") & ";" & _
                                      "database=" & ConfigurationManager.AppSettings("database") & ";" & _
                                      "User ID=" & ConfigurationManager.AppSettings("userid") & ";" & _
                                      "password=" & ConfigurationManager.AppSettings("password")

            ' Retrieve ADM setting code path
            strSQL = "select isNULL(img_path,'') as img_path from TBL_ADM_COMM_SVR_SETTING where comm_svr_setting_code = '" & Replace(strCommSetting, "'", "''") & "'"
            objDB = New clsDB()

            With objDB
                .ConnectionString = strAppConnectionString
                dt = .Retrieve(strSQL)
            End With

            ' Slashes are normalised and trailing backslashes are then stripped. For example,
            ' "X:/img/prd//" becomes "X:\img\prd\\" and the loop trims it to "X:\img\prd", so each
            ' join below adds exactly one backslash.
            strADMImgPath = dt.Rows(0)("img_path").ToString().Replace("/", "\")

            While strADMImgPath.EndsWith("\")
                strADMImgPath = strADMImgPath.Remove(strADMImgPath.LastIndexOf("\"), 1)
            End While

            If Directory.Exists(strADMImgPath) Then

                ' The folder and the zip are both named after the rep code, so concurrent calls
                ' for the same rep work on the same paths.
                Dim strDestPath As String = strADMImgPath & "\" & strSalesRepCode

                imgDirInfoDest = New DirectoryInfo(strDestPath)

                ' Removing an existing folder first discards images left by an earlier call, so
                ' the zip holds only this request's files.
                If imgDirInfoDest.Exists Then
                    imgDirInfoDest.Delete(True)
                End If

                imgDirInfoDest.Create()

                imgDirInfo = New DirectoryInfo(strADMImgPath)

                ' Copy all the image into folder
                For Each prdCode In aryPrdCode
                    ' The pattern is a prefix match, so code "A1" also matches "A12.jpg", and only
                    ' entry 0 of whatever order GetFiles returns is copied. Codes with no matching
                    ' file are skipped. CopyTo does not overwrite, so two codes that pick the same
                    ' file make the second copy throw.
                    imgDirFileInfo = imgDirInfo.GetFiles(prdCode + "*")

                    If imgDirFileInfo.Length > 0 Then
                        imgDirFileInfo(0).CopyTo(strDestPath & "\" & imgDirFileInfo(0).Name)
                    End If
                Next

                imgDirInfo = Nothing
                imgDirFileInfo = Nothing

                ' Any earlier zip is deleted so that CompressFolder writes a fresh archive.
                If File.Exists(strDestPath & ".zip") Then
                    File.Delete(strDestPath & ".zip")
                End If

                objCompress = New clsCompress

                objCompress.CompressFolder(strDestPath & ".zip", strDestPath)

                objFileReader = System.IO.File.Open(strDestPath & ".zip", IO.FileMode.Open)
                ReDim byte_File(objFileReader.Length - 1)
                objFileReader.Read(byte_File, 0, objFileReader.Length)
                objFileReader.Close()

                GetPrdImg = byte_File

                ' Cleanup runs only on success. If an earlier step throws, the folder or zip stays
                ' in place until the next call for the same rep removes it.
                imgDirInfoDest.Delete(True)
                File.Delete(strDestPath & ".zip")

            Else
                ' Reached when img_path is empty or does not name an existing directory.
                Throw New Exception("Product image is not ready for download.")
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns field number iTarget, counting from 1, of a delimited string. Fields are stored in
    ''' astrTarget from index 1 upward, and the loop stops as soon as the requested field is filled.
    ''' For example, "A|B|C" with "|" gives "B" for iTarget 2 and "C" for 3. It gives "" for 5
    ''' because only three fields exist, and Nothing for 0 because index 0 is never written.
    ''' </summary>
    Public Function StrGetKey(ByVal sPrimaryKey As String, ByVal iTarget As Short, ByVal sDelim As String) As String

        Dim astrTarget(0) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iStart = InStr(sPrimaryKey, sDelim)
        iEnd = sPrimaryKey.IndexOf(sDelim, 0)

        'Loop the original key till the target key is reached
        Do While iEnd > 0 Or sPrimaryKey.Length <> 0

            Dim iIndex As Integer
            ' Each pass grows the array by one and writes the new field at the old Length.
            ' Starting from the one-element array, the first field therefore lands at index 1.
            iIndex = astrTarget.Length
            ReDim Preserve astrTarget(iIndex)

            ' The remainder is trimmed after each cut, but the first field is not, so "A | B"
            ' gives "A " and then "B". A leading delimiter (iEnd 0) gives an empty field, and the
            ' loop keeps running while text remains even though iEnd is not above 0.
            If iEnd >= 0 Then

                astrTarget(iIndex) = sPrimaryKey.Substring(0, iEnd)
                sPrimaryKey = sPrimaryKey.Substring(iEnd + sDelim.Length).Trim()

            Else

                ' With a one-character delimiter, Substring(-1 + 1) keeps the whole remainder,
                ' which becomes the last field. The key is then emptied, which ends the loop.
                astrTarget(iIndex) = ""
                sPrimaryKey = sPrimaryKey.Substring(iEnd + sDelim.Length).Trim()

                astrTarget(iIndex) = sPrimaryKey
                sPrimaryKey = ""

            End If

            If iIndex = iTarget Then Exit Do

            iStart = InStr(sPrimaryKey, sDelim)
            iEnd = sPrimaryKey.IndexOf(sDelim, 0)

        Loop

        ' When the input has fewer fields than requested, the array is no longer than iTarget, so
        ' "" is returned instead of raising an index error.
        If (astrTarget.Length <= iTarget) Then
            sPrimaryKey = ""
        Else
            sPrimaryKey = astrTarget(iTarget)
        End If

        StrGetKey = sPrimaryKey

    End Function

    ''' <summary>
    ''' Records the start of a sync for a rep, table, action and app version through
    ''' clsCommSvr.ADM_SYNC_INSERT_ANDROID. It returns the helper's text, or the exception message
    ''' if the call throws; "False" is only the initial value.
    ''' </summary>
    <WebMethod()> _
    Public Function ADM_Sync_Insert(ByVal salesrep_code As String, ByVal start_date As String, ByVal action As String, ByVal table_name As String, ByVal version As String) As String

        ' WebService Name Space: cor_CommSvr
        ' Scopes: INSERT IN Tbl_adm_sync_Android
        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"

        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                strResult = .ADM_SYNC_INSERT_ANDROID(salesrep_code, start_date, action, table_name, version)

            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Records the end of a sync, passing both the end and start dates, through
    ''' ADM_SYNC_UPDATE_ANDROID. It returns text in the same way as ADM_Sync_Insert, with the
    ''' exception message on failure.
    ''' </summary>
    <WebMethod()> _
    Public Function ADM_Sync_Update(ByVal salesrep_code As String, ByVal end_date As String, ByVal start_date As String, ByVal action As String, ByVal table_name As String, ByVal version As String) As String

        ' WebService Name Space: cor_CommSvr
        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"

        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                strResult = .ADM_SYNC_UPDATE_ANDROID(salesrep_code, end_date, start_date, action, table_name, version)

            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Android upload entry point. The file arrives as Base64 text, is decoded, and goes to
    ''' clsCommSvr.Upload with the configured connection string. The method returns Upload's text or
    ''' the exception message.
    ''' </summary>
    <WebMethod()> _
    Public Function SendFileAndroid(ByVal bytFileB64string As String, ByVal lngFileLenght As Long, ByVal strSalesRepCode As String, ByVal strTableName As String, ByVal strFileName As String, ByVal strZipFileName As String) As String


        ' Decoding happens before the Try, so malformed Base64 raises FormatException as a SOAP
        ' fault instead of returning text.
        Dim bytFile() As Byte = System.Convert.FromBase64String(bytFileB64string)
        ' Upload receives the decoded array's own length. Every four Base64 characters carry up to
        ' three bytes, so 400 characters with no padding decode to 300 bytes.
        Dim lngFileLen As Long = bytFile.Length

        Dim objCommSvr As clsCommSvr
        Dim strADMConnectionstring As String

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                 "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                 "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                 "password=" & ConfigurationSettings.AppSettings("password")

        Dim strResults As String = "False"

        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                strResults = .Upload(bytFile, lngFileLen, strSalesRepCode, strTableName, strADMConnectionstring, strFileName, strZipFileName)

            End With

        Catch ex As Exception

            Return ex.Message

        Finally

            objCommSvr = Nothing

        End Try

        Return strResults
    End Function

    <WebMethod()> _
    Public Function SendFileAndroidChatter(ByVal strFileName As String, ByVal strEncodedXML As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strADMConnectionstring As String
        Dim strResults As String = "False"
        Dim bytFile() As Byte

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                 "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                 "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                 "password=" & ConfigurationSettings.AppSettings("password")

        ' This decode sits outside the Try, so malformed Base64 reaches the client as a
        ' FormatException fault rather than as returned text.
        bytFile = System.Convert.FromBase64String(strEncodedXML)

        Try
            objCommSvr = New clsCommSvr

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResults
    End Function


    ''' <summary>
    ''' Returns XML table-structure bytes from DownloadTableStructureXML for the rep's view and SQL,
    ''' after Authentication succeeds. A failed login returns Nothing, and errors are rethrown with
    ''' only their message.
    ''' </summary>
    <WebMethod()> _
   Public Function DownloadTableStructure(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureXML(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns customer and contact table-structure bytes from DownloadCustContTableStructureXML
    ''' for the named table, after Authentication succeeds. A failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadCustContTableStructure(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadCustContTableStructureXML(strSalesrepCode, strTable)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns rows for one customer code and contact code from the named table, through
    ''' clsCommSvr.DownloadCustContData, after Authentication succeeds. A failed login returns
    ''' Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadCustContData(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strCustCode As String, ByVal strContCode As String, ByVal strTable As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadCustContData(strSalesrepCode, strCustCode, strContCode, strTable)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function
    ''' <summary>
    ''' Returns zipped XML table-structure bytes from DownloadTableStructureXMLWithZip for the rep's
    ''' view and SQL. A failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadTableStructureWithZip(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureXMLWithZip(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns data bytes from DownloadTableStructureXMLData, built from the client's view and SQL
    ''' text, once the login passes. A failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
   Public Function DownloadData(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureXMLData(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns zipped data bytes from DownloadTableStructureXMLDataWithZip for the rep's view and
    ''' SQL. It follows the same login gate, returning Nothing on a failed login and rethrowing
    ''' errors as SOAP faults.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadDataWithZip(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureXMLDataWithZip(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns data bytes from DownloadTableStructureJsonData for the rep's view and SQL, after
    ''' Authentication succeeds. A failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function DownloadDataJson(strSalesrepCode As String, strUserMobileCode As String, strUserPassword As String, strTable As String, strView As String, strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureJsonData(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns data bytes from DownloadTableStructureTextData for the rep's view and SQL, after
    ''' Authentication succeeds. A failed login returns Nothing.
    ''' </summary>
    <WebMethod()> _
  Public Function DownloadDataTextFile(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strTable As String, ByVal strView As String, ByVal strSQL As String) As Byte()

        ' WebService method to download table structure in echo_plus, 20110328
        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing

        Try
            With objCommSvr

                If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then bytFile = .DownloadTableStructureTextData(strSalesrepCode, strView, strSQL)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Forwards a Base64 image and its question codes to clsCommSvr.uploadMSSImage. It returns the
    ''' helper's text, or the exception message if the call throws.
    ''' </summary>
    <WebMethod()> _
    Public Function uploadMSSImage(ByVal bytFileB64string As String, ByVal strTxnNo As String, ByVal strSalesrepCode As String, ByVal strTitleCode As String, ByVal strQuesCode As String, ByVal strSubQuesCode As String, ByVal strSubQuesCodePosition As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strADMConnectionstring As String
        Dim strResults As String = "False"

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                 "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                 "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                 "password=" & ConfigurationSettings.AppSettings("password")

        Try
            objCommSvr = New clsCommSvr

            ' The helper receives the rep code before the transaction number, the reverse of this
            ' method's own parameter order, so keep that mapping when changing either signature.
            strResults = objCommSvr.uploadMSSImage(bytFileB64string, strSalesrepCode, strTxnNo, strTitleCode, strQuesCode, strSubQuesCode, strSubQuesCodePosition)

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResults
    End Function

    ''' <summary>
    ''' Same as uploadMSSImage, plus the visit date, customer code and customer name, which go to
    ''' the ten-argument uploadMSSImage overload.
    ''' </summary>
    <WebMethod()> _
    Public Function uploadMSSImageV2(ByVal bytFileB64string As String, ByVal strTxnNo As String, ByVal strSalesrepCode As String, ByVal strTitleCode As String, ByVal strQuesCode As String, ByVal strSubQuesCode As String, ByVal strSubQuesCodePosition As String, ByVal strVisitDate As String, ByVal strCustCode As String, ByVal strCustName As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strADMConnectionstring As String
        Dim strResults As String = "False"

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                 "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                 "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                 "password=" & ConfigurationSettings.AppSettings("password")

        Try
            objCommSvr = New clsCommSvr

            ' As in uploadMSSImage, the rep code is passed ahead of the transaction number.
            strResults = objCommSvr.uploadMSSImage(bytFileB64string, strSalesrepCode, strTxnNo, strTitleCode, strQuesCode, strSubQuesCode, strSubQuesCodePosition, strVisitDate, strCustCode, strCustName)

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResults
    End Function

    ''' <summary>
    ''' Passes the file text, file name, config key, URL and override string unchanged to
    ''' clsCommSvr.uploadImageGeneral. It returns the helper's text, or the exception message on
    ''' failure.
    ''' </summary>
    <WebMethod()> _
    Public Function uploadImageGeneral(ByVal bytFile As String, ByVal strFileName As String, ByVal strDbConfigKey As String, ByVal strURL As String, ByVal strOverideString As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strADMConnectionstring As String
        Dim strResults As String = "False"

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                                 "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                                 "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                                 "password=" & ConfigurationSettings.AppSettings("password")

        Try
            objCommSvr = New clsCommSvr

            strResults = objCommSvr.uploadImageGeneral(bytFile, strFileName, strDbConfigKey, strURL, strOverideString)

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResults
    End Function

    ''' <summary>
    ''' Sends a Base64 sales-order header image and its transaction number, together with the
    ''' configured connection string, to GenerateSOHeaderImageUpload. It returns the helper's text,
    ''' or the exception message if the call throws.
    ''' </summary>
    <WebMethod()> _
    Public Function SendImageSOHdrFile(ByVal bytFileB64string As String, ByVal strTxnNo As String) As String

        Dim objCommSvr As clsCommSvr
        Dim strResult As String = "False"
        Dim strADMConnectionstring As String

        strADMConnectionstring = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                          "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                          "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                          "password=" & ConfigurationSettings.AppSettings("password")

        Try

            objCommSvr = New clsCommSvr

            With objCommSvr

                strResult = .GenerateSOHeaderImageUpload(bytFileB64string, strADMConnectionstring, strTxnNo)

            End With

        Catch ex As Exception
            Return ex.Message
        Finally
            objCommSvr = Nothing
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Stores a rep's device push token and device details through
    ''' clsCommSvr.SaveUserDevicePushToken. The helper's text is converted to the Boolean return
    ''' value: "True" gives True, "False" gives False, and a numeric string is True when it is
    ''' non-zero. If the helper throws, the preset "False" is returned, which becomes False.
    ''' </summary>
    <WebMethod()> _
     Public Function SaveUserDevicePushToken(ByVal strSalesrepCode As String, ByVal strTeamCode As String, ByVal strDeviceToken As String, ByVal strDeviceName As String, ByVal strDeviceVersion As String, ByVal strDeviceId As String, ByVal strDeviceType As String) As Boolean
        Dim objCommSvr As New clsCommSvr
        Dim strReturn As String = "False"

        Try

            strReturn = objCommSvr.SaveUserDevicePushToken(strSalesrepCode, strTeamCode, strDeviceToken, strDeviceName, strDeviceVersion, strDeviceId, strDeviceType)
        Catch ex As Exception
            Return strReturn
        Finally
            objCommSvr = Nothing
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Returns the rep's pending push notification text from clsCommSvr.DownloadPushNotification.
    ''' Errors are rethrown with only their message.
    ''' </summary>
    <WebMethod()> _
    Public Function getPushNotification(ByVal strSalesrepCode As String) As String
        Dim bytFile() As Byte
        Dim objCommSvr As New clsCommSvr
        Dim bytFile1() As Byte = Nothing
        Dim strReturn As String = ""

        Try
            With objCommSvr
                strReturn = .DownloadPushNotification(strSalesrepCode)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Passes the rep code and push ID to clsCommSvr.UpdatePushNotification and returns its text.
    ''' Errors are rethrown with only their message.
    ''' </summary>
    <WebMethod()> _
    Public Function udpatePushNotification(ByVal strSalesrepCode As String, ByVal strPushID As String) As String
        Dim bytFile() As Byte
        Dim objCommSvr As New clsCommSvr
        Dim bytFile1() As Byte = Nothing
        Dim strReturn As String = ""

        Try
            With objCommSvr
                strReturn = .UpdatePushNotification(strSalesrepCode, strPushID)

            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Returns payment details for one invoice as text, after Authentication succeeds, using
    ''' clsTXNNO.Get_AR_PAYMENT_DTL. A failed login leaves the table empty and returns "".
    ''' </summary>
    <WebMethod()>
    Public Function DownloadARPaymentDtl(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strInvoiceNo As String) As String

        Dim objDecryption As clsDecryption
        Dim objTXNNo As clsTXNNO
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strConn As String
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")
        Dim sb As New System.Text.StringBuilder

        objDecryption = New clsDecryption
        objTXNNo = New clsTXNNO

        Try
            objTXNNo.ConnectionString = strConn
            If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then dt = objTXNNo.Get_AR_PAYMENT_DTL(strInvoiceNo)
            For i = 0 To dt.Rows.Count - 1

                ' Column 1 is skipped, so each row becomes col0|col2|col3|col4 followed by a
                ' colon, for example "INV1|100|2|OK:".
                sb.Append(dt.Rows(i).Item(0).ToString() & "|" &
                          dt.Rows(i).Item(2).ToString() & "|" &
                          dt.Rows(i).Item(3).ToString() & "|" &
                          dt.Rows(i).Item(4).ToString() & ":")
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objTXNNo = Nothing
            objDecryption = Nothing
        End Try

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Same shape and login gate as DownloadARPaymentDtl, but reads rows from
    ''' Get_AR_PROCESSING_PAYMENT_DTL.
    ''' </summary>
    <WebMethod()>
    Public Function DownloadARProcessingPaymentDtl(ByVal strSalesrepCode As String, ByVal strUserMobileCode As String, ByVal strUserPassword As String, ByVal strInvoiceNo As String) As String

        Dim objDecryption As clsDecryption
        Dim objTXNNo As clsTXNNO
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strConn As String
        strConn = "server=" & ConfigurationSettings.AppSettings("server") & ";" & _
                  "database=" & ConfigurationSettings.AppSettings("database") & ";" & _
                  "User ID=" & ConfigurationSettings.AppSettings("userid") & ";" & _
                  "password=" & ConfigurationSettings.AppSettings("password")
        Dim sb As New System.Text.StringBuilder

        objDecryption = New clsDecryption
        objTXNNo = New clsTXNNO

        Try
            objTXNNo.ConnectionString = strConn
            If Authentication(strSalesrepCode, strUserMobileCode, strUserPassword) = True Then dt = objTXNNo.Get_AR_PROCESSING_PAYMENT_DTL(strInvoiceNo)
            For i = 0 To dt.Rows.Count - 1

                ' Rows follow the same col0|col2|col3|col4: layout, again skipping column 1.
                sb.Append(dt.Rows(i).Item(0).ToString() & "|" &
                          dt.Rows(i).Item(2).ToString() & "|" &
                          dt.Rows(i).Item(3).ToString() & "|" &
                          dt.Rows(i).Item(4).ToString() & ":")
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objTXNNo = Nothing
            objDecryption = Nothing
        End Try

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Returns bytes for one transfer number from GetTODetailByWebService. No password is checked,
    ''' and errors are rethrown with only their message.
    ''' </summary>
    <WebMethod()>
    Public Function GetTODetail(ByVal strSalesrepCode As String, ByVal strToNo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTODetailByWebService(strSalesrepCode, strToNo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns customer-detail bytes for a rep and customer code from GetTOCustDetailByWebService.
    ''' It takes no password.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOCustDetail(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOCustDetailByWebService(strSalesrepCode, strCustCode)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns the customer's ship-to address bytes from GetTOCustShipToAddrByWebService for the
    ''' rep and customer code.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOCustShipToAddr(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOCustShipToAddrByWebService(strSalesrepCode, strCustCode)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns the customer's contact-account bytes from GetTOCustContAcctByWebService for the rep
    ''' and customer code.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOCustContAcct(ByVal strSalesrepCode As String, ByVal strCustCode As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOCustContAcctByWebService(strSalesrepCode, strCustCode)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns order-detail bytes for an order reference number from GetTOOrdDtlByWebService.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOOrdDetail(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOOrdDtlByWebService(strSalesrepCode, strOrdRefNo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns order-header bytes for an order reference number from GetTOOrdHdrByWebService.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOOrdHdr(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOOrdHdrByWebService(strSalesrepCode, strOrdRefNo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns the image bytes attached to an order reference number, from
    ''' GetTOOrdImagesByWebService.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOOrdImages(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOOrdImagesByWebService(strSalesrepCode, strOrdRefNo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Returns order address bytes for an order reference number from GetTOOrdOTCAddrByWebService.
    ''' Like the other transfer-order methods here, it takes no password.
    ''' </summary>
    <WebMethod()>
    Public Function GetTOOrdOTCAddr(ByVal strSalesrepCode As String, ByVal strOrdRefNo As String) As Byte()

        Dim objCommSvr As New clsCommSvr
        Dim bytFile() As Byte = Nothing
        Dim strFilename As String = ""

        Try
            With objCommSvr

                bytFile = .GetTOOrdOTCAddrByWebService(strSalesrepCode, strOrdRefNo)
            End With
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objCommSvr = Nothing
        End Try

        Return bytFile

    End Function

    ''' <summary>
    ''' Holds a single available-stock value as text. Build_Stock fills it from a reader row through
    ''' SetValue, which turns a DBNull into String.Empty.
    ''' </summary>
    Public Class Stock

        Private strAvaiStock As String

        Public Property Avai_Stock() As String
            Get
                Return Me.strAvaiStock
            End Get
            Set(ByVal value As String)
                strAvaiStock = value
            End Set
        End Property

    End Class

End Class
