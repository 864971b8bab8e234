Imports cor_DB

Namespace Global.adm_PDAUser

    ''' <summary>
    ''' Callers set clsProperties before GetPwd, which reads both codes from it; an unset code is
    ''' Nothing, goes in as a null parameter and matches no row.
    ''' </summary>
    Public Class clsPDAUserQuery

        Public clsProperties As New clsPDAUserProperties

        Public Class clsPDAUserProperties
            Public strSalesRepCode As String
            Public strMobileCode As String
        End Class

        ' pwd and comm_svr_setting_code of the device user
        Public Function GetPwd() As DataTable

            Dim objDB As New clsDB

            Try
                With objDB
                    ' The connection is built from the same four app settings that clsCommSvr
                    ' uses, so the device user is looked up in that database.
                    .ConnectionString = "server=" & ConfigurationManager.AppSettings("server") & ";" &
                                        "database=" & ConfigurationManager.AppSettings("database") & ";" &
                                        "User ID=" & ConfigurationManager.AppSettings("userid") & ";" &
                                        "password=" & ConfigurationManager.AppSettings("password")
                    ' An unknown pair of rep and mobile code gives an empty table, not an error.
                    Return .Retrieve("SELECT pwd, comm_svr_setting_code FROM TBL_ADM_PDA_USER WHERE salesrep_code = @p0 AND mobile_code = @p1",
                                     clsProperties.strSalesRepCode, clsProperties.strMobileCode)
                End With
            Finally
                objDB = Nothing
            End Try

        End Function

    End Class

End Namespace
