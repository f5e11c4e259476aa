' Folders and message boxes for the tests. Paths are handed in Windows-style, with backslashes, as
' the callers build them; Mono maps them back (MONO_IOMAP=all).
Module TestFiles

    ''' <summary>
    ''' A new folder holding a copy of data/pages.tif; returns the folder's path with backslashes.
    ''' </summary>
    Function NewFolder() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "tocr-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Dim strData As String = Path.Combine(Path.GetDirectoryName(GetType(TestFiles).Assembly.Location), "data")
        File.Copy(Path.Combine(strData, "pages.tif"), Path.Combine(strDir, "pages.tif"))
        Return strDir.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Runs the action, closing every message box that it shows; returns the texts of the boxes.
    ''' </summary>
    Function DismissBoxes(ByVal action As Action) As List(Of String)
        Dim lstTexts As New List(Of String)
        Dim objTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler objTimer.Tick,
            Sub()
                For Each objForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                    ' The message is held in a field of the box's form.
                    For Each objField In objForm.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        If objField.FieldType Is GetType(String) AndAlso objField.GetValue(objForm) IsNot Nothing Then
                            lstTexts.Add(CStr(objField.GetValue(objForm)))
                        End If
                    Next
                    objForm.Close()
                Next
            End Sub
        objTimer.Start()
        Try
            action()
        Finally
            objTimer.Dispose()
        End Try
        Return lstTexts
    End Function

End Module
