' Stand-in binding for the TOCR engine DLL (TOCRdll, a commercial Windows OCR library that these
' machines lack), written from its callers in Main.vb and clsTro.vb with only what they use. The
' native side is tocrdll.c beside this file, which hands the work on to Tesseract.
Imports System.Runtime.InteropServices

Public Module TOCRDeclares

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TOCRPROCESSOPTIONS
        Public StructId As Integer
        ' 1 finds the columns and blocks of a whole page; 0 reads the image as one block of text.
        Public SectioningOn As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure TOCRJOBINFO
        Public JobType As Integer
        Public InputFile As String
        ' 0-based
        Public PageNo As Integer
        Public ProcessOptions As TOCRPROCESSOPTIONS
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TOCRRESULTSHEADER
        Public NumItems As Integer
        Public XPixelsPerInch As Integer
        Public YPixelsPerInch As Integer
    End Structure

    ''' <summary>
    ''' One recognised character, laid out as Main's TOCRRESULTSITEMEXHDR: 16 bytes under Pack 4.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure TOCRRESULTSITEM
        Public StructId As Short
        Public OCRCha As Short
        Public Confidence As Single
        Public XPos As Short
        Public YPos As Short
        Public XDim As Short
        Public YDim As Short
    End Structure

    Public Structure TOCRRESULTS
        Public Hdr As TOCRRESULTSHEADER
        Public Item() As TOCRRESULTSITEM
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure TOCRRESULTSITEMEXALT
        Public OCRCha As Short
        Public Confidence As Single
    End Structure

    Public Structure TOCRRESULTSITEMEX
        Public StructId As Short
        Public OCRCha As Short
        Public Confidence As Single
        Public XPos As Short
        Public YPos As Short
        Public XDim As Short
        Public YDim As Short
        Public Alt() As TOCRRESULTSITEMEXALT

        Public Sub Initialize()
            ReDim Alt(4)
        End Sub
    End Structure

    Public Structure TOCRRESULTSEX
        Public Hdr As TOCRRESULTSHEADER
        Public Item() As TOCRRESULTSITEMEX
    End Structure

    Public Declare Function TOCRSetErrorMode Lib "TOCRdll" (ByVal JobNo As Integer, ByVal ErrorMode As Integer) As Integer
    Public Declare Function TOCRGetErrorMode Lib "TOCRdll" (ByVal JobNo As Integer, ByRef ErrorMode As Integer) As Integer
    Public Declare Function TOCRInitialise Lib "TOCRdll" (ByRef JobNo As Integer, ByRef PassIds As Integer) As Integer
    Public Declare Function TOCRShutdown Lib "TOCRdll" (ByVal JobNo As Integer) As Integer
    Public Declare Function TOCRGetNumPages Lib "TOCRdll" (ByVal JobNo As Integer, ByVal Filename As String, ByVal JobType As Integer, ByRef NumPages As Integer) As Integer
    Public Declare Function TOCRDoJob Lib "TOCRdll" (ByVal JobNo As Integer, ByRef JobInfo As TOCRJOBINFO) As Integer
    Public Declare Function TOCRWaitForJob Lib "TOCRdll" (ByVal JobNo As Integer, ByRef JobStatus As Integer) As Integer
    Public Declare Function TOCRGetJobStatus Lib "TOCRdll" (ByVal JobNo As Integer, ByRef JobStatus As Integer) As Integer
    Public Declare Function TOCRGetJobStatusEx Lib "TOCRdll" (ByVal JobNo As Integer, ByRef JobStatus As Integer, ByRef Progress As Single, ByRef AutoOrientation As Integer) As Integer
    Public Declare Function TOCRGetJobStatusMsg Lib "TOCRdll" (ByVal JobNo As Integer, ByVal Msg As String) As Integer
    ' Two-call read: with ResultsInf smaller than the results, only the length comes back.
    Public Declare Function TOCRGetJobResults Lib "TOCRdll" (ByVal JobNo As Integer, ByRef ResultsInf As Integer, ByRef Results As Byte) As Integer
    Public Declare Function TOCRGetJobResultsEx Lib "TOCRdll" (ByVal JobNo As Integer, ByVal Mode As Integer, ByRef ResultsInf As Integer, ByRef ResultsEx As Byte) As Integer

End Module
