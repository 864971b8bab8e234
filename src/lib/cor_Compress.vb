Imports System.IO.Compression

Namespace Global.cor_Compress

    Public Class clsCompress

        Public Sub CompressFolder(ByVal strZipFile As String, ByVal strFolder As String)

            ' CreateFromDirectory throws if strZipFile already exists.
            ZipFile.CreateFromDirectory(strFolder, strZipFile)

        End Sub

        ' Zips bytData as the one entry strEntryName
        Public Function CompressBytes(ByVal bytData() As Byte, ByVal strEntryName As String) As Byte()

            Dim objStream As New MemoryStream
            ' leaveOpen True keeps objStream usable after the archive is disposed.
            Dim objZip As New ZipArchive(objStream, ZipArchiveMode.Create, True)

            Try
                Using objEntry As Stream = objZip.CreateEntry(strEntryName).Open()
                    objEntry.Write(bytData, 0, bytData.Length)
                End Using
                ' The zip's central directory is written only on Dispose, so this must come before
                ' ToArray, or the bytes would not form a readable zip.
                objZip.Dispose()
                Return objStream.ToArray()
            Finally
                objZip = Nothing
                objStream = Nothing
            End Try

        End Function

    End Class

End Namespace
