''' <summary>
''' Holds one word's text with the left, top, right and bottom edges of its box, plus a serial
''' number and a pointer value, all as public fields. Both clone methods return a memberwise copy
''' typed as Object, so callers must cast the result, and the Serializable attribute lets instances
''' be serialized as they stand.
''' </summary>
<Serializable()> _
Public Class clsCnCUWOWord : Implements ICloneable

    Public strWord As String
    Public Top As Integer
    Public Left As Integer
    Public Bottom As Integer
    Public Right As Integer
    Public SerialNo As Integer
    Public Pointer As Integer

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Function DeepClone() As Object
        '  All fields are values or immutable strings, so a memberwise copy is a full copy
        Return MemberwiseClone()
    End Function

    Public Sub clear()
        strWord = ""
        Top = 0
        Left = 0
        Bottom = 0
        Right = 0
        SerialNo = 0
        Pointer = 0
    End Sub

    Public Sub New()
        strWord = ""
        Top = 0
        Left = 0
        Bottom = 0
        Right = 0
        SerialNo = 0
        Pointer = 0
    End Sub

    ''' <summary>
    ''' Arguments arrive in left, top, right, bottom order, unlike the field declarations, so
    ''' callers must pass Lt before Tp.
    ''' </summary>
    Public Sub New(ByVal sW As String, ByVal Lt As Integer, ByVal Tp As Integer, _
                   ByVal Rt As Integer, ByVal Bm As Integer, ByVal SNo As Integer, _
                   ByVal Ptr As Integer)
        strWord = sW
        Top = Tp
        Left = Lt
        Bottom = Bm
        Right = Rt
        SerialNo = SNo
        Pointer = Ptr
    End Sub

End Class
