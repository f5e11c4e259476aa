''' <summary>
''' Collects the words above and below as arrays and single words to the left and right; clear drops
''' the arrays but resets the side word objects in place, so both must be set first.
''' </summary>
Public Class clsCnCBoundingWords
    Public TopWords() As clsCnCWord
    Public BottomWords() As clsCnCWord
    Public LeftWord As clsCnCWord
    Public RightWord As clsCnCWord

    Public Sub clear()
        TopWords = Nothing
        BottomWords = Nothing
        LeftWord.Clear()
        RightWord.Clear()
    End Sub

End Class
