' Calls each library once on a TIFF that its user names:
'   mono Example.exe TIFF OUTDIR    (TIFF Windows-style, with backslashes)
Module Program

    Sub Main(ByVal args() As String)
        Dim strTiff As String = args(0)
        Dim strOutDir As String = args(1)
        Dim arrPathParts() As String = Split(strTiff, "\")
        Dim strName As String = UCase(arrPathParts(UBound(arrPathParts)))
        Dim strPRO As String = Replace(strName, ".TIF", ".PRO")
        Dim strTXT As String = Replace(strName, ".TIF", ".txt")
        ' Path.Combine: under Mono, backslashes are mapped in file names but not in new folders.
        System.IO.Directory.CreateDirectory(System.IO.Path.Combine(strOutDir, "tmeta"))

        ' BRADEVIA
        Dim objTro As New BRADEVIA.clsTro
        Console.WriteLine("Orientation of page 1: " & objTro.GetOrientation(strTiff, 1))
        objTro.StartTOCR()
        objTro.TResult(strTiff, strOutDir, True, False)
        Console.WriteLine("Text (" & strTXT & "):")
        Console.Write(System.IO.File.ReadAllText(strOutDir & "\" & strTXT))
        Dim arrLine() As String = objTro.ProcessTOCRFile(strTiff, 1, 1, 100, 50, 0, 0)
        Console.WriteLine("First line of page 1, zone offset 100, 50 (text, confidences, L, T, R, B):")
        For i As Integer = 0 To 5
            Console.WriteLine("  " & arrLine(i))
        Next
        objTro.StopTOCR()

        ' TMeta: encrypted result, read back with iQCrypt
        Dim strTMetaDir As String = strOutDir & "\tmeta"
        Dim objTMeta As New TMeta.clsTro
        objTMeta.TResult(strTiff, strTMetaDir, True, True)
        Dim strPlain As String = System.IO.Path.GetTempFileName()
        BRADEVIA.iQCrypt.DecryptFile(strTMetaDir & "\" & strPRO, strPlain, "DTLpro" & LCase(strPRO))
        Console.WriteLine("Decrypted " & strTMetaDir & "\" & strPRO & ", first lines:")
        Dim arrPRO() As String = System.IO.File.ReadAllLines(strPlain)
        For i As Integer = 0 To Math.Min(9, UBound(arrPRO))
            Console.WriteLine("  " & arrPRO(i))
        Next
        System.IO.File.Delete(strPlain)

        ' iQDataProvider: the words of the first line on a page
        Dim objPage As New iQDataProvider.clsCnCUWOPage
        Dim arrWords() As String = Split(arrLine(0), " ")
        For i As Integer = 0 To UBound(arrWords)
            objPage.Push(New iQDataProvider.clsCnCUWOWord(arrWords(i), 0, 0, 0, 0, i + 1, 0))
        Next
        Console.WriteLine("Page words: " & objPage.WordCount)
        For Each objWord As iQDataProvider.clsCnCUWOWord In objPage.Word
            Console.WriteLine("  " & objWord.SerialNo & " " & objWord.strWord)
        Next
    End Sub

End Module
