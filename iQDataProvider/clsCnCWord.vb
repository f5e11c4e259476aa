' Holds one recognized word with its text, script, confidence, bounding box, character coordinates
' kept as strings, and its line and page. Clear blanks every field except the word number. Clone
' and DeepClone both return a memberwise copy as Object, so callers must cast the result back to
' clsCnCWord.
Imports System

<Serializable()> _
Public Class clsCnCWord : Implements ICloneable
    Public strWord As String
    Public strScriptType As String 'Language Script Typeface
    Public Confidence As Double
    Public ConfString As String
    Public Top As Integer
    Public Left As Integer
    Public Bottom As Integer
    Public Right As Integer
    Public X1Char As String
    Public Y1Char As String
    Public X2Char As String
    Public Y2Char As String
    Public AvgCharX1 As Integer
    Public AvgCharY1 As Integer
    Public LineNo As Integer
    Public PageNo As Integer
    Private _wordNo As Integer

    ''' <summary>
    ''' Leaves _wordNo untouched, so a cleared word keeps its WordNumber.
    ''' </summary>
    Public Sub Clear()
        Me.strWord = ""
        Me.Confidence = 0
        Me.ConfString = ""
        Me.Top = 0
        Me.Left = 0
        Me.Bottom = 0
        Me.Right = 0
        Me.X1Char = ""
        Me.Y1Char = ""
        Me.X2Char = ""
        Me.Y2Char = ""
        Me.AvgCharX1 = 0
        Me.AvgCharY1 = 0
        Me.strScriptType = ""
        Me.LineNo = 0
        Me.PageNo = 0
    End Sub

    ''' <summary>
    ''' Declared without As, so the property is typed Object, and the setter converts the value to
    ''' Integer, throwing if it cannot.
    ''' </summary>
    Public Property WordNumber()
        Get
            Return _wordNo
        End Get
        Set(ByVal value)
            _wordNo = value
        End Set
    End Property

    Public Function Clone() Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    Public Function DeepClone()
        'All fields are value types or immutable strings, so a memberwise copy is a full deep copy.
        Return Me.MemberwiseClone()
    End Function

End Class
