Imports System.Globalization

' Log-in, server time, settings and file downloads
Public Class ServiceTests

    <Fact>
    Public Sub HelloWorld_RewritesTheFileWithCrLf()
        Directory.CreateDirectory(Path.Combine(HostFolder, "d:"))
        ' The file is written with bare LF endings and a trailing LF, so the check below can show
        ' that HelloWorld rewrote it with CRLF between the lines and dropped the final line
        ' ending.
        File.WriteAllText(Path.Combine(HostFolder, "d:", "test.txt"), "one" & vbLf & "two" & vbLf)

        Assert.Equal("Hello", CallService("HelloWorld"))
        Assert.Equal("one" & vbCrLf & "two", File.ReadAllText(Path.Combine(HostFolder, "d:", "test.txt")))
    End Sub

    <Fact>
    Public Sub Authentication_ChecksTheDecryptedPassword()
        Dim strRep As String = NewDeviceUser()

        ' The same rep, mobile code M1 and password ws_pass give true, while a wrong password or
        ' an unknown rep give false, so both the lookup of the rep and the password comparison are
        ' exercised.
        Assert.Equal("true", CallService("Authentication", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "ws_pass"))
        Assert.Equal("false", CallService("Authentication", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "wrong"))
        Assert.Equal("false", CallService("Authentication", "strSalesRepCode", "nobody", "strMobileCode", "M1", "strPwd", "ws_pass"))
    End Sub

    <Fact>
    Public Sub Pass_GivesTheConnectionStringOfTheUsersSetting()
        Dim strRep As String = NewDeviceUser()

        ' A known rep gets the application's connection string back, and an unknown rep gets an
        ' empty string rather than Nothing.
        Assert.Equal(AppConnectionString, CallService("Pass", "strSalesRepCode", strRep, "strMobileCode", "M1", "strPwd", "ws_pass"))
        Assert.Equal("", CallService("Pass", "strSalesRepCode", "nobody", "strMobileCode", "M1", "strPwd", "ws_pass"))
    End Sub

    <Fact>
    Public Sub GetServerDatetime_UsesTheFormatOrItsDefault()
        ' A given format is applied to the server's clock, and comparing only the day keeps the
        ' check stable across the time the call takes.
        Assert.Equal(DateTime.Now.ToString("yyyy-MM-dd"), CallService("GetServerDatetime", "strDateFormat", "yyyy-MM-dd"))

        ' An empty format falls back to yyyy/MM/dd HH:mm:ss: ParseExact throws on a reply of any
        ' other shape, and the parsed time must lie within one minute of the test's clock.
        Dim dtServer As DateTime = DateTime.ParseExact(CallService("GetServerDatetime", "strDateFormat", ""), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
        Assert.True(Math.Abs((dtServer - DateTime.Now).TotalMinutes) < 1)
    End Sub

    <Fact>
    Public Sub CompareServerDatetime_AllowsLessThanADay()
        ' The device time is sent as UTC with a Z suffix. One hour ahead is within a day and gives
        ' True, two days back gives False, and these replies are capitalised, unlike the true and
        ' false from Authentication.
        Assert.Equal("True", CallService("CompareServerDatetime", "strDateFormat", "", "strPDADatetime", DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")))
        Assert.Equal("False", CallService("CompareServerDatetime", "strDateFormat", "", "strPDADatetime", DateTime.UtcNow.AddDays(-2).ToString("yyyy-MM-ddTHH:mm:ssZ")))
    End Sub

    <Fact>
    Public Sub GetVersionAndGetKeyValue_ReadTheSettings()
        ' GetVersion takes a section and a key, while GetKeyValue takes the key alone and returns
        ' Nothing for the key password.
        Assert.Equal("1.5", CallService("GetVersion", "Application", "AndroidVersion"))
        Assert.Equal("update/ws_Authentication.apk", CallService("GetKeyValue", "strKey", "AndroidUpdate"))
        Assert.Null(CallService("GetKeyValue", "strKey", "password"))
    End Sub

    <Fact>
    Public Sub GetUpdate_GivesExactlyTheFilesBytes()
        ' Random GUID bytes give content that no earlier run could have left in the file.
        Dim bytFile() As Byte = Guid.NewGuid().ToByteArray()
        ' The path is the AndroidUpdate setting taken relative to HostFolder, so the bytes written
        ' here are the ones GetUpdate must return unchanged.
        Dim strFile As String = Path.Combine(HostFolder, CallService("GetKeyValue", "strKey", "AndroidUpdate"))
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllBytes(strFile, bytFile)

        Assert.Equal(bytFile, CallForBytes("GetUpdate", "strfile", "AndroidUpdate"))
    End Sub

    <Fact>
    Public Sub GetPrdImg_ZipsOneImagePerProductCode()
        Dim strImgPath As String = Directory.CreateTempSubdirectory().FullName
        ' Two names start with a requested code followed by an underscore, and X9 matches neither
        ' code, so the zip must hold exactly the first two files. Each file's text is its own
        ' name.
        For Each strName In {"P1_front.jpg", "P2_side.jpg", "X9.jpg"}
            File.WriteAllText(Path.Combine(strImgPath, strName), strName)
        Next
        Dim strRep As String = NewDeviceUser(strImgPath)

        Dim objZip As New ZipArchive(New MemoryStream(CallForBytes("GetPrdImg", "strSalesRepCode", strRep, "strMobileCode", "M1", "aryPrdCode", New String() {"P1", "P2"})))

        ' Entry order is not part of the check, so the names are sorted first; reading one entry
        ' then proves that the right content was zipped.
        Assert.Equal({"P1_front.jpg", "P2_side.jpg"}, objZip.Entries.Select(Function(e) e.Name).OrderBy(Function(str) str))
        Assert.Equal("P2_side.jpg", New StreamReader(objZip.GetEntry("P2_side.jpg").Open()).ReadToEnd())
    End Sub

End Class
