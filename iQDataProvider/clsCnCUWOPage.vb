Option Strict Off
Option Explicit On
Public Class clsCnCUWOPage

    Public WordCount As Integer
    Public PageNo As Integer
    Public Word() As clsCnCUWOWord

    Public Sub Clear()
        WordCount = 0
        PageNo = 0
        Erase Word
    End Sub

    Public Sub Push(ByVal ObjUWOWord As clsCnCUWOWord)
        ' Grows the array by one slot per call, copying the existing entries, so Word ends up
        ' holding WordCount elements, each a deep copy of the word pushed.
        ReDim Preserve Word(WordCount)
        Word(WordCount) = ObjUWOWord.DeepClone
        WordCount = WordCount + 1
    End Sub

End Class
