' iQCrypt's file format, and TMeta's Apply_Crypt that hands on to it.
Public Class CryptoTests

    Private Shared ReadOnly strContent As String = String.Join(vbCrLf, Enumerable.Range(1, 200).Select(Function(i) "line " & i))

    <Fact>
    Public Sub EncryptFileThenDecryptFileGivesTheFileBack()
        Dim strDir As String = NewFolder()
        File.WriteAllText(strDir & "\plain", strContent)
        ' Both outputs already hold a longer file, which they replace.
        File.WriteAllText(strDir & "\sealed", strContent & strContent)
        File.WriteAllText(strDir & "\opened", strContent & strContent)
        BRADEVIA.iQCrypt.EncryptFile(strDir & "\plain", strDir & "\sealed", "secret")
        Assert.DoesNotContain("line 1", File.ReadAllText(strDir & "\sealed"))
        BRADEVIA.iQCrypt.DecryptFile(strDir & "\sealed", strDir & "\opened", "secret")
        Assert.Equal(strContent, File.ReadAllText(strDir & "\opened"))
    End Sub

    <Fact>
    Public Sub DecryptFileRefusesAChangedFile()
        Dim strDir As String = NewFolder()
        File.WriteAllText(strDir & "\plain", strContent)
        BRADEVIA.iQCrypt.EncryptFile(strDir & "\plain", strDir & "\sealed", "secret")

        Dim arrBytes() As Byte = File.ReadAllBytes(strDir & "\sealed")
        ' Flips the lowest bit of the middle byte. DecryptFile must notice the change and throw
        ' CryptoHelpException with "File Corrupted!" instead of writing altered text.
        arrBytes(arrBytes.Length \ 2) = arrBytes(arrBytes.Length \ 2) Xor CByte(1)
        File.WriteAllBytes(strDir & "\sealed", arrBytes)
        Dim exCorrupted = Assert.Throws(Of BRADEVIA.CryptoHelpException)(Sub() BRADEVIA.iQCrypt.DecryptFile(strDir & "\sealed", strDir & "\opened", "secret"))
        Assert.Equal("File Corrupted!", exCorrupted.Message)
    End Sub

    <Fact>
    Public Sub ApplyCryptEncryptsAFileInPlace()
        Dim strFile As String = NewFolder() & "\PAGES.PRO"
        File.WriteAllText(strFile, strContent)
        ' Input and output are the same path, which works because Apply_Crypt writes to a
        ' temporary file and then copies it over. The password follows TMeta's rule: the prefix
        ' plus the lower-cased file name.
        Call New TMeta.Crypt.clsCryptoAPIandCompression().Apply_Crypt(TMeta.Crypt.cryptFlag.en, strFile, strFile, "DTLpro" & "pages.pro")
        Assert.DoesNotContain("line 1", File.ReadAllText(strFile))
        ' Reading the result back with iQCrypt into a separate file shows that Apply_Crypt writes
        ' iQCrypt's format.
        BRADEVIA.iQCrypt.DecryptFile(strFile, strFile & ".plain", "DTLpro" & "pages.pro")
        Assert.Equal(strContent, File.ReadAllText(strFile & ".plain"))
    End Sub

End Class
