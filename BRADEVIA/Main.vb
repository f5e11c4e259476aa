' Runs optical character recognition on TIFF pages through the engine calls in TOCRDeclares and
' turns the recognised characters into line records; it also packs a Bitmap as a
' device-independent bitmap into an unnamed file mapping. ProcessFile walks the requested pages
' and hands each one to OCROneJob. OCROneJob starts the job, polls until it ends, reads the raw
' result buffer through GetResults and appends records to the result file and, optionally, a text
' file. OCROneJob1 builds the same kind of records into the shared ArrPRO array instead. GetAngle
' asks OCROneJob2 for a page's rotation in degrees.
Imports System.IO
Imports System.Runtime.InteropServices

Public Module Main

    ' DIB Colours
    Private Const DIB_RGB_COLORS As Int32 = 0
    ' DIB Compression
    Private Const BI_RGB As Int32 = 0

    ''' <summary>
    ''' Page protection for the mapping made by CreateFileMappingMy; read-write is needed because
    ''' the DIB is written into it through a view.
    ''' </summary>
    Private Const PAGE_READWRITE As Int32 = &H4
    ''' <summary>
    ''' Access requested for the view, so that header, palette and pixel rows can be copied into the
    ''' mapped memory.
    ''' </summary>
    Private Const FILE_MAP_WRITE As Int32 = &H2

    'for CloseHandles windows  fucntion ,Needed
    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean
    'for Sleep the threed windows  fucntion ,Added

    Private Declare Auto Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    'Created MemoryFileMapping Functions
    Private Declare Function CreateFileMappingMy Lib "kernel32" Alias "CreateFileMappingA" (ByVal hFile As Int32, ByVal lpFileMappigAttributes As Int32, ByVal flProtect As Int32, ByVal dwMaximumSizeHigh As Int32, ByVal dwMaximumSizeLow As Int32, ByVal lpName As Int32) As IntPtr
    ''' <summary>
    ''' Both conversion routines pass 0 as the byte count, which maps the section from offset 0 to
    ''' its end, that is all pSize bytes.
    ''' </summary>
    Private Declare Function MapViewOfFileMy Lib "kernel32" Alias "MapViewOfFile" (ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As Int32, ByVal dwFileOffsetHigh As Int32, ByVal dwFileOffsetLow As Int32, ByVal dwNumberOfBytesToMap As Int32) As IntPtr
    ''' <summary>
    ''' Only the view is released; the mapping handle stays open, and on success it is the value the
    ''' conversion routines return.
    ''' </summary>
    Private Declare Function UnmapViewOfFileMy Lib "kernel32" Alias "UnmapViewOfFile" (ByVal lpBaseAddress As IntPtr) As Long

    ''' <summary>
    ''' The destination is a plain Int32 address, so ConvertBitmapToMMF2 can pass a computed
    ''' position inside the mapped view while the source stays an IntPtr.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal lpvDest As Int32, ByVal lpvSrc As IntPtr, ByVal cbCopy As Int32)

    ''' <summary>
    ''' Resolved once, from the folder above the application's startup folder.
    ''' </summary>
    Private mSample_TIF_file As String = Application.StartupPath & "\..\Sample.tif"
    Private mSample_BMP_file As String = Application.StartupPath & "\..\Sample.bmp"


    ''' <summary>
    ''' Extension of the result file; the text file keeps the name NAME.txt whatever this holds.
    ''' </summary>
    Public strPROExt As String = ".PRO"
    ''' <summary>
    ''' Filled by OCROneJob1 with six strings per recognised line, in the order text, confidences,
    ''' left, top, right, bottom; each call to OCROneJob1 starts it again as an empty array, so a
    ''' caller must read it before the next call.
    ''' </summary>
    Public ArrPRO() As String

    ''' <summary>
    ''' Opens a job of its own, as GetAngle does, writes every page to NAME.PRO (and NAME.txt), and
    ''' closes the job.
    ''' </summary>
    Public Sub ProcessFile(ByVal strTiffName As String, ByVal strOutPutFilePath As String, ByVal blnOutputTextFile As Boolean)
        ' Passed to TOCRInitialise and then used for every page of the run and for the final
        ' TOCRShutdown.
        Dim JobNo As Integer
        ' Two slots, both zero; only the first is handed to TOCRInitialise.
        Dim aPrjPassId(1) As Integer
        ' A nonzero return from either setup call ends the Sub quietly, before any output file is
        ' opened.
        If TOCRDeclares.TOCRSetErrorMode(-1, 0) <> 0 Then Exit Sub
        ' Checked before the Try, so TOCRShutdown in the Finally is reached only for a job that
        ' initialised.
        If TOCRDeclares.TOCRInitialise(JobNo, aPrjPassId(0)) <> 0 Then Exit Sub
        Try
            ' Reset on every call, so a value other than .PRO left in the public field by another
            ' caller is not used here.
            strPROExt = ".PRO"
            ' Start and end page 0 select every page of the file.
            ProcessFile(strTiffName, strOutPutFilePath, blnOutputTextFile, 0, 0, JobNo)
        Finally
            ' Runs even when the page loop rethrows, so an opened job is closed on every path.
            TOCRDeclares.TOCRShutdown(JobNo)
        End Try
    End Sub

    ''' <summary>
    ''' Works on a job the caller has already initialised and never shuts it down. Pages are 1-based
    ''' and inclusive; 0 for both means the whole file, and an end beyond the page count is cut to
    ''' the count.
    ''' </summary>
    Public Sub ProcessFile(ByVal strTiffName As String, ByVal strOutPutFilePath As String, ByVal blnOutputTextFile As Boolean, ByVal intFromPage As Integer, ByVal intToPage As Integer, ByVal JobNo As Integer)
        Try

            Dim i As Integer
            Dim pages As Integer
            Dim jobinfo As New TOCRDeclares.TOCRJOBINFO
            Dim jobstatus As Integer
            Dim results As New TOCRDeclares.TOCRRESULTS
            Dim strPureOutputFile As String
            Dim strPureText As String
            Dim strField() As String
            Dim strOutPutTextFileName As String

            strPureText = ""
            ' Only the part after the last backslash is kept. Example: C:\Scans\batch7.tif becomes
            ' BATCH7.TIF, then BATCH7.PRO with the default extension, and the text name
            ' BATCH7.txt.
            strField = Split(strTiffName, "\", -1)
            strPureOutputFile = UCase(strField(UBound(strField)))
            ' The replacement works on the upper-cased name, so a lower-case .tif extension is
            ' matched as well.
            strPureOutputFile = Replace(strPureOutputFile, ".TIF", strPROExt)
            strOutPutTextFileName = Replace(strPureOutputFile, strPROExt, ".txt")

            ' Adds the trailing backslash so that the plain concatenation in the OCROneJob call
            ' yields a file inside the folder.
            If Right(strOutPutFilePath, 1) <> "\" Then strOutPutFilePath = strOutPutFilePath & "\"

            ' pages receives the page count, which also serves as the upper bound of the page
            ' loop.
            TOCRDeclares.TOCRGetNumPages(JobNo, strTiffName, 0, pages)
            ' jobinfo is a structure; PageNo is set on this local copy for each page, and the
            ' whole structure is passed by value into OCROneJob.
            jobinfo.InputFile = strTiffName
            jobinfo.JobType = 0
            jobinfo.ProcessOptions.StructId = 2
            jobinfo.ProcessOptions.SectioningOn = 1

            ' Example: start 3 and end 5 on a 10-page file set pages to 5, and the loop runs
            ' indices 2 to 4, that is pages 3 to 5. A nonzero start with end 0 sets pages to 0, so
            ' no page is processed.
            If intFromPage = 0 And intToPage = 0 Then
                intFromPage = 1
            Else
                If intToPage < pages Then
                    pages = intToPage
                End If

            End If


            ' The engine counts pages from 0, so the 1-based range is shifted down by one.
            For i = intFromPage - 1 To pages - 1
                jobinfo.PageNo = i  ' page numbering starts at 0
                jobstatus = 0

                ' Every page of the run goes to the same result and text files, which are opened
                ' for appending, so output from earlier runs stays in front.
                Call OCROneJob(strTiffName, i, strOutPutFilePath & strPureOutputFile, strOutPutFilePath & strOutPutTextFileName, blnOutputTextFile, JobNo, results, jobinfo)


            Next i

        Catch ex As Exception
            ' Logs to the Windows event log and through clsErrorLog before passing the exception
            ' up to the caller.
            EventLog.WriteEntry("TOCR-ProcessFile", ex.Message)
            clsErrorLog.WriteErrorEntry("ProcessFile", ex)
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Blocking way of running a job: TOCRWaitForJob returns only once the job has ended. The
    ''' result is True only when both calls report 0 and the final status is 1. Any other outcome
    ''' returns False and, if the job's error mode reads 0, shows the engine's status message.
    ''' </summary>
    Private Function OCRWait(ByVal JobNo As Integer, ByVal JobInfo As TOCRDeclares.TOCRJOBINFO, ByRef JobStatus As Integer) As Boolean
        Try

            Dim msg As String
            Dim errormode As Integer
            Dim retcode As Integer

            retcode = TOCRDeclares.TOCRDoJob(JobNo, JobInfo)
            ' The wait is skipped when the job could not be started, leaving retcode nonzero so
            ' the result is False.
            If retcode = 0 Then
                retcode = TOCRDeclares.TOCRWaitForJob(JobNo, JobStatus)
            End If

            If retcode = 0 And JobStatus = 1 Then
                OCRWait = True
            Else
                OCRWait = False
                TOCRDeclares.TOCRGetErrorMode(JobNo, errormode)
                If errormode = 0 Then
                    ' Pre-filled with 512 spaces so the status message call has room to write into
                    ' the string.
                    msg = Space(512)
                    TOCRDeclares.TOCRGetJobStatusMsg(JobNo, msg)
                    MsgBox(msg, MsgBoxStyle.Critical, "OCRWait")
                End If
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-OCRWait", ex.Message)
            clsErrorLog.WriteErrorEntry("OCRWait", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Non-blocking counterpart of OCRWait: while the job runs, this loop asks for its status every
    ''' 100 ms, keeps window messages serviced and prints the progress to the console. Success and
    ''' failure are judged as in OCRWait.
    ''' </summary>
    Private Function OCRPoll(ByVal JobNo As Integer, ByVal JobInfo As TOCRDeclares.TOCRJOBINFO) As Boolean
        Try


            Dim msg As String
            Dim errormode As Integer
            Dim retcode As Integer
            Dim jobstatus As Integer
            Dim percent As Single
            Dim rotation As Integer

            retcode = TOCRDeclares.TOCRDoJob(JobNo, JobInfo)
            If retcode = 0 Then
                ' Leaves the loop when the status call fails or the status becomes nonzero; status
                ' 0 means the job is still running, and only 1 counts as success below.
                Do ' Loop until the job is finished or an error occurs
                    ' Also returns the rotation code, which this method does not use.
                    retcode = TOCRDeclares.TOCRGetJobStatusEx(JobNo, jobstatus, percent, rotation)
                    ' You can yield here if you want
                    Application.DoEvents()
                    ' DoEvents before and after the pause lets window messages be handled while
                    ' the thread waits.
                    Sleep(100)
                    Application.DoEvents()
                    ' percent is a fraction, and Str puts a leading space before positive numbers,
                    ' so 0.456 prints as Progress 45%.
                    Console.WriteLine(("Progress" & Str(Int(percent * 100)) & "%"))

                Loop Until retcode <> 0 Or jobstatus <> 0
            End If

            If retcode = 0 And jobstatus = 1 Then
                OCRPoll = True
            Else
                OCRPoll = False
                TOCRDeclares.TOCRGetErrorMode(JobNo, errormode)
                If errormode = 0 Then
                    msg = Space(512)
                    TOCRDeclares.TOCRGetJobStatusMsg(JobNo, msg)
                    MsgBox(msg, MsgBoxStyle.Critical, "OCRPoll")
                End If
            End If

        Catch ex As Exception
            EventLog.WriteEntry("TOCR-OCRPoll", ex.Message)
            clsErrorLog.WriteErrorEntry("OCRPoll", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Reads the job's results in two calls: the first, with 0 in place of a buffer, only reports
    ''' the length, and the second fills a byte array of that length. The buffer is a header
    ''' followed by NumItems records of fixed size, which are copied out one by one. Returns True
    ''' once the second call succeeds, even with zero items, in which case Results holds only the
    ''' header.
    ''' </summary>
    Private Function GetResults(ByVal JobNo As Integer, ByRef Results As TOCRDeclares.TOCRRESULTS) As Boolean
        Try
            Dim retcode As Integer
            Dim CurrIndex As Integer
            Dim ResultsData() As Byte
            Dim ResultsHandle As GCHandle
            Dim ResultsLen As Integer
            Dim ResultsPtr As IntPtr
            Dim i As Integer
            Dim dataretlen As Integer
            Dim CurrItem As Integer

            GetResults = False
            ' Cleared first, so a caller that ignores the return value still sees no items after a
            ' failure.
            Results.Hdr.NumItems = 0
            retcode = TOCRDeclares.TOCRGetJobResults(JobNo, dataretlen, 0)
            If retcode = 0 Then
                ' A reported length of 0 skips the fetch and returns False.
                If dataretlen > 0 Then
                    ReDim ResultsData(0 To dataretlen - 1)
                    ' Pinned so the array cannot move while the engine writes into it and
                    ' PtrToStructure reads from its address.
                    ResultsHandle = GCHandle.Alloc(ResultsData, GCHandleType.Pinned)
                    ' Passing the first element by reference hands the engine the start of the
                    ' array.
                    retcode = TOCRDeclares.TOCRGetJobResults(JobNo, dataretlen, ResultsData(0))
                    If retcode = 0 Then
                        ' The header is copied out first, and its NumItems decides how many
                        ' records are read after it.
                        Results.Hdr = CType(Marshal.PtrToStructure(ResultsHandle.AddrOfPinnedObject(), GetType(TOCRDeclares.TOCRRESULTSHEADER)), TOCRDeclares.TOCRRESULTSHEADER)
                        If Results.Hdr.NumItems > 0 Then
                            ReDim Results.Item(0 To Results.Hdr.NumItems - 1)
                            ' The first record begins right after the header.
                            CurrIndex = Marshal.SizeOf(GetType(TOCRDeclares.TOCRRESULTSHEADER))
                            For CurrItem = 0 To Results.Hdr.NumItems - 1
                                ResultsPtr = Marshal.UnsafeAddrOfPinnedArrayElement(ResultsData, CurrIndex)
                                Results.Item(CurrItem) = CType(Marshal.PtrToStructure(ResultsPtr, GetType(TOCRDeclares.TOCRRESULTSITEM)), TOCRDeclares.TOCRRESULTSITEM)
                                ' Records are packed back to back. Example: with a header of H
                                ' bytes and records of S bytes, record 2 starts at H + 2S.
                                CurrIndex += Marshal.SizeOf(GetType(TOCRDeclares.TOCRRESULTSITEM))
                            Next CurrItem
                        End If
                        GetResults = True
                    End If
                    ' Released once the fetch has been tried, whether or not the second call
                    ' succeeded.
                    ResultsHandle.Free()
                End If
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-GetResults", ex.Message)
            clsErrorLog.WriteErrorEntry("GetResults", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Same two-call read as the other overload, for extended results, whose records carry five
    ''' alternatives each. Each record is read as a TOCRRESULTSITEMEXHDR followed by five
    ''' TOCRRESULTSITEMEXALT structures, and its fields are copied into the caller's item one by
    ''' one.
    ''' </summary>
    Private Function GetResults(ByVal JobNo As Integer, ByRef ResultsEx As TOCRDeclares.TOCRRESULTSEX) As Boolean
        Try
            Dim retcode As Integer
            Dim CurrIndex As Integer
            Dim ResultsData() As Byte
            Dim ResultsHandle As GCHandle
            Dim ResultsLen As Integer
            Dim ResultsPtr As IntPtr
            Dim i As Integer
            Dim dataretlen As Integer
            Dim CurrItem As Integer
            Dim ResExHdr As TOCRRESULTSITEMEXHDR

            GetResults = False
            ResultsEx.Hdr.NumItems = 0
            retcode = TOCRDeclares.TOCRGetJobResultsEx(JobNo, 1, dataretlen, 0)
            If retcode = 0 Then
                If dataretlen > 0 Then
                    ReDim ResultsData(0 To dataretlen - 1)
                    ResultsHandle = GCHandle.Alloc(ResultsData, GCHandleType.Pinned)
                    retcode = TOCRDeclares.TOCRGetJobResultsEx(JobNo, 1, dataretlen, ResultsData(0))
                    If retcode = 0 Then
                        ResultsEx.Hdr = CType(Marshal.PtrToStructure(ResultsHandle.AddrOfPinnedObject(), GetType(TOCRDeclares.TOCRRESULTSHEADER)), TOCRDeclares.TOCRRESULTSHEADER)
                        If ResultsEx.Hdr.NumItems > 0 Then
                            ReDim ResultsEx.Item(0 To ResultsEx.Hdr.NumItems - 1)
                            ' Example: with a 16-byte item header and alternatives of A bytes
                            ' each, record k starts at the results header size plus k times (16 +
                            ' 5A).
                            CurrIndex = Marshal.SizeOf(GetType(TOCRDeclares.TOCRRESULTSHEADER))
                            For CurrItem = 0 To ResultsEx.Hdr.NumItems - 1
                                ResultsPtr = Marshal.UnsafeAddrOfPinnedArrayElement(ResultsData, CurrIndex)
                                ResExHdr = CType(Marshal.PtrToStructure(ResultsPtr, GetType(TOCRRESULTSITEMEXHDR)), TOCRRESULTSITEMEXHDR)
                                With ResultsEx.Item(CurrItem)
                                    .Initialize()
                                    .StructId = ResExHdr.StructId
                                    .OCRCha = ResExHdr.OCRCha
                                    .Confidence = ResExHdr.Confidence
                                    .XPos = ResExHdr.XPos
                                    .YPos = ResExHdr.YPos
                                    .XDim = ResExHdr.XDim
                                    .YDim = ResExHdr.YDim
                                    CurrIndex += Marshal.SizeOf(GetType(TOCRRESULTSITEMEXHDR))
                                    ' Exactly five alternatives follow every item header; the
                                    ' count is fixed here and not read from the buffer.
                                    For i = 0 To 4
                                        ResultsPtr = Marshal.UnsafeAddrOfPinnedArrayElement(ResultsData, CurrIndex)
                                        .Alt(i) = CType(Marshal.PtrToStructure(ResultsPtr, GetType(TOCRDeclares.TOCRRESULTSITEMEXALT)), TOCRDeclares.TOCRRESULTSITEMEXALT)
                                        CurrIndex += Marshal.SizeOf(GetType(TOCRDeclares.TOCRRESULTSITEMEXALT))
                                    Next i
                                End With
                            Next CurrItem
                        End If
                        GetResults = True
                    End If
                    ResultsHandle.Free()
                End If
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-GetResults", ex.Message)
            clsErrorLog.WriteErrorEntry("GetResults", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Joins the recognised characters into one string and turns each carriage return into CR LF.
    ''' Answer is cleared first; with zero items it stays empty, a message box reports it, and the
    ''' result is False.
    ''' </summary>
    Private Function FormatResults(ByVal Results As TOCRDeclares.TOCRRESULTS, ByRef Answer As String) As Boolean
        Try


            Dim i As Integer

            FormatResults = False
            Answer = ""
            If Results.Hdr.NumItems > 0 Then
                For i = 0 To Results.Hdr.NumItems - 1
                    If Chr(Results.Item(i).OCRCha) = vbCr Then
                        Answer = Answer & vbCrLf
                    Else
                        Answer = Answer & Chr(Results.Item(i).OCRCha)
                    End If
                Next i
                FormatResults = True
            Else
                MsgBox("No results returned", MsgBoxStyle.Information, "FormatResults")
            End If

        Catch ex As Exception
            EventLog.WriteEntry("TOCR-FormatResults", ex.Message)
            clsErrorLog.WriteErrorEntry("FormatResults", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Processes one page. It starts the job, polls until it ends and reads the results. It then
    ''' appends to the result file a page header followed by one block per recognised line, and
    ''' writes each line's text to the text file when blnOutputTextFile is set. Coordinates are
    ''' scaled to 1200 dots per inch. If the job cannot start or does not end with status 1, the
    ''' files are opened and closed with nothing written for the page.
    ''' </summary>
    Private Sub OCROneJob(ByVal strInputFileName As String, ByVal intPageNo As Integer, ByVal strOutPutFileName As String, ByVal strOutPutTextFileName As String, ByVal blnOutputTextFile As Boolean, ByVal JobNo As Integer, ByVal Results As TOCRDeclares.TOCRRESULTS, ByVal JobInfo As TOCRDeclares.TOCRJOBINFO)
        ' Declared outside the Try, so that the Catch can close what is still open.
        Dim textstream, dcsstream As Scripting.TextStream
        Try

            Dim blnFirstPass As Boolean
            Dim blnSpace As Boolean
            Dim instancechar As Char
            Dim charwidthsum As Double
            Dim avgcharwidth As Double
            Dim WidthRatio As Integer
            Dim HeightRatio As Integer
            Dim OrgSpace As Integer
            Dim SpacePos As Integer
            Dim SpaceGap As Integer
            Dim HeaderSpace As Integer
            Dim HeaderSpacePos As Integer
            Dim PageAngle As Integer

            Dim SpaceFormat As String
            Dim rotation As Integer
            Dim percent As Single
            Dim i As Integer
            Dim previous_width As Integer
            Dim previous_left As Integer
            Dim JobStatus As Integer
            Dim rc As Long
            Dim pureVStr As String
            Dim pureAStr As String
            Dim pureLStr As String
            Dim pureTStr As String
            Dim pureRStr As String
            Dim pureBStr As String
            Dim fso As Scripting.FileSystemObject

            pureVStr = ""
            pureLStr = ""
            pureTStr = ""
            pureRStr = ""
            pureBStr = ""
            'Create textstream
            fso = New Scripting.FileSystemObject()
            dcsstream = Nothing
            ' Opened for appending and created if absent; TristateFalse writes ASCII text.
            dcsstream = fso.OpenTextFile(strOutPutFileName, Scripting.IOMode.ForAppending, True, Scripting.Tristate.TristateFalse)

            'Create textstream
            textstream = Nothing
            ' The text stream exists only when blnOutputTextFile is True, and every later write
            ' and close checks the same flag.
            If blnOutputTextFile = True Then
                textstream = fso.OpenTextFile(strOutPutTextFileName, Scripting.IOMode.ForAppending, True, Scripting.Tristate.TristateFalse)
            End If

            ' Makes the page header come out once, just before the first character of the page is
            ' handled.
            blnFirstPass = True

            SpaceFormat = ""

            pureAStr = ""

            If TOCRDeclares.TOCRDoJob(JobNo, JobInfo) = 0 Then
                Do
                    ' Same polling as OCRPoll without the console progress: 100 ms pauses with
                    ' window messages handled, until the status call fails or the status turns
                    ' nonzero.
                    rc = TOCRDeclares.TOCRGetJobStatus(JobNo, JobStatus)
                    ' You can yield here if you want
                    Application.DoEvents()
                    Sleep(100)
                    Application.DoEvents()

                Loop Until rc <> 0 Or JobStatus <> 0

                ' Only status 1 leads to output; any other ending writes nothing for the page.
                If rc = 0 And JobStatus = 1 Then

                    ' Now get the results
                    If GetResults(JobNo, Results) = True Then


                        ' Results was passed in by value, so GetResults fills this method's own
                        ' copy.
                        If Results.Hdr.NumItems > 0 Then


                            For i = 0 To Results.Hdr.NumItems - 1
                                If blnFirstPass = True Then
                                    blnFirstPass = False
                                    ' Integer ratios scale coordinates to 1200 dots per inch.
                                    ' Example: 300 dpi gives 4 and 400 dpi gives 3, while 500 dpi
                                    ' gives 2.4, which the Integer assignment rounds to 2.
                                    WidthRatio = 1200 / Results.Hdr.XPixelsPerInch
                                    HeightRatio = 1200 / Results.Hdr.YPixelsPerInch
                                    ' The rotation is read after the job has ended; codes 0 to 3
                                    ' map to 0, 90, 180 and 270 degrees, and any other code keeps
                                    ' the angle at 0.
                                    TOCRDeclares.TOCRGetJobStatusEx(JobNo, JobStatus, percent, rotation)
                                    Select Case rotation
                                        Case 0
                                            PageAngle = 0
                                        Case 1
                                            PageAngle = 90
                                        Case 2
                                            PageAngle = 180
                                        Case 3
                                            PageAngle = 270
                                    End Select

                                    ' Page header: a fixed first line with tab-separated labels, a
                                    ' blank line, the input file path and the page settings line,
                                    ' then four * lines.
                                    dcsstream.WriteLine("390,0,880" & vbTab & "Version, Format, Confidence")
                                    dcsstream.WriteLine("")
                                    dcsstream.WriteLine(strInputFileName)
                                    ' The fields are angle, X and Y resolution, HeaderSpace,
                                    ' HeaderSpacePos, X resolution again, six zeros and the
                                    ' 1-based page number. Nothing in the method assigns
                                    ' HeaderSpace or HeaderSpacePos, so both are written as 0.
                                    ' Example: page index 0 at 300 by 300 dpi with rotation code 1
                                    ' gives 90,300,300,0,0,300,0,0,0,0,0,0,1, Page settings.
                                    dcsstream.WriteLine(PageAngle.ToString & "," & Results.Hdr.XPixelsPerInch & "," & Results.Hdr.YPixelsPerInch & "," & HeaderSpace & "," & HeaderSpacePos & "," & Results.Hdr.XPixelsPerInch & ",0,0,0,0,0,0," & (intPageNo + 1) & ", Page settings")
                                    dcsstream.WriteLine("*")
                                    dcsstream.WriteLine("*")
                                    dcsstream.WriteLine("*")
                                    dcsstream.WriteLine("*")
                                    ' The average width is measured per line, so the sum starts at
                                    ' 0 here and again after each carriage return.
                                    charwidthsum = 0
                                End If

                                'Count instancechar
                                instancechar = Chr(Results.Item(i).OCRCha)

                                ' A carriage return closes the current line. Its text goes to the
                                ' text file. The result file gets the text, the confidence digits,
                                ' two * lines, the left, top, right and bottom lists and a closing
                                ' *.
                                If instancechar = vbCr Then
                                    SpaceFormat = SpaceFormat & vbCrLf

                                    'Print textstream
                                    If blnOutputTextFile = True Then
                                        textstream.WriteLine(pureAStr)
                                    End If

                                    dcsstream.WriteLine(pureAStr)
                                    dcsstream.WriteLine(pureVStr)
                                    dcsstream.WriteLine("*")
                                    dcsstream.WriteLine("*")
                                    ' Each list is built as ',a,b,c', so dropping the first
                                    ' character removes the leading comma. A line with no
                                    ' characters leaves the list empty, and Mid keeps it empty.
                                    pureLStr = Mid(pureLStr, 2)
                                    dcsstream.WriteLine(pureLStr)
                                    pureTStr = Mid(pureTStr, 2)
                                    dcsstream.WriteLine(pureTStr)
                                    pureRStr = Mid(pureRStr, 2)
                                    dcsstream.WriteLine(pureRStr)
                                    pureBStr = Mid(pureBStr, 2)
                                    dcsstream.WriteLine(pureBStr)
                                    dcsstream.WriteLine("*")

                                    'Clear pureAStr
                                    pureAStr = ""
                                    ' All six builders and the width sum restart empty for the
                                    ' next line.
                                    pureVStr = ""
                                    pureLStr = ""
                                    pureTStr = ""
                                    pureRStr = ""
                                    pureBStr = ""
                                    charwidthsum = 0
                                Else
                                    ' The previous character was a space, so this one decides
                                    ' whether a second space is inserted to mark a wide gap.
                                    If blnSpace = True Then
                                        blnSpace = False
                                        OrgSpace = Results.Item(i).XDim
                                        ' SpacePos is the left edge of the first character after
                                        ' the space.
                                        SpacePos = Results.Item(i).XPos
                                        ' This gap decides whether a second space is added.
                                        ' Example: the last non-space character at X 100, width
                                        ' 20, this character at X 150 gives 150 - 100 + 20 = 70.
                                        SpaceGap = (SpacePos - previous_left) + previous_width

                                        ' Divides the width sum of the line's non-space characters
                                        ' by their count; spaces are excluded from both, since
                                        ' they never add to charwidthsum.
                                        avgcharwidth = charwidthsum / Len(Replace(pureAStr, " ", ""))
                                        ' Format rounds to one decimal, and the result is
                                        ' converted back to Double. Example: 40 / 3 = 13.33
                                        ' becomes 13.3.
                                        avgcharwidth = Format(avgcharwidth, "00.0")

                                        ' The gap must exceed four average widths. Example: an
                                        ' average of 15 gives a threshold of 60, so the gap of 70
                                        ' inserts an extra space, while an average of 20
                                        ' (threshold 80) does not.
                                        If (Int(avgcharwidth * 4) < SpaceGap) Then
                                            ' The inserted space gets confidence 0 and all four
                                            ' coordinates 0, so every list keeps one entry per
                                            ' character of the text.
                                            pureAStr = pureAStr & " "
                                            pureVStr = pureVStr & "0"

                                            pureLStr = pureLStr & "," & 0
                                            pureTStr = pureTStr & "," & 0
                                            pureRStr = pureRStr & "," & 0
                                            pureBStr = pureBStr & "," & 0
                                        End If
                                    End If

                                    SpaceFormat = SpaceFormat & instancechar
                                    pureAStr = pureAStr & instancechar
                                    Dim tmpint As Integer
                                    ' Confidence becomes one digit per character. Example: 0.84
                                    ' gives 8 and 0.87 rounds to 9, while 1.0 gives 10, which is
                                    ' capped to 9.
                                    tmpint = CInt(Results.Item(i).Confidence * 10)
                                    If tmpint > 9 Then
                                        tmpint = 9
                                    End If

                                    pureVStr = pureVStr & tmpint

                                    ' Left edge in 1200-dpi units. Example: XPos 100 with ratio 4
                                    ' adds ,400.
                                    pureLStr = pureLStr & "," & (Results.Item(i).XPos * WidthRatio)

                                    pureTStr = pureTStr & "," & (Results.Item(i).YPos * HeightRatio)

                                    ' Right and bottom edges are position plus size, then scaled.
                                    ' Example: XPos 100 and XDim 25 with ratio 4 give 500.
                                    pureRStr = pureRStr & "," & (Results.Item(i).XPos + Results.Item(i).XDim) * WidthRatio

                                    pureBStr = pureBStr & "," & (Results.Item(i).YPos + Results.Item(i).YDim) * HeightRatio

                                    ' Spaces are written like any other character but only set the
                                    ' flag; they leave the previous width, the previous position
                                    ' and the width sum used by the gap test unchanged.
                                    If instancechar = " " Then
                                        blnSpace = True
                                    Else
                                        previous_width = Results.Item(i).XDim
                                        previous_left = Results.Item(i).XPos
                                        ' Only non-space widths are summed, matching the non-space
                                        ' count used for the average.
                                        charwidthsum = charwidthsum + Results.Item(i).XDim
                                    End If
                                End If

                            Next i

                            ' The last line of the page has no closing carriage return to trigger
                            ' it, so it is written here. When the page ends with a carriage
                            ' return, this writes a block with empty text and empty lists.
                            If blnOutputTextFile = True Then
                                textstream.WriteLine(pureAStr)
                            End If

                            dcsstream.WriteLine(pureAStr)
                            dcsstream.WriteLine(pureVStr)
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("*")

                            pureLStr = Mid(pureLStr, 2)
                            dcsstream.WriteLine(pureLStr)
                            pureTStr = Mid(pureTStr, 2)
                            dcsstream.WriteLine(pureTStr)
                            pureRStr = Mid(pureRStr, 2)
                            dcsstream.WriteLine(pureRStr)
                            pureBStr = Mid(pureBStr, 2)
                            dcsstream.WriteLine(pureBStr)
                            dcsstream.WriteLine("*")

                        Else
                            ' Used when results were read but hold no items: the page header
                            ' followed by one fixed line block with @ as its text and fixed
                            ' coordinate lines. PageAngle is still 0 here, because only the first
                            ' pass of the character loop sets it.
                            dcsstream.WriteLine("390,0,880" & vbTab & "Version, Format, Confidence")
                            dcsstream.WriteLine("")
                            dcsstream.WriteLine(strInputFileName)

                            dcsstream.WriteLine(PageAngle.ToString & "," & Results.Hdr.XPixelsPerInch & "," & Results.Hdr.YPixelsPerInch & "," & HeaderSpace & "," & HeaderSpacePos & "," & Results.Hdr.XPixelsPerInch & ",0,0,0,0,0,0," & (intPageNo + 1) & ", Page settings")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("@")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("*")
                            dcsstream.WriteLine("50")
                            dcsstream.WriteLine("50")
                            dcsstream.WriteLine("100")
                            dcsstream.WriteLine("100")
                            dcsstream.WriteLine("*")
                        End If
                    Else
                        ' The same fixed block is written when the results could not be read.
                        dcsstream.WriteLine("390,0,880" & vbTab & "Version, Format, Confidence")
                        dcsstream.WriteLine("")
                        dcsstream.WriteLine(strInputFileName)

                        dcsstream.WriteLine(PageAngle.ToString & "," & Results.Hdr.XPixelsPerInch & "," & Results.Hdr.YPixelsPerInch & "," & HeaderSpace & "," & HeaderSpacePos & "," & Results.Hdr.XPixelsPerInch & ",0,0,0,0,0,0," & (intPageNo + 1) & ", Page settings")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("@")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("*")
                        dcsstream.WriteLine("50")
                        dcsstream.WriteLine("50")
                        dcsstream.WriteLine("100")
                        dcsstream.WriteLine("100")
                        dcsstream.WriteLine("*")

                    End If

                End If
            End If

            'Close textstream and dcsstream
            dcsstream.Close()
            ' Closing on the normal path flushes both files before the references are dropped.
            If blnOutputTextFile = True Then
                textstream.Close()
            End If

            dcsstream = Nothing
            textstream = Nothing
        Catch ex As Exception
            ' Closes whatever was opened before the failure, so the files are not left open while
            ' the exception travels up.
            If dcsstream IsNot Nothing Then dcsstream.Close()
            If textstream IsNot Nothing Then textstream.Close()
            EventLog.WriteEntry("TOCR-OCROneJob", ex.Message)
            clsErrorLog.WriteErrorEntry("OCROneJob", ex)
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Recognises a page like OCROneJob but keeps the line records in ArrPRO instead of writing
    ''' files. X1 and Y1 are added to every coordinate, and no resolution scaling is applied because
    ''' Ratio stays 1.
    ''' </summary>
    Public Sub OCROneJob1(ByVal strInputFileName As String, ByVal intPageNo As Integer, ByVal JobNo As Integer, ByVal Results As TOCRDeclares.TOCRRESULTS, ByVal JobInfo As TOCRDeclares.TOCRJOBINFO, ByVal X1 As Integer, ByVal Y1 As Integer)
        Try

            Dim blnFirstPass As Boolean
            Dim instancechar As Char
            Dim tmpint As Integer
            Dim Ratio As Integer
            Dim intIndex As Integer
            Dim i As Integer
            Dim JobStatus As Integer
            Dim rc As Long
            Dim strText As String

            Dim pureVStr As String
            Dim pureAStr As String
            Dim pureLStr As String
            Dim pureTStr As String
            Dim pureRStr As String
            Dim pureBStr As String

            pureVStr = ""
            pureLStr = ""
            pureTStr = ""
            pureRStr = ""
            pureBStr = ""
            'initially empty
            intIndex = -1
            ' ReDim to -1 gives an empty array, and the first ReDim Preserve to index 0 then makes
            ' room for one entry.
            ReDim ArrPRO(intIndex)

            blnFirstPass = True

            strText = ""
            pureAStr = ""

            If TOCRDeclares.TOCRDoJob(JobNo, JobInfo) = 0 Then
                Do
                    ' Unlike OCROneJob, this loop neither pauses nor handles window messages
                    ' between status calls.
                    rc = TOCRDeclares.TOCRGetJobStatus(JobNo, JobStatus)
                Loop Until rc <> 0 Or JobStatus <> 0

                If rc = 0 And JobStatus = 1 Then

                    ' Now get the results
                    If GetResults(JobNo, Results) = True Then


                        If Results.Hdr.NumItems > 0 Then

                            For i = 0 To Results.Hdr.NumItems - 1
                                Ratio = 1
                                'Count instancechar
                                instancechar = Chr(Results.Item(i).OCRCha)

                                ' Each carriage return appends six entries, so n carriage returns
                                ' plus the closing append leave 6 times (n + 1) strings. Example:
                                ' two lines separated by one carriage return give 12 entries.
                                If instancechar = vbCr Then
                                    strText = strText & vbCrLf
                                    'Append the data to the PRO array
                                    'start with A String
                                    intIndex = intIndex + 1
                                    ' ReDim Preserve copies the array into a new one, one slot
                                    ' larger, for each entry.
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureAStr

                                    'Then VString
                                    intIndex = intIndex + 1
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureVStr

                                    'LString
                                    pureLStr = Mid(pureLStr, 2)
                                    intIndex = intIndex + 1
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureLStr

                                    'TString
                                    pureTStr = Mid(pureTStr, 2)
                                    intIndex = intIndex + 1
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureTStr

                                    'RString
                                    pureRStr = Mid(pureRStr, 2)
                                    intIndex = intIndex + 1
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureRStr

                                    'Then BString
                                    pureBStr = Mid(pureBStr, 2)
                                    intIndex = intIndex + 1
                                    ReDim Preserve ArrPRO(intIndex)

                                    ArrPRO(intIndex) = pureBStr


                                    pureAStr = ""
                                    pureVStr = ""
                                    pureLStr = ""
                                    pureTStr = ""
                                    pureRStr = ""
                                    pureBStr = ""
                                ElseIf instancechar = " " Then
                                    'If Also Space then Node for unrecognised character is used.Set to 
                                    strText = strText & "#"
                                    ' A space stays a space in the text entry but is marked with #
                                    ' in strText and in the confidence and coordinate lists, which
                                    ' keeps one entry per character.
                                    pureAStr = pureAStr & instancechar

                                    tmpint = CInt(Results.Item(i).Confidence * 10)
                                    If tmpint > 9 Then
                                        tmpint = 9
                                    End If

                                    ' Example: A, space, B with items at XPos 10 and 30 and X1 of
                                    ' 0 give the left list 10,#,30.
                                    pureVStr = pureVStr & "#"
                                    pureLStr = pureLStr & "," & "#"
                                    pureTStr = pureTStr & "," & "#"
                                    pureRStr = pureRStr & "," & "#"
                                    pureBStr = pureBStr & "," & "#"
                                Else
                                    strText = strText & instancechar
                                    pureAStr = pureAStr & instancechar

                                    tmpint = CInt(Results.Item(i).Confidence * 10)
                                    If tmpint > 9 Then
                                        tmpint = 9
                                    End If
                                    pureVStr = pureVStr & tmpint

                                    ' Example: XPos 20 and XDim 10 with X1 of 100 give left 120
                                    ' and right 130, unscaled since Ratio is 1.
                                    pureLStr = pureLStr & "," & ((Results.Item(i).XPos + X1) * Ratio)
                                    pureTStr = pureTStr & "," & ((Results.Item(i).YPos + Y1) * Ratio)
                                    pureRStr = pureRStr & "," & (((Results.Item(i).XPos + Results.Item(i).XDim) + X1) * Ratio)
                                    pureBStr = pureBStr & "," & (((Results.Item(i).YPos + Results.Item(i).YDim) + Y1) * Ratio)
                                End If
                            Next i

                            ' The line after the last carriage return is stored here; this runs
                            ' only when the page had at least one item.
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureAStr


                            'Then VString
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureVStr

                            pureLStr = Mid(pureLStr, 2)
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureLStr

                            pureTStr = Mid(pureTStr, 2)
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureTStr

                            pureRStr = Mid(pureRStr, 2)
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureRStr

                            pureBStr = Mid(pureBStr, 2)
                            intIndex = intIndex + 1
                            ReDim Preserve ArrPRO(intIndex)

                            ArrPRO(intIndex) = pureBStr

                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-OCROneJob1", ex.Message)
            clsErrorLog.WriteErrorEntry("OCROneJob1", ex)
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Same join as the other overload, for extended results, with two differences. Answer is not
    ''' cleared, so text is appended to what the caller passed in. There is no handler, so
    ''' exceptions pass up without being logged.
    ''' </summary>
    Private Function FormatResults(ByVal ResultsEx As TOCRDeclares.TOCRRESULTSEX, ByRef Answer As String) As Boolean
        Dim i As Integer

        FormatResults = False

        If ResultsEx.Hdr.NumItems > 0 Then
            For i = 0 To ResultsEx.Hdr.NumItems - 1
                If Chr(ResultsEx.Item(i).OCRCha) = vbCr Then
                    Answer = Answer & vbCrLf
                Else
                    Answer = Answer & Chr(ResultsEx.Item(i).OCRCha)
                End If
            Next i
            FormatResults = True
        Else
            MsgBox("No results returned", MsgBoxStyle.Information, "FormatResults")
        End If
    End Function

    ''' <summary>
    ''' Turns a Bitmap into a packed device-independent bitmap (header, optional palette, bottom-up
    ''' pixel rows) inside an unnamed mapping backed by the paging file, and returns the mapping
    ''' handle, which the caller then owns. The bitmap is assembled in a managed array first and
    ''' copied into the view in one step. Returns IntPtr.Zero when the mapping or its view cannot be
    ''' made.
    ''' </summary>
    Private Function ConvertBitmapToMMF(ByVal BMPIn As Bitmap, Optional ByVal DiscardBitmap As Boolean = True, Optional ByVal ConvertTo1Bit As Boolean = True) As IntPtr
        Try


            Dim BMPWork As Bitmap
            Dim BMPData As Imaging.BitmapData
            Dim BMIH As BITMAPINFOHEADER
            Dim pData() As Byte
            Dim pHandle As GCHandle
            Dim pSize As Int32
            Dim hMem As IntPtr
            Dim pMem As IntPtr
            Dim bmSize As Int32
            Dim rgbCurrent As Int32
            Dim rgbComplete As Int32
            Dim rgbTotal As Int32
            Dim rgbQuad As RGBQUAD

            hMem = IntPtr.Zero
            pMem = IntPtr.Zero
            ConvertBitmapToMMF = IntPtr.Zero

            'Convert to 1Bit bitmap, if possible
            If DiscardBitmap = True Then
                ' With DiscardBitmap the input is consumed: it is disposed after the 1-bit clone
                ' or, without conversion, used directly and disposed at the end along with
                ' BMPWork. Without DiscardBitmap a clone is used and the input is left as it was.
                ' BMPIn is passed by value, so clearing it leaves the caller's variable set.
                If ConvertTo1Bit = True Then
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), Imaging.PixelFormat.Format1bppIndexed)
                    BMPIn.Dispose()
                    ' FOR MEM LEAK
                    BMPIn = Nothing
                Else
                    BMPWork = BMPIn
                End If
            Else
                If ConvertTo1Bit = True Then
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), Imaging.PixelFormat.Format1bppIndexed)
                Else
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), BMPIn.PixelFormat)
                End If
            End If

            'Invert the bitmap
            BMPWork.RotateFlip(RotateFlipType.RotateNoneFlipY)

            'Lock the data and retrieve info
            BMPData = BMPWork.LockBits(New Rectangle(New Point(0, 0), BMPWork.Size), Imaging.ImageLockMode.ReadOnly, BMPWork.PixelFormat)

            ' The RotateFlip above reverses the row order, because GDI+ keeps the top row first
            ' while a DIB with positive height stores the bottom row first. Example: a 1-bit image
            ' 2480 pixels wide needs 310 bytes a row, padded to a stride of 312, and 3508 rows
            ' give 1,094,496 bytes.
            bmSize = BMPData.Stride * BMPWork.Height
            ' An indexed image has one palette entry per colour, two for 1-bit; formats without a
            ' palette are set to 0 in the Select below.
            rgbTotal = BMPWork.Palette.Entries.Length

            'Create bitmap header info (useful also for buffer size computation)
            With BMIH
                .biWidth = BMPWork.Width
                .biHeight = BMPWork.Height
                .biPlanes = 1
                .biSize = Marshal.SizeOf(BMIH)
                .biClrImportant = 0
                .biCompression = BI_RGB
                .biSizeImage = bmSize
                ' Dots per inch become pixels per metre. Example: 300 dpi gives 300 × 100 / 2.54 =
                ' 11811.02, stored as 11811.
                .biXPelsPerMeter = (BMPWork.HorizontalResolution * 100! / 2.54)
                .biYPelsPerMeter = (BMPWork.VerticalResolution * 100! / 2.54)

                ' A pixel format not listed here leaves biBitCount at 0.
                Select Case BMPWork.PixelFormat
                    Case Imaging.PixelFormat.Format1bppIndexed
                        .biBitCount = 1
                    Case Imaging.PixelFormat.Format4bppIndexed
                        .biBitCount = 4
                    Case Imaging.PixelFormat.Format8bppIndexed
                        .biBitCount = 8
                    Case Imaging.PixelFormat.Format16bppArgb1555, Imaging.PixelFormat.Format16bppGrayScale, Imaging.PixelFormat.Format16bppRgb555, Imaging.PixelFormat.Format16bppRgb565
                        .biBitCount = 16
                        rgbTotal = 0
                    Case Imaging.PixelFormat.Format24bppRgb
                        .biBitCount = 24
                        rgbTotal = 0
                    Case Imaging.PixelFormat.Format32bppArgb, Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat.Format32bppRgb
                        .biBitCount = 32
                        rgbTotal = 0
                End Select

                ' biClrUsed tells the reader how many palette entries follow the header.
                .biClrUsed = rgbTotal
            End With

            'Create space for the entire buffer
            pSize = Marshal.SizeOf(BMIH) + rgbTotal * Marshal.SizeOf(GetType(RGBQUAD)) + bmSize
            ' The upper bound pSize gives the array pSize + 1 bytes; only the first pSize are
            ' copied into the view.
            ReDim pData(0 To pSize)

            'Pass the data vector to a large array, then pin it
            pHandle = GCHandle.Alloc(pData, GCHandleType.Pinned)

            'FIRST (IN) BLOCK: bitmap info header
            Marshal.StructureToPtr(BMIH, pHandle.AddrOfPinnedObject(), True)
            ' The header fills the first 40 bytes, and the palette starts right after it.
            rgbCurrent = Marshal.SizeOf(BMIH)

            'SECOND (IN) BLOCK: color palettes with RGBQUAD packing
            For rgbComplete = 0 To rgbTotal - 1
                With rgbQuad
                    .rgbRed = BMPWork.Palette.Entries(rgbComplete).R
                    .rgbGreen = BMPWork.Palette.Entries(rgbComplete).G
                    .rgbBlue = BMPWork.Palette.Entries(rgbComplete).B
                End With
                ' Each color starts just after the previous one
                Marshal.StructureToPtr(rgbQuad, Marshal.UnsafeAddrOfPinnedArrayElement(pData, rgbCurrent), False)
                ' Example: for a 1-bit image the two entries land at offsets 40 and 44, and the
                ' pixels start at 48.
                rgbCurrent += Marshal.SizeOf(rgbQuad)
            Next

            'THIRD (IN) BLOCK: just copy the data
            pHandle.Free()

            ' The pixel rows follow the palette; Marshal.Copy writes into the managed array
            ' directly, so the array no longer needs to be pinned.
            Marshal.Copy(BMPData.Scan0, pData, rgbCurrent, bmSize)
            'Unlock, dispose of the bitmap
            BMPWork.UnlockBits(BMPData)
            BMPData = Nothing
            ' When DiscardBitmap is set without conversion, this also disposes the caller's
            ' bitmap, since both names then refer to the same object.
            BMPWork.Dispose()
            BMPWork = Nothing

            'Create new file mapping
            hMem = CreateFileMappingMy(-1, 0, PAGE_READWRITE, 0, pSize, 0)
            ' A handle of -1 in place of a file puts the mapping in the paging file, sized pSize
            ' and unnamed.
            If hMem.Equals(IntPtr.Zero) = False Then
                'Open view on file mapping
                pMem = MapViewOfFileMy(hMem, FILE_MAP_WRITE, 0, 0, 0)
                ' When the view fails, the mapping is closed and the method returns IntPtr.Zero.
                If pMem.Equals(IntPtr.Zero) = True Then
                    'If fails, close file mapping, exit
                    CloseHandle(hMem)
                Else
                    ' Copies the whole assembled DIB into the view at once.
                    Marshal.Copy(pData, 0, pMem, pSize)
                    'Close file mapping
                    UnmapViewOfFileMy(pMem)
                    'Success!
                    ConvertBitmapToMMF = hMem
                End If
            End If

            pData = Nothing
            ' The test is on hMem, so the message appears only when the mapping itself could not
            ' be created; a failed view returns IntPtr.Zero without it.
            If hMem.Equals(IntPtr.Zero) = True Then
                MsgBox("Failed to convert bitmap", MsgBoxStyle.Critical, "ConvertBitmapToMMF")
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-ConvertBitmapToMMF", ex.Message)
            clsErrorLog.WriteErrorEntry("ConvertBitmapToMMF", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Produces the same mapped DIB as ConvertBitmapToMMF but writes header, palette and pixels
    ''' straight into the view, with no intermediate array. BMPIn is passed by reference, so
    ''' discarding with conversion also sets the caller's variable to Nothing. The bitmap is
    ''' unlocked and disposed after the mapping work, whether or not that work succeeded.
    ''' </summary>
    Private Function ConvertBitmapToMMF2(ByRef BMPIn As Bitmap, Optional ByVal DiscardBitmap As Boolean = True, Optional ByVal ConvertTo1Bit As Boolean = True) As IntPtr
        Try


            Dim BMPWork As Bitmap
            Dim BMPData As Imaging.BitmapData
            Dim BMIH As BITMAPINFOHEADER
            Dim pSize As Int32
            Dim hMem As IntPtr
            Dim pCurr As Int32
            Dim bmSize As Int32
            Dim rgbComplete As Int32
            Dim rgbTotal As Int32
            Dim rgbQuad As RGBQUAD
            Dim pDataHandle As GCHandle
            Dim pDataPtr As IntPtr

            hMem = IntPtr.Zero
            pDataPtr = IntPtr.Zero
            ConvertBitmapToMMF2 = IntPtr.Zero

            'Convert to 1Bit bitmap, if possible
            If DiscardBitmap = True Then
                If ConvertTo1Bit = True Then
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), Imaging.PixelFormat.Format1bppIndexed)
                    BMPIn.Dispose()
                    BMPIn = Nothing
                Else
                    BMPWork = BMPIn
                End If
            Else
                If ConvertTo1Bit = True Then
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), Imaging.PixelFormat.Format1bppIndexed)
                Else
                    BMPWork = BMPIn.Clone(New Rectangle(New Point(0, 0), BMPIn.Size), BMPIn.PixelFormat)
                End If
            End If

            'Invert the bitmap
            BMPWork.RotateFlip(RotateFlipType.RotateNoneFlipY)

            'Lock the data and retrieve info
            BMPData = BMPWork.LockBits(New Rectangle(New Point(0, 0), BMPWork.Size), Imaging.ImageLockMode.ReadOnly, BMPWork.PixelFormat)

            bmSize = BMPData.Stride * BMPWork.Height
            rgbTotal = BMPWork.Palette.Entries.Length

            'Create bitmap header info (useful also for buffer size computation)
            With BMIH
                .biWidth = BMPWork.Width
                .biHeight = BMPWork.Height
                .biPlanes = 1
                .biSize = Marshal.SizeOf(BMIH)
                .biClrImportant = 0
                .biCompression = BI_RGB
                .biSizeImage = bmSize
                .biXPelsPerMeter = (BMPWork.HorizontalResolution * 100! / 2.54)
                .biYPelsPerMeter = (BMPWork.VerticalResolution * 100! / 2.54)

                Select Case BMPWork.PixelFormat
                    Case Imaging.PixelFormat.Format1bppIndexed
                        .biBitCount = 1
                    Case Imaging.PixelFormat.Format4bppIndexed
                        .biBitCount = 4
                    Case Imaging.PixelFormat.Format8bppIndexed
                        .biBitCount = 8
                    Case Imaging.PixelFormat.Format16bppArgb1555, Imaging.PixelFormat.Format16bppGrayScale, Imaging.PixelFormat.Format16bppRgb555, Imaging.PixelFormat.Format16bppRgb565
                        .biBitCount = 16
                        rgbTotal = 0
                    Case Imaging.PixelFormat.Format24bppRgb
                        .biBitCount = 24
                        rgbTotal = 0
                    Case Imaging.PixelFormat.Format32bppArgb, Imaging.PixelFormat.Format32bppPArgb, Imaging.PixelFormat.Format32bppRgb
                        .biBitCount = 32
                        rgbTotal = 0
                End Select

                .biClrUsed = rgbTotal
            End With

            'Create space for the entire buffer
            pSize = Marshal.SizeOf(BMIH) + rgbTotal * Marshal.SizeOf(GetType(RGBQUAD)) + bmSize

            'Create new file mapping
            hMem = CreateFileMappingMy(-1, 0, PAGE_READWRITE, 0, pSize, 0)
            If hMem.Equals(IntPtr.Zero) = False Then
                'Open view on file mapping
                pDataPtr = MapViewOfFileMy(hMem, FILE_MAP_WRITE, 0, 0, 0)
                If pDataPtr.Equals(IntPtr.Zero) = True Then
                    'If fails, close file mapping, exit
                    CloseHandle(hMem)
                Else
                    ' The header goes to the start of the view; pCurr then tracks the next write
                    ' position as an Int32 address.
                    Marshal.StructureToPtr(BMIH, pDataPtr, True)
                    pCurr = pDataPtr.ToInt32 + Marshal.SizeOf(BMIH)
                    For rgbComplete = 0 To rgbTotal - 1
                        With rgbQuad
                            .rgbRed = BMPWork.Palette.Entries(rgbComplete).R
                            .rgbGreen = BMPWork.Palette.Entries(rgbComplete).G
                            .rgbBlue = BMPWork.Palette.Entries(rgbComplete).B
                        End With
                        ' Each palette entry is pinned just long enough for CopyMemory to read it
                        ' from a fixed address.
                        pDataHandle = GCHandle.Alloc(rgbQuad, GCHandleType.Pinned)
                        CopyMemory(pCurr, pDataHandle.AddrOfPinnedObject(), Marshal.SizeOf(rgbQuad))
                        pDataHandle.Free()
                        pCurr = pCurr + Marshal.SizeOf(rgbQuad)
                    Next
                    ' Scan0 is still valid here because the bits are unlocked only after the
                    ' mapping work is done.
                    CopyMemory(pCurr, BMPData.Scan0, bmSize)

                    'Close file mapping
                    UnmapViewOfFileMy(pDataPtr)
                    'Success!
                    ConvertBitmapToMMF2 = hMem
                End If
            End If

            'Release the bitmap
            BMPWork.UnlockBits(BMPData)
            BMPData = Nothing
            BMPWork.Dispose()
            BMPWork = Nothing

            ' As in ConvertBitmapToMMF, only a failed mapping shows the message.
            If hMem.Equals(IntPtr.Zero) = True Then
                MsgBox("Failed to convert bitmap", MsgBoxStyle.Critical, "ConvertBitmapToMMF2")
            End If
        Catch ex As Exception
            EventLog.WriteEntry("TOCR-ConvertBitmapToMMF2", ex.Message)
            clsErrorLog.WriteErrorEntry("ConvertBitmapToMMF2", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Reports the rotation in degrees of one 1-based page, using a job it opens and shuts down
    ''' itself. Returns 0 when the error mode or initialisation call fails, the same value as an
    ''' upright page. A job that does not end with status 1 yields -1 from OCROneJob2.
    ''' </summary>
    Public Function GetAngle(ByVal strInputFileName As String, ByVal intPageNo As Integer) As Integer
        Try


            Dim strOCRLibPath As String
            Dim JobNo As Integer
            Dim prjpass As Integer
            Dim jobinfo As New TOCRDeclares.TOCRJOBINFO
            Dim results As New TOCRDeclares.TOCRRESULTS
            Dim aPrjPassId() As Integer
            Dim retcode As Integer
            Dim strInputTIFFFileName As String
            Dim pages As Integer
            Dim astring As String

            GetAngle = 0

            strOCRLibPath = ""


            ' Set up the DLL properly
            retcode = TOCRDeclares.TOCRSetErrorMode(-1, 0)

            If retcode <> 0 Then Exit Function

            ReDim aPrjPassId(0 To 1)
            'Project pass ids (supply your own)
            aPrjPassId(0) = 0
            aPrjPassId(1) = 0

            retcode = TOCRDeclares.TOCRInitialise(JobNo, aPrjPassId(0))
            If retcode <> 0 Then Exit Function

            TOCRDeclares.TOCRGetNumPages(prjpass, strInputFileName, 0, pages)

            jobinfo.ProcessOptions.StructId = 2
            jobinfo.JobType = 0
            jobinfo.InputFile = strInputFileName
            ' The engine counts pages from 0.
            jobinfo.PageNo = intPageNo - 1

            GetAngle = OCROneJob2(strInputFileName, JobNo, jobinfo)

            TOCRDeclares.TOCRShutdown(JobNo)

        Catch ex As Exception
            EventLog.WriteEntry("TOCR-GetAngle", ex.Message)
            clsErrorLog.WriteErrorEntry("GetAngle", ex)
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Runs the job, polls every 100 ms with window messages handled, and maps the final rotation
    ''' code to degrees. Assigning True to the Integer result stores -1. So -1 comes back when the
    ''' job cannot start, ends without status 1, or reports a rotation code outside 0 to 3.
    ''' </summary>
    Private Function OCROneJob2(ByVal strInputFileName As String, ByVal JobNo As Integer, ByVal JobInfo As TOCRDeclares.TOCRJOBINFO) As Integer
        Dim rotation As Integer
        Dim percent As Single
        Dim JobStatus As Integer
        Dim rc As Long

        ' Any runtime error jumps to the label below, which returns whatever value the result
        ' holds at that point; both branches of the error-number test are empty.
        On Error GoTo errors

        OCROneJob2 = True

        If TOCRDeclares.TOCRDoJob(JobNo, JobInfo) = 0 Then
            Do
                rc = TOCRDeclares.TOCRGetJobStatus(JobNo, JobStatus)
                ' You can yield here if you want
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()

            Loop Until rc <> 0 Or JobStatus <> 0

            If rc = 0 And JobStatus = 1 Then
                TOCRDeclares.TOCRGetJobStatusEx(JobNo, JobStatus, percent, rotation)
                ' Example: rotation code 2 returns 180.
                Select Case rotation
                    Case 0
                        OCROneJob2 = 0
                        Return OCROneJob2
                    Case 1
                        OCROneJob2 = 90
                        Return OCROneJob2
                    Case 2
                        OCROneJob2 = 180
                        Return OCROneJob2
                    Case 3
                        OCROneJob2 = 270
                        Return OCROneJob2
                End Select
            End If

        End If

        Exit Function
errors:
        If Err.Number = 6 Then
        Else

        End If

        Return OCROneJob2
    End Function

    ''' <summary>
    ''' Matches the first part of each extended result record; GetResults steps past it before
    ''' reading the five alternatives. Two Shorts, a Single and four Shorts give 2 + 2 + 4 + 8 = 16
    ''' bytes. The Single already sits at offset 4, so Pack 4 adds no padding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure TOCRRESULTSITEMEXHDR
        ' first part: header
        Public StructId As Short
        ' one value
        Public OCRCha As Short
        Public Confidence As Single
        Public XPos As Short        ' left
        Public YPos As Short        ' top
        Public XDim As Short        ' right = XPos + XDim
        Public YDim As Short        ' bottom = YPos + YDim

        ' second part: alternatives.  Not included
    End Structure

    ''' <summary>
    ''' Written at the start of every mapped DIB. The fields add up to 3 × 4 + 2 × 2 + 6 × 4 = 40
    ''' bytes, the value biSize receives from Marshal.SizeOf.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure BITMAPINFOHEADER
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure

    ''' <summary>
    ''' One palette entry of 4 bytes in blue, green, red order; rgbReserved stays 0 because the
    ''' palette loops never set it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Public Structure RGBQUAD
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure

End Module
