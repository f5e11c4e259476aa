' Runs ProcessFile on a TIFF path, then optionally encrypts the resulting .PRO file in place in
' the output folder; GetOrientation simply returns GetAngle's result.
Option Strict On
Public Class clsTro

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub TResult(ByVal strTiffName As String, _
        ByVal strOutPutFilePath As String, ByVal blnOutputTextFile As Boolean, _
        ByVal blnEncryptedOutput As Boolean)
        Dim strFinalOCR As String, strFinalOCR_Text As String

        Call ProcessFile(strTiffName, strOutPutFilePath, blnOutputTextFile)
        Dim strTiffelementArray() As String
        strTiffelementArray = Split(strTiffName, "\")

        ' Keeps only the part after the last backslash, uppercased, e.g. C:\a\scan.tif gives
        ' SCAN.TIF.
        strFinalOCR = UCase(strTiffelementArray(UBound(strTiffelementArray)))

        ' Replace is case-sensitive, so it depends on the UCase above, giving SCAN.PRO.
        strFinalOCR = Replace(strFinalOCR, ".TIF", ".PRO")
        strFinalOCR_Text = Replace(strFinalOCR, ".TIF", ".txt")
        ' Adds the separator so the folder plus file name concatenates into a valid path.
        If Right(strOutPutFilePath, 1) <> "\" Then
            strOutPutFilePath = strOutPutFilePath & "\"
        End If
        If blnEncryptedOutput = True Then
            Dim objcryptCompress As Crypt.clsCryptoAPIandCompression
            objcryptCompress = New Crypt.clsCryptoAPIandCompression
            ' The last argument joins DTLpro with the lowercased name, e.g. DTLproscan.pro.
            Call objcryptCompress.Apply_Crypt(Crypt.cryptFlag.en, strOutPutFilePath & strFinalOCR, strOutPutFilePath & strFinalOCR, "DTLpro" & LCase(strFinalOCR))
            objcryptCompress = Nothing
        End If
    End Sub

    Public Function GetOrientation(ByVal strTiffName As String, ByVal intPageNo As Integer) As Integer
        Return GetAngle(strTiffName, intPageNo)
    End Function
End Class
