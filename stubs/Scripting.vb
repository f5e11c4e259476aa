' Stand-in for Microsoft Scripting Runtime's FileSystemObject and TextStream (Windows COM), with
' only what OCROneJob calls: a text file opened for appending ASCII lines that end in CR LF.
Namespace Scripting

    Public Enum IOMode
        ForAppending = 8
    End Enum

    Public Enum Tristate
        ' ASCII
        TristateFalse = 0
    End Enum

    Public Class FileSystemObject

        Public Function OpenTextFile(ByVal FileName As String, ByVal IOMode As IOMode, ByVal Create As Boolean, ByVal Format As Tristate) As TextStream
            If Not Create AndAlso Not System.IO.File.Exists(FileName) Then
                Throw New System.IO.FileNotFoundException("File not found", FileName)
            End If
            Return New TextStream(New System.IO.StreamWriter(FileName, True, System.Text.Encoding.ASCII))
        End Function

    End Class

    Public Class TextStream

        Private ReadOnly writer As System.IO.StreamWriter

        Friend Sub New(ByVal writer As System.IO.StreamWriter)
            writer.NewLine = vbCrLf
            Me.writer = writer
        End Sub

        Public Sub WriteLine(ByVal Text As String)
            writer.WriteLine(Text)
        End Sub

        Public Sub Close()
            writer.Close()
        End Sub

    End Class

End Namespace
