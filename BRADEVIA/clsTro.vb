Option Explicit On 
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps the OCR engine calls around one job number in _JOBNO, which StartTOCR hands to
''' TOCRInitialise and every other method then passes to the engine. Each public method writes any
''' exception to the event log and to clsErrorLog, then rethrows it.
''' </summary>
Public Class clsTro


    Dim _JOBNO As Integer

    Public Sub New()
        MyBase.New()
    End Sub

    

    ''' <summary>
    ''' Both page numbers default to 0, meaning the whole file; otherwise both must be at least 1
    ''' with intFromPage not above intToPage, e.g. 0 and 5 or 3 and 2 are rejected with a message
    ''' box.
    ''' </summary>
    Public Sub TResult(ByVal strTiffName As String, _
                       ByVal strOutPutFilePath As String, ByVal blnOutputTextFile As Boolean, _
                       ByVal blnEncryptedOutput As Boolean, Optional ByVal intFromPage As Integer = Nothing, _
                       Optional ByVal intToPage As Integer = Nothing)
        Dim strFileName As String
        Dim strPROFileName, strTXTFileName As String
        Dim arrPathParts() As String
        Dim strMsg As String ' as string
        Try
            If intFromPage < 0 Then
                strMsg = "F22A1 :  " & "Invalid Frompage no."
                MsgBox(strMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            If intToPage < 0 Then
                strMsg = "F22A1 :  " & "Invalid Topage no."
                MsgBox(strMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            If intFromPage <= 0 And intToPage > 0 Then
                strMsg = "F22A1 :  " & "Invalid Frompage no."
                MsgBox(strMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            If intFromPage > 0 And intToPage <= 0 Then
                strMsg = "F22A1 :  " & "Invalid Topage no."
                MsgBox(strMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            If intFromPage > intToPage Then
                strMsg = "F22A1 : Topage no cannot be less than Frompage no."
                MsgBox(strMsg, MsgBoxStyle.Critical)
                Exit Sub
            End If


            ' The extension decides which file name is looked for after ProcessFile: .TMP when it
            ' will then be encrypted into .PRO, otherwise .PRO directly.
            If blnEncryptedOutput = True Then
                strPROExt = ".TMP"
            Else
                strPROExt = ".PRO"
            End If
            '                                                      Starting of ocr functionality

            ProcessFile(strTiffName, strOutPutFilePath, blnOutputTextFile, intFromPage, intToPage, _JOBNO)

            ' Takes the last path segment, upper-cased, and swaps .TIF for the chosen extension,
            ' e.g. C:\in\scan01.tif becomes SCAN01.TMP.
            arrPathParts = Split(strTiffName, "\")
            strFileName = UCase(arrPathParts(UBound(arrPathParts)))
            strFileName = Replace(strFileName, ".TIF", strPROExt)
            strTXTFileName = Replace(strFileName, ".TIF", ".txt")
            ' Ensures a trailing backslash before file names are appended.
            If Right(strOutPutFilePath, 1) <> "\" Then
                strOutPutFilePath = strOutPutFilePath & "\"
            End If

            ' SCAN01.TMP is encrypted into SCAN01.PRO with the prefix plus the lower-cased name
            ' "scan01.tmp" as password, so decryption needs that same string; the temporary file
            ' is then deleted.
            If blnEncryptedOutput = True Then
                ' calling encrypt function to encrypt the tmp file generated above.
                iQCrypt.EncryptFile(strOutPutFilePath & strFileName, strOutPutFilePath & (strFileName.ToUpper.Replace(".TMP", ".PRO")), "PASSWORD_PREFIX" & (LCase(strFileName)))
                System.IO.File.Delete(strOutPutFilePath & strFileName)
            End If

        Catch ex As Exception
            ' Logs to both the event log and the file log, then rethrows so the caller still sees
            ' the failure.
            EventLog.WriteEntry("TOCR-TResult", ex.Message)
            clsErrorLog.WriteErrorEntry("TResult", ex)
            Throw ex
        End Try
    End Sub

    Public Function GetOrientation(ByVal strTiffName As String, _
                                      ByVal intPageNo As Integer) As Integer
        Try
            Return GetAngle(strTiffName, intPageNo)
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-GetOrientation", ex.Message)
            clsErrorLog.WriteErrorEntry("GetOrientation", ex)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Page numbers are 1-based while the loop index is 0-based; with both 0 every page is
    ''' processed, otherwise the loop runs to the lower of intToPage and the page count, e.g. pages
    ''' 2 to 4 of a 10-page file give indexes 1 to 3.
    ''' </summary>
    Public Function ProcessTOCRFile(ByVal strTiffName As String, ByVal intFromPage As Integer, _
                                    ByVal intToPage As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As String()
        Dim i, t As Integer
        Try
            Dim pgcount As Integer
            Dim TInfo As TOCRJOBINFO

            TInfo = New TOCRJOBINFO()

            ' Asks the engine for the file's page count, which bounds the loop below.
            TOCRGetNumPages(_JOBNO, strTiffName, 0, pgcount)
            TInfo.InputFile = strTiffName
            TInfo.JobType = 0
            TInfo.ProcessOptions.StructId = 2

            If intFromPage = 0 And intToPage = 0 Then
                intFromPage = 1
            Else
                If intToPage < pgcount Then
                    pgcount = intToPage
                End If

            End If

            ' ArrPRO is reset to Nothing so the array returned reflects only this call; if no page
            ' adds to it, the function returns Nothing.
            ReDim ArrPRO(0)
            Array.Clear(ArrPRO, 0, ArrPRO.Length)
            ArrPRO = Nothing

            ' One results object is reused for every page.
            Dim results As New TOCRRESULTS()
            For i = intFromPage - 1 To pgcount - 1
                TInfo.PageNo = i
                t = 0
                OCROneJob1(strTiffName, i, _JOBNO, results, TInfo, X1, Y1)

            Next
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-ProcessTOCRFile", ex.Message)
            clsErrorLog.WriteErrorEntry("ProcessTOCRFile", ex)
            Throw ex
        End Try
        Return ArrPRO
    End Function

    Public Function StartTOCR() As Boolean
        Try

            ' Nothing compared with an Integer is 0, so initialisation runs only when
            ' TOCRSetErrorMode returns 0; otherwise the function falls through and returns False.
            If TOCRSetErrorMode(-1, 0) = Nothing Then
                'properLicensecode
                Dim strLicence(1) As Integer
                strLicence(0) = 0
                strLicence(1) = 0
                Dim RC As Integer
                RC = TOCRInitialise(_JOBNO, strLicence(0))
                ' Any non-zero code from TOCRInitialise gives False.
                If RC <> Nothing Then
                    Return False
                End If
                Return True
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-StartTOCR", ex.Message)
            clsErrorLog.WriteErrorEntry("StartTOCR", ex)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' The shutdown code is ignored; True is returned unless the call throws.
    ''' </summary>
    Public Function StopTOCR() As Boolean
        Try
            Dim lngRes As Integer
            lngRes = TOCRShutdown(-1)

        Catch ex As Exception
            EventLog.WriteEntry("TOCR-StopTOCR", ex.Message)
            clsErrorLog.WriteErrorEntry("StopTOCR", ex)
            Throw ex
        End Try
        Return True
    End Function

   
End Class
