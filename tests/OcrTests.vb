' OCR through both clsTro classes and the TOCR stand-in; the runner takes one test at a time.
Public Class OcrTests

    ''' <summary>
    ''' Keeps the lines ending in ", Page settings". There is one such line per page written, so the
    ''' result's length counts the pages in a .PRO file.
    ''' </summary>
    Private Shared Function PageHeaders(ByVal arrPRO() As String) As String()
        Return arrPRO.Where(Function(strLine) strLine.EndsWith(", Page settings")).ToArray()
    End Function

    <Fact>
    Public Sub TResultWritesAPageBlockPerPageAndTheText()
        Dim strDir As String = NewFolder()
        Dim objTro As New BRADEVIA.clsTro
        Assert.True(objTro.StartTOCR())
        ' The last argument False leaves PAGES.PRO unencrypted. The output names are the TIFF's
        ' name in upper case with .PRO and .txt.
        objTro.TResult(strDir & "\pages.tif", strDir, True, False)
        Assert.True(objTro.StopTOCR())

        Dim arrPRO() As String = File.ReadAllLines(strDir & "\PAGES.PRO")
        ' The .PRO file opens with the version line, an empty line and the TIFF's full path.
        Assert.Equal({"390,0,880" & vbTab & "Version, Format, Confidence", "", strDir & "\pages.tif"}, arrPRO.Take(3))
        Dim arrHeaders() As String = PageHeaders(arrPRO)
        Assert.Equal(2, arrHeaders.Length)
        ' Page 1 is upright at 300 per inch. The number just before " Page settings" is the
        ' 1-based page number.
        Assert.Equal("0,300,300,0,0,300,0,0,0,0,0,0,1, Page settings", arrHeaders(0))
        ' Page 2 lies a quarter turn off, and either direction is accepted.
        Assert.Matches("^(90|270),300,300,0,0,300,0,0,0,0,0,0,2, Page settings$", arrHeaders(1))
        ' First line: text, a confidence digit per character, two "*", then L, T, R, B in
        ' 1200-per-inch units (4 per pixel at 300 dpi), one entry per character, then "*".
        Assert.Equal({"*", "*", "*", "*"}, arrPRO.Skip(4).Take(4))
        Dim strText As String = arrPRO(8)
        Assert.Contains("quick brown fox", strText)
        Assert.Matches("^[0-9]+$", arrPRO(9))
        ' There is one confidence digit for each character of the text, spaces included.
        Assert.Equal(Len(strText), Len(arrPRO(9)))
        Assert.Equal({"*", "*"}, arrPRO.Skip(10).Take(2))
        For Each strList As String In arrPRO.Skip(12).Take(4)
            Dim arrValues() As Integer = strList.Split(","c).Select(Function(s) CInt(s)).ToArray()
            Assert.Equal(Len(strText), arrValues.Length)
            ' Coordinates are in 1200-per-inch units, so at 300 dpi each one is a multiple of 4.
            ' For example, pixel 25 is written as 100.
            Assert.All(arrValues, Sub(v) Assert.Equal(0, v Mod 4))
        Next
        Assert.Equal("*", arrPRO(16))

        Dim strTxt As String = File.ReadAllText(strDir & "\PAGES.txt")
        Assert.Contains("quick brown fox", strTxt)
        Assert.Contains("daft zebras", strTxt)
    End Sub

    <Fact>
    Public Sub TResultWithARangeWritesOnlyThosePages()
        Dim strDir As String = NewFolder()
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        ' The range 2 to 2 limits both the .PRO and the text to page 2, so page 1's "fox" must be
        ' absent.
        objTro.TResult(strDir & "\pages.tif", strDir, True, False, 2, 2)
        objTro.StopTOCR()

        Dim arrHeaders() As String = PageHeaders(File.ReadAllLines(strDir & "\PAGES.PRO"))
        Assert.Single(arrHeaders)
        Assert.EndsWith(",2, Page settings", arrHeaders(0))
        Dim strTxt As String = File.ReadAllText(strDir & "\PAGES.txt")
        Assert.Contains("daft zebras", strTxt)
        Assert.DoesNotContain("fox", strTxt)
    End Sub

    <Fact>
    Public Sub TResultEncryptedLeavesOnlyTheEncryptedResultAndTheText()
        Dim strDir As String = NewFolder()
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        objTro.TResult(strDir & "\pages.tif", strDir, True, True)
        objTro.StopTOCR()

        ' With encryption on, the plain result is first written to PAGES.TMP, and that file must
        ' be gone once TResult returns.
        Assert.False(File.Exists(strDir & "\PAGES.TMP"))
        Assert.Contains("quick brown fox", File.ReadAllText(strDir & "\PAGES.txt"))
        Assert.DoesNotContain("390,0,880", File.ReadAllText(strDir & "\PAGES.PRO"))
        ' Here the password is the prefix plus the lower-cased name of the temporary file,
        ' "pages.tmp", not of the .PRO.
        BRADEVIA.iQCrypt.DecryptFile(strDir & "\PAGES.PRO", strDir & "\plain", "PASSWORD_PREFIX" & "pages.tmp")
        Dim strPlain As String = File.ReadAllText(strDir & "\plain")
        Assert.StartsWith("390,0,880", strPlain)
        Assert.Contains("quick brown fox", strPlain)
    End Sub

    ' Each row takes another of TResult's checks.
    <Theory>
    <InlineData(-1, 2)>
    <InlineData(1, -2)>
    <InlineData(0, 2)>
    <InlineData(2, 0)>
    <InlineData(3, 2)>
    Public Sub TResultRefusesAWrongPageRange(ByVal intFrom As Integer, ByVal intTo As Integer)
        ' The rows break one check each: a negative start, a negative end, a zero start, a zero
        ' end, and a start past the end.
        Dim strDir As String = NewFolder()
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        Dim lstBoxes As List(Of String) = DismissBoxes(Sub() objTro.TResult(strDir & "\pages.tif", strDir, True, False, intFrom, intTo))
        objTro.StopTOCR()

        ' Each refusal shows a message box starting with "F22A1 : ", which DismissBoxes closes and
        ' collects.
        Assert.Contains(lstBoxes, Function(strText) strText.StartsWith("F22A1 : "))
        ' Only the copied TIFF may remain, so a refused range must write no output at all.
        Assert.Equal({"pages.tif"}, Directory.GetFiles(strDir.Replace("\", "/")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub ProcessTOCRFileGivesSixStringsPerLineShiftedByTheZone()
        Dim strTiff As String = NewFolder() & "\pages.tif"
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        Dim arrPlain() As String = objTro.ProcessTOCRFile(strTiff, 1, 1, 0, 0, 0, 0)
        Dim arrShifted() As String = objTro.ProcessTOCRFile(strTiff, 1, 1, 100, 50, 0, 0)
        objTro.StopTOCR()

        ' Six strings per line (text, confidences, L, T, R, B) across three lines gives 18.
        Assert.Equal(18, arrShifted.Length)
        Assert.Contains("quick brown fox", arrShifted(0))
        Dim strText As String = arrShifted(0)
        ' Spaces stand as "#" in the confidences and the boxes; every box moves by X1, Y1.
        Assert.Equal(Len(strText), Len(arrShifted(1)))
        For k As Integer = 2 To 5
            Assert.Equal(Len(strText), arrShifted(k).Split(","c).Length)
        Next
        For j As Integer = 0 To Len(strText) - 1
            ' Spaces have no box; "#" stands in their place in the confidence string and in every
            ' coordinate list.
            Assert.Equal(strText(j) = " "c, arrShifted(1)(j) = "#"c)
            For k As Integer = 2 To 5
                Dim strPlain As String = arrPlain(k).Split(","c)(j)
                Dim strShifted As String = arrShifted(k).Split(","c)(j)
                If strText(j) = " "c Then
                    Assert.Equal("#", strShifted)
                Else
                    ' Even k (L and R) shift by X1 and odd k (T and B) by Y1. For example, a left
                    ' edge of 40 becomes 140 and a top of 12 becomes 62.
                    Assert.Equal(CInt(strPlain) + If(k Mod 2 = 0, 100, 50), CInt(strShifted))
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub GetOrientationGivesTheQuarterTurnsOfAPage()
        Dim strDir As String = NewFolder()
        Dim strTiff As String = strDir & "\pages.tif"
        ' No StartTOCR is needed here, because GetOrientation opens and closes a job of its own.
        Assert.Equal(0, New BRADEVIA.clsTro().GetOrientation(strTiff, 1))
        Assert.Contains(New BRADEVIA.clsTro().GetOrientation(strTiff, 2), {90, 270})
        Assert.Equal(0, New TMeta.clsTro().GetOrientation(strTiff, 1))
        Assert.Contains(New TMeta.clsTro().GetOrientation(strTiff, 2), {90, 270})

        ' GetOrientation closes only its own job: a session opened before it still works.
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        objTro.GetOrientation(strTiff, 1)
        ' A session opened before GetOrientation must still read page 1 afterwards.
        objTro.TResult(strTiff, strDir, True, False, 1, 1)
        objTro.StopTOCR()
        Assert.Contains("quick brown fox", File.ReadAllText(strDir & "\PAGES.txt"))
    End Sub

    <Fact>
    Public Sub TMetaTResultEncryptsTheResultInPlace()
        Dim strDir As String = NewFolder()
        ' TMeta's clsTro is used without StartTOCR and encrypts PAGES.PRO in place, with the
        ' prefix plus "pages.pro" as the password.
        Call New TMeta.clsTro().TResult(strDir & "\pages.tif", strDir, True, True)

        Assert.Contains("daft zebras", File.ReadAllText(strDir & "\PAGES.txt"))
        BRADEVIA.iQCrypt.DecryptFile(strDir & "\PAGES.PRO", strDir & "\plain", "DTLpro" & "pages.pro")
        Dim arrPlain() As String = File.ReadAllLines(strDir & "\plain")
        Assert.Equal("390,0,880" & vbTab & "Version, Format, Confidence", arrPlain(0))
        Assert.Equal(2, PageHeaders(arrPlain).Length)
    End Sub

    <Fact>
    Public Sub TResultOnAMissingTiffThrowsAndLogsTheError()
        Dim strDir As String = NewFolder()
        Dim objTro As New BRADEVIA.clsTro
        objTro.StartTOCR()
        Try
            ' StopTOCR runs in Finally, so the session closes even if TResult does not throw and
            ' the assertion fails.
            Assert.ThrowsAny(Of Exception)(Sub() objTro.TResult(strDir & "\missing.tif", strDir, True, True))
        Finally
            objTro.StopTOCR()
        End Try
        ' The log entry is named ":TResult:", in the block format that ErrorLogTests checks.
        Assert.Contains(":TResult:", File.ReadAllText(ErrorLogTests.LogFile()))
    End Sub

End Class
