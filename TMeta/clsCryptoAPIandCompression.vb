Namespace Crypt

    Public Enum cryptFlag
        en
    End Enum

    Public Class clsCryptoAPIandCompression

        ''' <summary>
        ''' Encrypts inFile into outFile in iQCrypt's format, the project's one encrypted-file
        ''' format, so iQCrypt.DecryptFile with the same password reads it back. The two may be the
        ''' same file: the result goes through a temporary file first.
        ''' </summary>
        Public Sub Apply_Crypt(ByVal flag As cryptFlag, ByVal inFile As String, ByVal outFile As String, ByVal password As String)
            Dim strTempFile As String = System.IO.Path.GetTempFileName()
            Try
                iQCrypt.EncryptFile(inFile, strTempFile, password)
                System.IO.File.Copy(strTempFile, outFile, True)
            Finally
                System.IO.File.Delete(strTempFile)
            End Try
        End Sub

    End Class

End Namespace
