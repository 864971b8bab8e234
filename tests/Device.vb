Imports System.Net.Http
Imports System.Xml.Linq
Imports Npgsql

' Calls the running service by SOAP 1.1 as a device does, and reads or puts rows in its database
Public Module Device

    Public ReadOnly HostFolder As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "run"))
    ' "ws_pass", the database password, encrypted with the service's TripleDES key
    Public Const EncryptedPwd As String = "sLbQ9ZCH+2Y="
    Public Const AppConnectionString As String = "server=127.0.0.1;database=ws_authentication;User ID=ws_user;password=ws_pass"

    Private ReadOnly nsTempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly objClient As New HttpClient

    ' the result of strMethod as text; args are name, value pairs, a value being text, a number, Byte() or String()
    Public Function CallService(ByVal strMethod As String, ByVal ParamArray args() As Object) As String

        Dim objMethod As New XElement(nsTempuri + strMethod)
        For i = 0 To args.Length - 1 Step 2
            Dim objValue As Object = args(i + 1)
            If TypeOf objValue Is Byte() Then
                objValue = Convert.ToBase64String(objValue)
            ElseIf TypeOf objValue Is String() Then
                objValue = CType(objValue, String()).Select(Function(str) New XElement(nsTempuri + "string", str))
            End If
            objMethod.Add(New XElement(nsTempuri + args(i), objValue))
        Next

        Dim nsSoap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Dim objContent As New StringContent(New XElement(nsSoap + "Envelope", New XElement(nsSoap + "Body", objMethod)).ToString(), Encoding.UTF8, "text/xml")
        objContent.Headers.Add("SOAPAction", """http://tempuri.org/" & strMethod & """")
        Dim objAnswer As XDocument = XDocument.Parse(objClient.PostAsync("http://127.0.0.1:8080/Service.asmx", objContent).Result.Content.ReadAsStringAsync().Result)

        Dim objFault As XElement = objAnswer.Descendants("faultstring").FirstOrDefault()
        If objFault IsNot Nothing Then Throw New Exception(objFault.Value)
        Return objAnswer.Descendants(nsTempuri + (strMethod & "Result")).FirstOrDefault()?.Value

    End Function

    Public Function CallForBytes(ByVal strMethod As String, ByVal ParamArray args() As Object) As Byte()
        Return Convert.FromBase64String(CallService(strMethod, args))
    End Function

    ' the rows of a DataSet XML answer
    Public Function ReadRows(ByVal bytXML() As Byte) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(New MemoryStream(bytXML))
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)
    End Function

    ' runs SQL on the service's database, values as @p0, @p1, ...
    Public Function Sql(ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable
        Using objConn As New NpgsqlConnection(AppConnectionString)
            Dim objCmd As New NpgsqlCommand(strSQL, objConn)
            For i = 0 To values.Length - 1
                objCmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Dim dt As New DataTable
            objConn.Open()
            dt.Load(objCmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Function NewCode(ByVal strPrefix As String) As String
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' a device user (mobile code M1, password ws_pass) whose comm server setting is this database; returns the sales rep code
    Public Function NewDeviceUser(Optional ByVal strImgPath As String = "") As String
        Dim strRep As String = NewCode("R")
        Sql("INSERT INTO TBL_ADM_COMM_SVR_SETTING (comm_svr_setting_code, server_ip, db_name, db_user_id, db_user_pwd, sync_operation, img_path) VALUES (@p0, '127.0.0.1', 'ws_authentication', 'ws_user', @p1, 'A', @p2)",
            "C" & strRep, EncryptedPwd, strImgPath)
        Sql("INSERT INTO TBL_ADM_PDA_USER (salesrep_code, mobile_code, pwd, comm_svr_setting_code) VALUES (@p0, 'M1', @p1, @p2)", strRep, EncryptedPwd, "C" & strRep)
        Return strRep
    End Function

End Module
