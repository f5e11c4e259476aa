Option Explicit On 
Imports System.IO
Imports System.Windows.Forms

Public Class clsErrorLog
    'Private vars
    Public Shared oWriter As StreamWriter
    Public Shared strErrorLogFileName As String = Date.Today.ToString("ddMMyyyy")

    Public Shared Sub WriteErrorEntry(ByVal FunctionName As String, ByVal exError As Exception)

        Dim strAppPath As String
        Try

            'Get the current application path (i.e.: the .exe)
            strAppPath = Application.StartupPath & "\"
            strErrorLogFileName = Date.Today.ToString("ddMMyyyy")
            If File.Exists(strAppPath & "TOCRError" & Date.Today.AddDays(-1) & ".log") Then
                'do nothing 
            End If

            oWriter = New StreamWriter(strAppPath & "TOCRError" & strErrorLogFileName & ".log", True) 'True so that we append to the file.

            'Write the error line . . . 
            oWriter.WriteLine("===========================Error===============================")
            oWriter.WriteLine(Date.Now.ToString() & ":" & FunctionName & ":" & exError.Message)
            oWriter.WriteLine("===============================================================")

            'Close the file . . . 
            oWriter.Close()

        Catch exErr As Exception

            If oWriter IsNot Nothing Then oWriter.Close()
            Throw exError

        End Try

    End Sub

End Class
