''' <summary>
''' Wraps SharpZipLib to pack a directory tree into a zip, unpack a zip into a directory, and check
''' an archive's integrity. Each method builds its own library object, so no state is shared and the
''' calls can be made in any order.
''' </summary>
Public Class ZipUtil

    Public Sub CreateZip(ByVal zipFileName As String, ByVal targetDirectory As String)
        Dim fz As New ICSharpCode.SharpZipLib.Zip.FastZip
        fz.CreateEmptyDirectories = True
        ' True recurses into subdirectories, and the Nothing filters leave every file and folder
        ' in.
        fz.CreateZip(zipFileName, targetDirectory, True, Nothing, Nothing)
    End Sub

    Public Sub ExtractZip(ByVal zipFileName As String, ByVal targetDirectory As String)
        Dim fz As New ICSharpCode.SharpZipLib.Zip.FastZip
        fz.CreateEmptyDirectories = True
        fz.RestoreDateTimeOnExtract = True
        fz.ExtractZip(zipFileName, targetDirectory, "")
    End Sub

    Public Function TestArchive(ByVal zipFileName As String) As Boolean
        Dim res As Boolean = False
        Dim z As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing
        Try
            z = New ICSharpCode.SharpZipLib.Zip.ZipFile(zipFileName)
            ' Passing True makes the test read entry data as well as headers.
            res = z.TestArchive(True)
        Catch ex As Exception
            ' Any exception, such as a missing or unreadable file, is reported as False rather
            ' than thrown.
            res = False
        Finally
            ' z is still Nothing if the constructor threw, so only an opened file is closed.
            If z IsNot Nothing Then
                z.Close()
            End If
        End Try

        Return res
    End Function

End Class
