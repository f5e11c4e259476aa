''' <summary>
''' Checks that clsErrorLog.WriteErrorEntry appends a three-line block to the day's log, named by
''' ddMMyyyy, in the application folder. The block holds an "Error" banner, a line ending in the
''' entry name and message, and a rule of 63 equals signs. Only text added after the call is
''' compared.
''' </summary>
Public Class ErrorLogTests

    ''' <summary>
    ''' TOCRError&lt;day&gt;&lt;month&gt;&lt;year&gt;.log in the application folder.
    ''' </summary>
    Friend Shared Function LogFile() As String
        Return Path.Combine(System.Windows.Forms.Application.StartupPath, "TOCRError" & Date.Today.ToString("ddMMyyyy") & ".log")
    End Function

    <Fact>
    Public Sub WriteErrorEntryAppendsABlockToTheDaysLog()
        Dim strBefore As String = If(File.Exists(LogFile()), File.ReadAllText(LogFile()), "")
        BRADEVIA.clsErrorLog.WriteErrorEntry("SomeEntry", New InvalidOperationException("went wrong"))

        ' Splits on CR LF or LF and drops empty entries, so the count holds whatever line ending
        ' or trailing newline the log uses.
        Dim arrAdded() As String = File.ReadAllText(LogFile()).Substring(strBefore.Length).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, arrAdded.Length)
        Assert.Equal("===========================Error===============================", arrAdded(0))
        Assert.EndsWith(":SomeEntry:went wrong", arrAdded(1))
        Assert.Equal(New String("="c, 63), arrAdded(2))
    End Sub

End Class
