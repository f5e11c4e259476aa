''' <summary>
''' Application exception whose only constructor passes a message to the base class.
''' </summary>
Public Class CryptoHelpException : Inherits System.ApplicationException
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class
