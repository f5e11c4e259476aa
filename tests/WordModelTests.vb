''' <summary>
''' Checks the word model's copy and clear rules. clsCnCUWOPage stores a copy of each pushed word,
''' so later changes to the caller's object never reach the page. Its Clear zeroes the count and
''' page number and leaves Word as Nothing. Clone and DeepClone of both word classes return distinct
''' objects with equal fields. clsCnCWord.Clear keeps WordNumber, while clsCnCUWOWord's clear zeroes
''' all seven fields read. clsCnCBoundingWords.clear drops both row arrays but empties the side
''' words in place.
''' </summary>
Public Class WordModelTests

    <Fact>
    Public Sub PageKeepsACopyOfEveryWordPushedAndClearEmptiesIt()
        Dim objPage As New clsCnCUWOPage With {.PageNo = 3}
        Dim objWord As New clsCnCUWOWord("first", 1, 2, 3, 4, 1, 0)
        objPage.Push(objWord)
        ' The word is changed after the push, and the page must still hold "first".
        objWord.strWord = "changed"
        objPage.Push(New clsCnCUWOWord("second", 5, 6, 7, 8, 2, 0))

        Assert.Equal(2, objPage.WordCount)
        Assert.Equal({"first", "second"}, objPage.Word.Select(Function(w) w.strWord))
        Assert.NotSame(objWord, objPage.Word(0))
        objPage.Clear()
        Assert.Equal(0, objPage.WordCount)
        Assert.Equal(0, objPage.PageNo)
        Assert.Null(objPage.Word)
    End Sub

    <Fact>
    Public Sub CnCWordClonesAreCopiesAndClearKeepsTheWordNumber()
        Dim objWord As New clsCnCWord With {.strWord = "total", .Confidence = 0.9, .Left = 10, .LineNo = 2, .WordNumber = 7}
        For Each objCopy As clsCnCWord In {objWord.Clone(), objWord.DeepClone()}
            Assert.NotSame(objWord, objCopy)
            Assert.Equal("total", objCopy.strWord)
            Assert.Equal(10, objCopy.Left)
            Assert.Equal(7, objCopy.WordNumber)
        Next
        objWord.Clear()
        Assert.Equal("", objWord.strWord)
        Assert.Equal(0, objWord.Confidence)
        Assert.Equal(0, objWord.Left)
        Assert.Equal(0, objWord.LineNo)
        ' WordNumber survives Clear while the other fields checked reset to empty or zero.
        Assert.Equal(7, objWord.WordNumber)
    End Sub

    <Fact>
    Public Sub UWOWordClonesAreCopiesAndClearEmptiesIt()
        Dim objWord As New clsCnCUWOWord("word", 1, 2, 3, 4, 5, 6)
        For Each objCopy As clsCnCUWOWord In {objWord.Clone(), objWord.DeepClone()}
            Assert.NotSame(objWord, objCopy)
            Assert.Equal({"word", "1", "2", "3", "4", "5", "6"}, {objCopy.strWord, CStr(objCopy.Left), CStr(objCopy.Top), CStr(objCopy.Right), CStr(objCopy.Bottom), CStr(objCopy.SerialNo), CStr(objCopy.Pointer)})
        Next
        objWord.clear()
        Assert.Equal({"", "0", "0", "0", "0", "0", "0"}, {objWord.strWord, CStr(objWord.Left), CStr(objWord.Top), CStr(objWord.Right), CStr(objWord.Bottom), CStr(objWord.SerialNo), CStr(objWord.Pointer)})
    End Sub

    <Fact>
    Public Sub BoundingWordsClearDropsTheRowsAndEmptiesTheSideWords()
        Dim objLeft As New clsCnCWord With {.strWord = "left"}
        Dim objBounds As New clsCnCBoundingWords With {.TopWords = {New clsCnCWord()}, .BottomWords = {New clsCnCWord()}, .LeftWord = objLeft, .RightWord = New clsCnCWord With {.strWord = "right"}}
        objBounds.clear()
        Assert.Null(objBounds.TopWords)
        Assert.Null(objBounds.BottomWords)
        ' The same LeftWord object is kept and only its fields are emptied, so other holders of it
        ' see the change too.
        Assert.Same(objLeft, objBounds.LeftWord)
        Assert.Equal("", objBounds.LeftWord.strWord)
        Assert.Equal("", objBounds.RightWord.strWord)
    End Sub

End Class
