' Rewrites the clock values of an MPEG-2 transport stream so that its video starts at a fixed
' time, and writes the result to a copy named with .000 before the extension. Main reads the
' folder options and file names, sets FileNameIN and FileNameOUT for each valid .ts file and calls
' TimeKeep. TimeKeep runs GetInfoFromFile and then, if it found one PMT, one video and one audio
' stream and a leading DTS-carrying video PES, runs TimeKeepMain. Both passes walk the file in
' 188-byte packets through the shared buffer nVideo, and the search pass leaves PIDs and stream
' IDs in module fields for the rewrite pass. TimeKeepMain edits each PCR, PTS and DTS in place
' through the get and set helpers, which work on the packet at the module-level nBuffPoint, and
' writes each buffer out once all its packets are done.
Imports System
Imports System.IO

Module Module1
    ''' <summary>
    ''' Video PTS given to the first DTS-carrying video PES, in 90 kHz ticks: 324000000 / 90000 =
    ''' 3600 seconds. Every later time is shifted by the same offset.
    ''' </summary>
    Private Const startVideoPTS As Integer = 324000000  '45000 * 7200
    Private FileNameIN As String
    Private FileNameOUT As String
    Private rfs As FileStream
    Private ofs As FileStream
    ''' <summary>
    ''' Read buffer of 1540096 bytes, exactly 8192 packets of 188 bytes, so a full read ends on a
    ''' packet boundary. TimeKeepMain edits it in place and then writes it to the output.
    ''' </summary>
    Private nVideo(1540095) As Byte
    ''' <summary>
    ''' Byte offset of the current packet in the input file, used only for the progress percentage
    ''' and the search limit.
    ''' </summary>
    Private nFilePoint As Long = 0
    ''' <summary>
    ''' Offset of the current packet within nVideo. The get and set helpers read it, so it must
    ''' point at the packet being edited when they are called.
    ''' </summary>
    Private nBuffPoint As Long
    ''' <summary>
    ''' Byte count of the last Read; a packet at or past this offset is not in the buffer yet.
    ''' </summary>
    Private readSize As Integer
    ''' <summary>
    ''' Search results of GetInfoFromFile, reset at its start and tested by TimeKeep; bPCRPID is set
    ''' only while a PMT is parsed.
    ''' </summary>
    Private bPAT, bPMT, bPCRPID, bVideoPID, bAudioPID, bGOP As Boolean
    ''' <summary>
    ''' Results of the search pass. VideoStreamID keeps the low 4 bits of the first video stream ID
    ''' seen (0xE0 to 0xEF), AudioStreamID the low 5 bits of the first audio one (0xC0 to 0xDF); -1
    ''' means not found yet.
    ''' </summary>
    Private PMT_PID, PCR_PID, Video_PID, Audio_PID, VideoStreamID, AudioStreamID As Integer
    ''' <summary>
    ''' Cleared by -n, which also accepts PAT entries whose three reserved bits before the PMT PID
    ''' are not all set.
    ''' </summary>
    Private PATChek As Boolean = True

    ''' <summary>
    ''' Handles the command line and calls TimeKeep once per valid input file, in argument order.
    ''' </summary>
    Public Sub Main()
        ' Element 0 is the program path, so the loop below skips it.
        Dim cmds() As String = System.Environment.GetCommandLineArgs()
        Dim str As String
        Dim i As Integer
        Dim FolderIN As String = ""
        Dim FolderOUT As String = ""
        Dim CommandFileList As New List(Of String)

        ' With no arguments the usage text is shown and the program ends after a key press.
        If cmds.Length = 1 Then
            Console.WriteLine("使用法")
            Console.WriteLine("TsTimeKeeperC [-i:入力フォルダ] [-o:出力フォルダ] [-n] 入力ファイル名1 入力ファイル名2 ... ")
            Console.WriteLine("オプション [-i:] [-o:] [-n] の指定は、ファイル名の前後どちらでも可能です。")
            Console.WriteLine("例:TsTimeKeeperC [-i:e:\sourceFolder] [-o:f:\destFolder] [-n] sourceFile1.ts sourceFile2.ts ...")
            Console.WriteLine("　:TsTimeKeeperC e:\work\sourcefile1.ts e:\work\sourcefile2.ts")
            Console.WriteLine("オプションの指定内容")
            Console.WriteLine("  -i: 入力元フォルダ指定")
            Console.WriteLine("  -o: 出力先フォルダ指定")
            Console.WriteLine("  -n  PATテーブルを厳密にチェックしない(通常は指定しない)" & vbCrLf)
            Console.WriteLine("出力ファイル名は入力ファイル+000.ts")
            Console.WriteLine("例:e:\sourceFile1.ts → e:\sourceFile1.000.ts")
            Console.WriteLine(vbCrLf & "リターンキーを押してください")
            Console.Read()
            End
        Else
            i = 0
            For Each str In cmds
                If i > 0 Then
                    ' The first two characters pick the option. For -o: and -i: the path starts
                    ' after the colon at index 2, so '-o:f:\dest' gives 'f:\dest'. Any other
                    ' argument, in any position, is an input file.
                    Select Case str.Substring(0, 2)
                        Case "-o"
                            FolderOUT = str.Substring(3)
                        Case "-i"
                            FolderIN = str.Substring(3)
                        Case "-n"
                            PATChek = False
                        Case Else
                            CommandFileList.Add(str)
                    End Select
                End If
                i = i + 1
            Next
            ' A given folder must exist; otherwise the program ends before any file is handled.
            If String.IsNullOrEmpty(FolderIN) = False Then
                If Not IO.Directory.Exists(FolderIN) Then
                    Console.WriteLine("入力フォルダ名が違います " & FolderIN)
                    End
                End If
            End If
            If String.IsNullOrEmpty(FolderOUT) = False Then
                If Not IO.Directory.Exists(FolderOUT) Then
                    Console.WriteLine("出力フォルダ名が違います " & FolderOUT)
                    End
                End If
            End If
            For i = 0 To CommandFileList.Count - 1
                FileNameIN = CommandFileList(i)
                ' With -i the input's own folder is dropped and only its file name is looked up in
                ' FolderIN. The trailing backslash is added once, and later files find it already
                ' there.
                If String.IsNullOrEmpty(FolderIN) = False Then
                    If FolderIN.Substring(FolderIN.Length - 1, 1) <> "\" Then
                        FolderIN = FolderIN & "\"
                    End If
                    FileNameIN = FolderIN & IO.Path.GetFileName(FileNameIN)
                End If
                ' Missing files and names not ending in .ts (any case) are reported and skipped;
                ' the remaining files are still handled.
                If Not IO.File.Exists(FileNameIN) OrElse IO.Path.GetExtension(FileNameIN).ToLower() <> ".ts" Then
                    Console.WriteLine("入力ファイル名が違います" & FileNameIN)
                Else
                    ' Output goes beside the input unless -o is given: 'e:\work\a.ts' gives
                    ' 'e:\work\a.000.ts', and with -o:f:\out it gives 'f:\out\a.000.ts'. A bare
                    ' name with no folder gives a bare output name.
                    If String.IsNullOrEmpty(FolderOUT) Then
                        FileNameOUT = IO.Path.GetDirectoryName(FileNameIN)
                        If String.IsNullOrEmpty(FileNameOUT) Then
                            FileNameOUT = IO.Path.GetFileNameWithoutExtension(FileNameIN) & ".000" & IO.Path.GetExtension(FileNameIN)
                        Else
                            If FileNameOUT.Substring(FileNameOUT.Length - 1, 1) <> "\" Then
                                FileNameOUT = FileNameOUT & "\"
                            End If
                            FileNameOUT = FileNameOUT & IO.Path.GetFileNameWithoutExtension(FileNameIN) & ".000" & IO.Path.GetExtension(FileNameIN)
                        End If
                    Else
                        If FolderOUT.Substring(FolderOUT.Length - 1, 1) <> "\" Then
                            FolderOUT = FolderOUT & "\"
                        End If
                        FileNameOUT = FolderOUT & IO.Path.GetFileNameWithoutExtension(FileNameIN) & ".000" & IO.Path.GetExtension(FileNameIN)
                    End If
                    ' TimeKeep reads FileNameIN and FileNameOUT from the module fields just set.
                    TimeKeep()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the search pass and then, only if the search succeeded, the rewrite pass for the file
    ''' in FileNameIN.
    ''' </summary>
    Public Sub TimeKeep()
        Console.WriteLine("TsTimeKeeperC V" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & " - " & FileNameIN)

        Console.WriteLine("PAT,PMT,GOP 検索開始:" & TimeString)
        ' Fills the module PID and stream fields and the flags that the test below checks.
        GetInfoFromFile()
        ' Processing runs only if the PMT, a GOP and one video and one audio PID were found. A
        ' status 2 result clears bGOP, and status 1 or 3 clears bPMT, bVideoPID or bAudioPID, so
        ' each skips it.
        If (bPMT And bGOP And bVideoPID And bAudioPID) Or (bPCRPID And bVideoPID And bAudioPID And bGOP) Then
            Console.WriteLine(vbCrLf & "検索終了  ")
            Console.WriteLine("PCR,PTS,DTS 変更開始")
            TimeKeepMain()
            Console.WriteLine(vbCrLf & "処理完了:" & TimeString)
        End If
    End Sub

    ''' <summary>
    ''' Search pass. It reads packets from the start of the file until it has the PMT PID, the PCR
    ''' PID, one video and one audio PID and stream ID. It also checks that a DTS-carrying video PES
    ''' comes before any other video or audio PES. It stops early on an error status or at the
    ''' search limit. Control moves between lblMainLoop, lblMainExit and lblSearchEnd by GoTo.
    ''' </summary>
    Private Sub GetInfoFromFile()
        ' 6160384 bytes is 32768 packets, four fills of nVideo; a search that passes it ends with
        ' status 3.
        Const MAX_SEARCH_FILE_POINT As Long = 6160384  '188 * 1024 * 32 = 32 block

        Try
            ' This local hides the module-level nBuffPoint, so this method leaves the field
            ' untouched and does not use the get and set helpers.
            Dim nBuffPoint As Long
            Dim PMTList As New List(Of Integer)
            Dim VIDEOList As New List(Of Integer)
            Dim AUDIOList As New List(Of Integer)
            ' Stays True only if the first matched video or audio PES is a video PES with a DTS;
            ' any PES matched before that one clears it.
            Dim bTopGOP As Boolean
            Dim adpBytes As Integer
            ' 0 success or end of file, 1 a PID list was empty, 2 the stream did not start with a
            ' DTS-carrying video PES, 3 several PIDs or the search limit passed. lblSearchEnd
            ' picks the message from it.
            Dim nExitStatus As Integer
            Dim VStreamID As Integer

            rfs = New FileStream(FileNameIN, FileMode.Open, FileAccess.Read)

            nBuffPoint = 0
            bTopGOP = True

            nExitStatus = 0
            bPAT = False
            bPMT = False
            bPCRPID = False
            bVideoPID = False
            bAudioPID = False
            bGOP = False
            VideoStreamID = -1
            AudioStreamID = -1
            PMTList.Clear()
            VIDEOList.Clear()
            AUDIOList.Clear()
            ' Both start one packet before 0 so that the first advance lands on offset 0.
            nBuffPoint = 0 - 188
            nFilePoint = 0 - 188

            readSize = rfs.Read(nVideo, 0, nVideo.Length)

            Do
                ' Only passes that reach lblMainExit come back here. A packet that matches nothing
                ' jumps straight to lblMainLoop, so the progress line and DoEvents run only after
                ' a matched packet.
                Console.Write(vbCr & ((nFilePoint * 100) \ rfs.Length).ToString & "% 終了     ")
                Windows.Forms.Application.DoEvents()
lblMainLoop:

                nBuffPoint = nBuffPoint + 188
                nFilePoint = nFilePoint + 188

                ' Refills from offset 0 once the current packet lies past the bytes read. A
                ' zero-byte read means end of file and goes to the exit checks, which then leave
                ' the loop because readSize is 0.
                If nBuffPoint > readSize - 1 Then
                    readSize = rfs.Read(nVideo, 0, nVideo.Length)
                    If 0 = readSize Then
                        GoTo lblMainExit
                    End If
                    nBuffPoint = 0
                End If

                'PAT
                If bPAT = False AndAlso (nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2) = &H0S AndAlso nVideo(nBuffPoint + 5) * &H10S + (nVideo(nBuffPoint + 6) And 240) \ &H10S = &HBS _
                 Then
                    ' The test above assumes pointer field 0 and no adaptation field, so byte 5 is
                    ' table_id and the high nibble of byte 6 is 0xB, and table 0 gives 0x0B.
                    ' Entries start at byte 13, four bytes each: program number, then reserved
                    ' bits and PID. The loop end of section_length minus 10 covers them, e.g.
                    ' section_length 13 gives j = 0 only. Program number 0 is skipped and each PID
                    ' is kept once.
                    If PATChek = True Then
                        For j As Integer = 0 To ((nVideo(nBuffPoint + 6) And 15) * &H100S + nVideo(nBuffPoint + 7)) - 10 Step 4
                            If nVideo(nBuffPoint + j + 13) * &H100 + nVideo(nBuffPoint + j + 14) <> 0 Then
                                ' In strict mode an entry is taken only if the top three bits of
                                ' its byte 15 are all set.
                                If (nVideo(nBuffPoint + j + 15) And 224) = 224 Then
                                    If PMTList.IndexOf((nVideo(nBuffPoint + j + 15) * &H100 + nVideo(nBuffPoint + j + 16)) And 8191) = -1 Then
                                        PMTList.Add((nVideo(nBuffPoint + j + 15) * &H100 + nVideo(nBuffPoint + j + 16)) And 8191)
                                    End If
                                End If
                            End If
                        Next j
                    Else
                        For j As Integer = 0 To ((nVideo(nBuffPoint + 6) And 15) * &H100S + nVideo(nBuffPoint + 7)) - 10 Step 4
                            If nVideo(nBuffPoint + j + 13) * &H100 + nVideo(nBuffPoint + j + 14) <> 0 Then
                                If PMTList.IndexOf((nVideo(nBuffPoint + j + 15) * &H100 + nVideo(nBuffPoint + j + 16)) And 8191) = -1 Then
                                    PMTList.Add((nVideo(nBuffPoint + j + 15) * &H100 + nVideo(nBuffPoint + j + 16)) And 8191)
                                End If
                            End If
                        Next j
                    End If
                    bPAT = True
                End If

                ' Checked on every packet once the PAT is seen: exactly one PMT PID is required;
                ' none gives status 1 and more than one gives status 3.
                If bPAT = True Then
                    Select Case PMTList.Count
                        Case 1
                            PMT_PID = PMTList(0)
                        Case 0
                            nExitStatus = 1
                            bPMT = False
                            GoTo lblMainExit
                        Case Else
                            nExitStatus = 3
                            bPMT = False
                            GoTo lblMainExit
                    End Select
                End If

                'PMT
                If bPMT = False AndAlso PMT_PID = (nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2) AndAlso nVideo(nBuffPoint + 5) * &H10S + (nVideo(nBuffPoint + 6) And 240) \ &H10S = &H2BS _
                 Then
                    ' The PMT test is the same as the PAT test with table 0x02, giving 0x2B. Bytes
                    ' 13-14 hold the PCR PID and 15-16 program_info_length, so the first stream
                    ' entry starts at 17 plus that length.
                    PCR_PID = (nVideo(nBuffPoint + 13) And 31) * &H100S + nVideo(nBuffPoint + 14)
                    bPCRPID = True
                    Dim sectionLength As Integer = (nVideo(nBuffPoint + 6) And 15) * &H100S + nVideo(nBuffPoint + 7)
                    Dim esPoint As Integer = ((nVideo(nBuffPoint + 15) And 15) * &H100S + nVideo(nBuffPoint + 16)) + 17

                    ' Each entry is a stream type, a two-byte PID and a two-byte ES_info_length,
                    ' so the next entry starts 5 plus that length further on. Type 0x02 (MPEG-2
                    ' video) goes to VIDEOList and type 0x0F (AAC audio) to AUDIOList; other types
                    ' are skipped. Every entry starts before section_length, because the section
                    ' begins at byte 8 and ends with a 4-byte CRC.
                    While esPoint < sectionLength
                        Select Case nVideo(nBuffPoint + esPoint)
                            Case &H2S
                                If VIDEOList.IndexOf((nVideo(nBuffPoint + 1 + esPoint) And 31) * &H100S + nVideo(nBuffPoint + 2 + esPoint)) = -1 Then
                                    VIDEOList.Add((nVideo(nBuffPoint + 1 + esPoint) And 31) * &H100S + nVideo(nBuffPoint + 2 + esPoint))
                                End If
                            Case &HFS
                                If AUDIOList.IndexOf((nVideo(nBuffPoint + 1 + esPoint) And 31) * &H100S + nVideo(nBuffPoint + 2 + esPoint)) = -1 Then
                                    AUDIOList.Add((nVideo(nBuffPoint + 1 + esPoint) And 31) * &H100S + nVideo(nBuffPoint + 2 + esPoint))
                                End If
                        End Select
                        esPoint = esPoint + ((nVideo(nBuffPoint + 3 + esPoint) And 15) * &H100S + nVideo(nBuffPoint + 4 + esPoint) + 5)
                    End While
                    ' Only the first matching PMT is parsed.
                    bPMT = True
                    GoTo lblMainExit
                End If
                'Video GOP
                If nVideo(nBuffPoint) = &H47S AndAlso (nVideo(nBuffPoint + 3) And &H10S) > 0 Then
                    adpBytes = 0
                    If (nVideo(nBuffPoint + 3) And &H20S) Then
                        adpBytes = nVideo(nBuffPoint + 4) + 1
                    End If
                    If nVideo(nBuffPoint + adpBytes + 4) = &H0S AndAlso _
                       nVideo(nBuffPoint + adpBytes + 5) = &H0S AndAlso _
                       nVideo(nBuffPoint + adpBytes + 6) = &H1S AndAlso (nVideo(nBuffPoint + adpBytes + 10) And &HC0S) = &H80S _
                          AndAlso (nVideo(nBuffPoint + adpBytes + 11) And &HC0S) > &H0S Then
                        Select Case nVideo(nBuffPoint + adpBytes + 13) And &HF0S
                            Case &H20S, &H30S
                                VStreamID = nVideo(nBuffPoint + adpBytes + 7)
                                Select Case VStreamID And &HF0S
                                    Case &HE0S
                                        ' The first video stream ID seen is kept; PES packets of
                                        ' other video streams fall through to the audio test.
                                        If VideoStreamID = -1 Then
                                            VideoStreamID = VStreamID And &HFS
                                        End If
                                        If VideoStreamID = (VStreamID And &HFS) Then
                                            If VIDEOList.IndexOf((nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2)) = -1 Then
                                                VIDEOList.Add((nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2))
                                            End If
                                            bVideoPID = True
                                            ' The DTS flag in the flags byte sets bGOP. A video
                                            ' PES without a DTS, seen before any with one, clears
                                            ' bTopGOP.
                                            If (nVideo(nBuffPoint + adpBytes + 11) And &H40S) > 0 Then
                                                bGOP = True
                                            End If
                                            If bGOP = True Then
                                                GoTo lblMainExit
                                            End If
                                            bTopGOP = False
                                            GoTo lblMainExit
                                        End If
                                End Select
                        End Select
                    End If
                End If
                'Audio
                If nVideo(nBuffPoint) = &H47S AndAlso (nVideo(nBuffPoint + 3) And &H10S) > 0 Then
                    adpBytes = 0
                    If (nVideo(nBuffPoint + 3) And &H20S) Then
                        adpBytes = nVideo(nBuffPoint + 4) + 1
                    End If
                    If nVideo(nBuffPoint + adpBytes + 4) = &H0S AndAlso _
                       nVideo(nBuffPoint + adpBytes + 5) = &H0S AndAlso _
                       nVideo(nBuffPoint + adpBytes + 6) = &H1S AndAlso (nVideo(nBuffPoint + adpBytes + 10) And &HC0S) = &H80S _
                          Then
                        VStreamID = nVideo(nBuffPoint + adpBytes + 7)
                        Select Case VStreamID And &HE0S
                            Case &HC0S
                                If AudioStreamID = -1 Then
                                    AudioStreamID = VStreamID And &H1FS
                                End If
                                If AudioStreamID = (VStreamID And &H1FS) Then
                                    If AUDIOList.IndexOf((nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2)) = -1 Then
                                        AUDIOList.Add((nVideo(nBuffPoint + 1) And 31) * &H100S + nVideo(nBuffPoint + 2))
                                    End If
                                    bAudioPID = True
                                    If bGOP = True Then
                                        GoTo lblMainExit
                                    End If
                                    bTopGOP = False
                                    GoTo lblMainExit
                                End If
                        End Select
                    End If
                End If
                ' A packet that matched nothing skips the exit checks and goes straight to the
                ' next packet.
                GoTo lblMainLoop
lblMainExit:

                ' Status 1 or 3 set by the PMT count check ends the search at once.
                If 0 < nExitStatus Then
                    Exit Do
                End If

                ' The search ends once the PAT, the PMT, a DTS-carrying video PES and both stream
                ' IDs are found. If another PES came first, status 2 is set and bGOP is cleared,
                ' so TimeKeep skips the file. Otherwise each PID list, filled from the PMT and the
                ' PES packets, must hold exactly one PID; if not, bVideoPID or bAudioPID is
                ' cleared with status 1 or 3.
                If bPAT = True AndAlso bPMT = True AndAlso bGOP = True AndAlso VideoStreamID <> -1 AndAlso AudioStreamID <> -1 Then
                    If bGOP = True And bTopGOP = False Then
                        nExitStatus = 2
                        bGOP = False
                        Exit Do
                    End If
                    Select Case VIDEOList.Count
                        Case 1
                            Video_PID = VIDEOList(0)
                        Case 0
                            nExitStatus = 1
                            bVideoPID = False
                            GoTo lblSearchEnd
                        Case Else
                            nExitStatus = 3
                            bVideoPID = False
                            GoTo lblSearchEnd
                    End Select

                    Select Case AUDIOList.Count
                        Case 1
                            Audio_PID = AUDIOList(0)
                        Case 0
                            nExitStatus = 1
                            bAudioPID = False
                            GoTo lblSearchEnd
                        Case Else
                            nExitStatus = 3
                            bAudioPID = False
                            GoTo lblSearchEnd
                    End Select

                    GoTo lblSearchEnd
                End If

                ' End of file before everything was found leaves status 0, so the 100% line is
                ' printed and TimeKeep's test decides.
                If readSize = 0 Then
                    Exit Do
                End If

                ' The limit is checked only after a matched packet; status 3 reuses the
                ' multiple-streams message.
                If nFilePoint > MAX_SEARCH_FILE_POINT Then
                    nExitStatus = 3
                    Exit Do
                End If
            Loop

lblSearchEnd:
            Select Case nExitStatus
                Case 0
                    Console.Write(vbCr & "100% 終了     ")
                Case 1
                    Console.WriteLine("ファイルが破損している可能性があります...終了します" & vbCrLf)
                Case 2
                    Console.WriteLine("ファイルの先頭がGOPで区切られていません...終了します" & vbCrLf)
                Case 3
                    Console.WriteLine("複数の映像が含まれています...処理できません" & vbCrLf)
            End Select

        Catch ex As System.Exception
            ' Errors are shown and rethrown, and the Finally block closes the reader in either
            ' case.
            Console.WriteLine(ex.Message)
            Throw
        Finally
            If rfs IsNot Nothing Then
                rfs.Close()
                rfs.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Second pass: copies the input to FileNameOUT and rewrites PCR, PTS and DTS on the way. The
    ''' inner loop advances to the next packet that needs work and edits PCR and audio PTS there.
    ''' Video PES packets leave the loop with nBuffPoint still on them, so the code after it edits
    ''' their PTS and DTS before the next advance. FilePTSDiff is subtracted from every time; it is
    ''' 0 until the first DTS-carrying video PES, so earlier packets keep their values.
    ''' </summary>
    Private Sub TimeKeepMain()
        Dim FilePTSDiff As Long
        Dim nVPTS As Long
        Dim nAPTS As Long
        ' Offset as set at the first DTS-carrying video PES or at the last jump, never lowered for
        ' a wrap. It is the fallback when subtracting FilePTSDiff gives more than 2^33 − 1.
        Dim baseFilePTS As Long
        Dim diffPTS, diffDTS As Long
        Dim VideoDiff As Long
        Dim bVideoUpDate As Boolean
        Dim bChangeGOP As Boolean
        Dim nPCR As Long
        Dim GOPCount As Long
        Dim adpBytes As Integer
        Dim nVDTS As Long
        Dim lastVPTS As Long

        Try
            Dim prevVPTS As Long
            Dim newVPTS As Long

            rfs = New FileStream(FileNameIN, FileMode.Open, FileAccess.Read)
            ' FileMode.Create replaces any existing output file.
            ofs = New FileStream(FileNameOUT, FileMode.Create, FileAccess.Write)

            nFilePoint = 0 - 188

            nBuffPoint = 0 - 188

            readSize = rfs.Read(nVideo, 0, nVideo.Length)
            Do
                Console.Write(vbCr & ((nFilePoint * 100) \ rfs.Length).ToString & "% 終了     ")
                Windows.Forms.Application.DoEvents()
                Do
                    Windows.Forms.Application.DoEvents()
                    nBuffPoint = nBuffPoint + 188
                    nFilePoint = nFilePoint + 188

                    If nBuffPoint > readSize - 1 Then
                        ' The whole buffer, with all its edits made, is written before it is
                        ' refilled. At end of file both streams are closed and the method returns,
                        ' and the Finally block still runs.
                        ofs.Write(nVideo, 0, readSize)
                        readSize = rfs.Read(nVideo, 0, nVideo.Length)
                        If 0 = readSize Then
                            rfs.Close()
                            ofs.Close()
                            rfs.Dispose()
                            ofs.Dispose()
                            Console.Write(vbCr & "100% 終了     ")
                            Exit Sub
                        End If
                        nBuffPoint = 0
                    End If

                    ' Each packet ends the inner loop at most once, through the PCR, video or
                    ' audio branch. A PCR packet that also starts a PES goes on to the video and
                    ' audio checks, so its PTS is rewritten too.
                    bVideoUpDate = False
                    bChangeGOP = False
                    'Check PCR

                    If 0 < (nVideo(nBuffPoint + 3) And 32) AndAlso 0 < (nVideo(nBuffPoint + 5) And 16) Then
                        ' Only packets whose byte 1 has the top bit (transport error) clear are
                        ' rewritten. Any other PCR packet passes through unchanged.
                        Select Case nVideo(nBuffPoint + 1) And &HE0S
                            Case &H0S, &H20S, &H40S, &H60S
                                ' The PCR sits in the adaptation field at bytes 6 to 11 and counts
                                ' at 27 MHz, so the 90 kHz offset is scaled by 300. 2576980377811
                                ' is (2^33 − 1) × 300 + 511. Above it baseFilePTS is used instead,
                                ' which after a wrap adjustment is 2^33 ticks larger than
                                ' FilePTSDiff and brings the value back into range.
                                If (((nVideo(nBuffPoint + 1) And &H1FS) * &H100S + nVideo(nBuffPoint + 2)) = PCR_PID) Then
                                    nPCR = getValuePCR()
                                    nAPTS = nPCR - FilePTSDiff * 300
                                    If nAPTS > 2576980377811 Then
                                        setPCRtoArray(nPCR - baseFilePTS * 300)
                                    Else
                                        setPCRtoArray(nAPTS)
                                    End If
                                    If (nVideo(nBuffPoint + 1) And &H40S) = 0 Then Exit Do
                                End If
                        End Select
                    End If

                    'Check PTS
                    If 0 < (nVideo(nBuffPoint + 3) And 16) AndAlso ((nVideo(nBuffPoint + 1) And &H1FS) * &H100S + nVideo(nBuffPoint + 2) = Video_PID) Then
                        adpBytes = 0
                        If (nVideo(nBuffPoint + 3) And &H20S) Then
                            adpBytes = nVideo(nBuffPoint + 4) + 1
                        End If
                        ' Same PES test as the search pass, but the PTS flag (0x80) itself must be
                        ' set.
                        If nVideo(nBuffPoint + adpBytes + 4) = &H0S AndAlso _
                           nVideo(nBuffPoint + adpBytes + 5) = &H0S AndAlso _
                           nVideo(nBuffPoint + adpBytes + 6) = &H1S AndAlso (nVideo(nBuffPoint + adpBytes + 10) And &HC0S) = &H80S _
                           AndAlso (nVideo(nBuffPoint + adpBytes + 11) And &H80S) > 0 Then
                            Select Case nVideo(nBuffPoint + adpBytes + 13) And &HF0S
                                Case &H20S, &H30S
                                    Dim VStreamID As Integer = nVideo(nBuffPoint + adpBytes + 7)
                                    Select Case VStreamID And &HF0S
                                        Case &HE0S
                                            ' VideoStreamID holds 4 bits, and for IDs 0xE0 to 0xEF
                                            ' the low 5 bits are the same, so this matches the
                                            ' stream chosen by the search pass.
                                            If VideoStreamID = (VStreamID And &H1FS) Then
                                                'newSTREAM video の PTSを発見
                                                bVideoUpDate = True

                                                ' GOPCount counts the GOP starts seen, and 1 selects
                                                ' the first-GOP path.
                                                If (nVideo(nBuffPoint + adpBytes + 11) And &H40S) > 0 Then
                                                    bChangeGOP = True
                                                    GOPCount = GOPCount + 1
                                                End If
                                                Exit Do
                                            End If
                                    End Select
                            End Select
                        End If
                    End If

                    ' Audio packets are matched by PID alone, with no payload-flag check, and
                    ' their PTS is rebased here inside the loop.
                    If ((nVideo(nBuffPoint + 1) And &H1FS) * &H100S + nVideo(nBuffPoint + 2) = Audio_PID) Then
                        adpBytes = 0
                        If (nVideo(nBuffPoint + 3) And &H20S) Then
                            adpBytes = nVideo(nBuffPoint + 4) + 1
                        End If
                        If nVideo(nBuffPoint + adpBytes + 4) = &H0S AndAlso _
                           nVideo(nBuffPoint + adpBytes + 5) = &H0S AndAlso _
                           nVideo(nBuffPoint + adpBytes + 6) = &H1S AndAlso (nVideo(nBuffPoint + adpBytes + 10) And &HC0S) = &H80S _
                              Then
                            Dim VSTreamID As Integer = nVideo(nBuffPoint + adpBytes + 7)
                            Select Case VSTreamID And &HE0S
                                Case &HC0S
                                    If AudioStreamID = (VSTreamID And &H1FS) Then
                                        nAPTS = getValuePTS(adpBytes)
                                        diffPTS = nAPTS - FilePTSDiff
                                        ' diffPTS exceeds 2^33 − 1 when FilePTSDiff has been
                                        ' lowered for a video wrap but this audio PTS has not
                                        ' wrapped yet. baseFilePTS, 2^33 higher, gives the same
                                        ' time within range.
                                        If (diffPTS > 8589934591) Then
                                            setPTStoArray(adpBytes, nAPTS - baseFilePTS)
                                        Else
                                            setPTStoArray(adpBytes, diffPTS)
                                        End If
                                        Exit Do
                                    End If
                            End Select
                        End If
                    End If
                Loop

                ' Runs for the video PES the inner loop stopped on, while nBuffPoint and adpBytes
                ' still point at it.
                If bChangeGOP Then
                    Select Case GOPCount
                        Case 1
                            ' First DTS-carrying video PES: the offset is chosen so its PTS
                            ' becomes startVideoPTS. For example, raw PTS 1000000000 gives
                            ' FilePTSDiff 676000000, and the DTS moves by the same amount.
                            nVPTS = getValuePTS(adpBytes)
                            FilePTSDiff = nVPTS - startVideoPTS
                            baseFilePTS = FilePTSDiff
                            newVPTS = nVPTS - FilePTSDiff
                            setPTStoArray(adpBytes, newVPTS)
                            lastVPTS = newVPTS
                            setDTStoArray(adpBytes, getValueDTS(adpBytes) - FilePTSDiff)
                        Case Else
                            ' nVPTS still holds the raw PTS of the previous DTS-carrying PES, so
                            ' VideoDiff is the raw step between the two.
                            prevVPTS = nVPTS
                            nVPTS = getValuePTS(adpBytes)
                            VideoDiff = nVPTS - prevVPTS
                            ' A smaller PTS than the previous GOP's is read as a 33-bit wrap.
                            ' Lowering FilePTSDiff by 2^33 makes later values keep counting
                            ' upward instead of restarting, and the step is taken across the wrap.
                            If VideoDiff < 0 Then
                                ' For example, previous 8589900000 and new 20000: prevVPTS becomes
                                ' -34592 and VideoDiff becomes 54592.
                                prevVPTS = prevVPTS - 8589934592
                                FilePTSDiff = FilePTSDiff - 8589934592
                                VideoDiff = nVPTS - prevVPTS
                            End If
                            ' A step over 900000 ticks (10 seconds) is taken as a break in the
                            ' stream. The PES is placed 9009 ticks (0.1001 s) after lastVPTS, and
                            ' the offset is reset to match for this and all later packets. For
                            ' example, lastVPTS 324090090 and raw 50000000 give new PTS 324099099
                            ' and FilePTSDiff -274099099.
                            If VideoDiff > 900000 Then
                                ' lastVPTS is the PTS written at the previous PES with a DTS (an
                                ' I or P frame), which is the latest frame shown so far: the
                                ' frames without a DTS after it are shown before it.
                                newVPTS = lastVPTS + 9009
                                FilePTSDiff = nVPTS - newVPTS
                                baseFilePTS = FilePTSDiff
                                setPTStoArray(adpBytes, newVPTS)
                                lastVPTS = newVPTS
                                nVDTS = getValueDTS(adpBytes)
                                diffDTS = nVDTS - FilePTSDiff
                                If diffDTS > 8589934591 Then
                                    setDTStoArray(adpBytes, nVDTS - baseFilePTS)
                                Else
                                    setDTStoArray(adpBytes, diffDTS)
                                End If
                            Else
                                ' Normal step: the PTS moves by the current offset. If a wrap has
                                ' lowered FilePTSDiff by 2^33 since baseFilePTS was set, the
                                ' result can exceed 2^33 − 1. Subtracting baseFilePTS instead
                                ' gives that value less 2^33, so the written time wraps.
                                newVPTS = nVPTS - FilePTSDiff
                                If newVPTS > 8589934591 Then
                                    newVPTS = nVPTS - baseFilePTS
                                    setPTStoArray(adpBytes, newVPTS)
                                Else
                                    setPTStoArray(adpBytes, newVPTS)
                                End If
                                lastVPTS = newVPTS
                                ' The DTS gets the same offset and the same fallback as the PTS.
                                nVDTS = getValueDTS(adpBytes)
                                diffDTS = nVDTS - FilePTSDiff
                                If diffDTS > 8589934591 Then
                                    setDTStoArray(adpBytes, nVDTS - baseFilePTS)
                                Else
                                    setDTStoArray(adpBytes, diffDTS)
                                End If
                            End If
                    End Select
                ElseIf bVideoUpDate Then
                    ' A video PES without a DTS is shifted by the current offset, and FilePTSDiff
                    ' and lastVPTS are left as they are.
                    nAPTS = getValuePTS(adpBytes)
                    diffPTS = nAPTS - FilePTSDiff
                    If diffPTS > 8589934591 Then
                        setPTStoArray(adpBytes, nAPTS - baseFilePTS)
                    Else
                        setPTStoArray(adpBytes, diffPTS)
                    End If
                End If
            Loop

        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Throw
        Finally
            If rfs IsNot Nothing Then
                rfs.Close()
                rfs.Dispose()
            End If
            If ofs IsNot Nothing Then
                ofs.Close()
                ofs.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the PCR at bytes 6 to 11 as one 27 MHz count. The 33-bit base (bytes 6 to 9 and the
    ''' top bit of byte 10) is multiplied by 300 and the 9-bit extension (bit 0 of byte 10 and byte
    ''' 11) is added; e.g. base 1 and extension 5 give 305.
    ''' </summary>
    Private Function getValuePCR() As Long
        getValuePCR = (CLng(nVideo(nBuffPoint + 6)) * &H1000000 + _
                       CLng(nVideo(nBuffPoint + 7)) * &H10000 + _
                       CLng(nVideo(nBuffPoint + 8)) * &H100 + _
                       CLng(nVideo(nBuffPoint + 9))) * 2 + CLng(nVideo(nBuffPoint + 10) And &H80S) \ &H80S
        getValuePCR = getValuePCR * 300
        getValuePCR = getValuePCR + CLng(nVideo(nBuffPoint + 10) And &H1S) * &H100S + nVideo(nBuffPoint + 11)
    End Function

    ''' <summary>
    ''' Reads the 33-bit PTS from the five bytes after the 9-byte PES header start, dropping the
    ''' prefix and marker bits. Byte 13 gives bits 32 to 30, byte 14 bits 29 to 22, byte 15 bits 21
    ''' to 15, byte 16 bits 14 to 7 and byte 17 bits 6 to 0.
    ''' </summary>
    Private Function getValuePTS(ByVal adpBytes As Integer) As Long
        getValuePTS = (CLng(nVideo(nBuffPoint + adpBytes + 13) And &HE) \ 2) * &H40000000 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 14)) * &H400000 + _
                      (CLng(nVideo(nBuffPoint + adpBytes + 15) And &HFE) \ 2) * &H8000 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 16)) * &H80 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 17)) \ 2
    End Function

    ''' <summary>
    ''' Same layout in the five bytes after the PTS; valid only when the PES carries both a PTS and
    ''' a DTS, which holds wherever TimeKeepMain calls it.
    ''' </summary>
    Private Function getValueDTS(ByVal adpBytes As Integer) As Long
        getValueDTS = (CLng(nVideo(nBuffPoint + adpBytes + 18) And &HE) \ 2) * &H40000000 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 19)) * &H400000 + _
                      (CLng(nVideo(nBuffPoint + adpBytes + 20) And &HFE) \ 2) * &H8000 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 21)) * &H80 + _
                      CLng(nVideo(nBuffPoint + adpBytes + 22)) \ 2
    End Function

    ''' <summary>
    ''' Splits nValue, a 27 MHz count, into base (nValue \ 300) and extension (nValue Mod 300) and
    ''' stores them over bytes 6 to 11, keeping the 6 reserved bits of byte 10. nValue must be
    ''' non-negative, because Mod of a negative Long is negative and will not fit in a Byte.
    ''' </summary>
    Private Sub setPCRtoArray(ByVal nValue As Long)
        Try
            ' The 0x7E mask clears bit 7 and bit 0 of byte 10 before they are filled, so the later
            ' OR of the base's low bit writes onto a zero bit.
            nVideo(nBuffPoint + 10) = (nVideo(nBuffPoint + 10) And &H7ES) Or (nValue Mod 300) \ &H100S
            nVideo(nBuffPoint + 11) = nValue Mod 300 Mod &H100S

            ' The base is then written from its low bit upward: bit 0 into the top of byte 10, 8
            ' bits each into bytes 9, 8 and 7, and the rest into byte 6.
            nValue = nValue \ 300
            nVideo(nBuffPoint + 10) = nVideo(nBuffPoint + 10) Or (nValue Mod 2) * &H80S
            nValue = nValue \ 2
            nVideo(nBuffPoint + 9) = nValue Mod &H100S
            nValue = nValue \ &H100S
            nVideo(nBuffPoint + 8) = nValue Mod &H100S
            nValue = nValue \ &H100S
            nVideo(nBuffPoint + 7) = nValue Mod &H100S
            nVideo(nBuffPoint + 6) = nValue \ &H100S
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of getValuePTS: splits nValue into fields of 3, 8, 7, 8 and 7 bits and stores them
    ''' back. It keeps the prefix nibble and marker bit of byte 13 (mask 0xF1) and the marker bits
    ''' of bytes 15 and 17. The fields are added rather than ORed, so nValue must lie between 0 and
    ''' 2^33 − 1 to leave the kept bits unchanged.
    ''' </summary>
    Private Sub setPTStoArray(ByVal adpBytes As Integer, ByVal nValue As Long)
        '8       9      10      11       12
        '02 D7 29 |2100 56|1D
        Try
            nVideo(nBuffPoint + adpBytes + 13) = (nVideo(nBuffPoint + adpBytes + 13) And &HF1S) + ((nValue \ &H40000000) * 2)
            nValue = nValue Mod &H40000000
            ' For 324000000 the top field is 0, byte 14 gets 77 (remainder 1038592), byte 15 gets
            ' 31 shifted left one, byte 16 gets 178 and byte 17's field gets 0.
            nVideo(nBuffPoint + adpBytes + 14) = nValue \ &H400000
            nValue = nValue Mod &H400000
            nVideo(nBuffPoint + adpBytes + 15) = (nVideo(nBuffPoint + adpBytes + 15) And &H1S) + ((nValue \ &H8000) * 2)
            nValue = nValue Mod &H8000
            nVideo(nBuffPoint + adpBytes + 16) = nValue \ &H80S
            nVideo(nBuffPoint + adpBytes + 17) = (nVideo(nBuffPoint + adpBytes + 17) And &H1) + (nValue Mod &H80S) * 2
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Same as setPTStoArray, for the DTS bytes at adpBytes + 18 to 22.
    ''' </summary>
    Private Sub setDTStoArray(ByVal adpBytes As Integer, ByVal nValue As Long)
        '8       9      10      11       12
        '02 D7 29 |2100 56|1D
        Try
            nVideo(nBuffPoint + adpBytes + 18) = (nVideo(nBuffPoint + adpBytes + 18) And &HF1S) + ((nValue \ &H40000000) * 2)
            nValue = nValue Mod &H40000000
            nVideo(nBuffPoint + adpBytes + 19) = nValue \ &H400000
            nValue = nValue Mod &H400000
            nVideo(nBuffPoint + adpBytes + 20) = (nVideo(nBuffPoint + adpBytes + 20) And &H1S) + ((nValue \ &H8000) * 2)
            nValue = nValue Mod &H8000
            nVideo(nBuffPoint + adpBytes + 21) = nValue \ &H80S
            nVideo(nBuffPoint + adpBytes + 22) = (nVideo(nBuffPoint + adpBytes + 22) And &H1) + (nValue Mod &H80S) * 2
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Throw

        End Try

    End Sub

End Module
