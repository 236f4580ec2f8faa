' Builds small MPEG transport streams for the tests, one 188-byte packet at a time, and runs
' the console program on them.
Module TsFile
    Public Const PmtPid As Integer = &H100
    Public Const VideoPid As Integer = &H111
    Public Const AudioPid As Integer = &H112
    Public Const PcrPid As Integer = &H1F0

    Private Function Packet(ByVal pid As Integer, ByVal start As Boolean, ByVal payload As Byte(), Optional ByVal adaptation As Byte() = Nothing) As Byte()
        Dim p(187) As Byte
        For i As Integer = 4 To 187
            p(i) = &HFF
        Next
        p(0) = &H47
        p(1) = (If(start, &H40, 0) Or (pid >> 8))
        p(2) = pid And &HFF
        p(3) = &H10
        If adaptation IsNot Nothing Then
            p(3) = If(payload.Length > 0, &H30, &H20)
            p(4) = 183 - payload.Length
            adaptation.CopyTo(p, 5)
        End If
        payload.CopyTo(p, 188 - If(adaptation Is Nothing, 184, payload.Length))
        Return p
    End Function

    ' 33-bit PTS or DTS with its 4-bit prefix and marker bits.
    Private Function Stamp(ByVal prefix As Integer, ByVal v As Long) As Byte()
        Return New Byte() {(prefix << 4) Or (((v >> 30) And 7) << 1) Or 1, (v >> 22) And &HFF, (((v >> 15) And &H7F) << 1) Or 1, (v >> 7) And &HFF, ((v And &H7F) << 1) Or 1}
    End Function

    Public Function Pat(Optional ByVal programs As Integer = 1, Optional ByVal reserved As Boolean = True) As Byte()
        Dim sec As New List(Of Byte) From {0, 0, &HB0, 9 + 4 * programs, 0, 1, &HC1, 0, 0}
        For n As Integer = 1 To programs
            sec.AddRange(New Byte() {0, n, If(reserved, &HE0, 0) Or ((PmtPid + n - 1) >> 8), (PmtPid + n - 1) And &HFF})
        Next
        sec.AddRange(New Byte() {0, 0, 0, 0})
        Return Packet(0, True, sec.ToArray())
    End Function

    Public Function Pmt(Optional ByVal pcr As Integer = PcrPid) As Byte()
        Return Packet(PmtPid, True, New Byte() {0, 2, &HB0, 23, 0, 1, &HC1, 0, 0, &HE0 Or (pcr >> 8), pcr And &HFF, &HF0, 0,
                                                2, &HE0 Or (VideoPid >> 8), VideoPid And &HFF, &HF0, 0,
                                                &HF, &HE0 Or (AudioPid >> 8), AudioPid And &HFF, &HF0, 0, 0, 0, 0, 0})
    End Function

    ' A video PES start: with a DTS it starts a GOP. With a PCR base it carries that PCR too.
    Public Function Video(ByVal pts As Long, Optional ByVal dts As Long = -1, Optional ByVal pcr As Long = -1, Optional ByVal pid As Integer = VideoPid) As Byte()
        Dim pes As Byte() = If(dts < 0, New Byte() {0, 0, 1, &HE0, 0, 0, &H80, &H80, 5}.Concat(Stamp(2, pts)),
                                        New Byte() {0, 0, 1, &HE0, 0, 0, &H80, &HC0, 10}.Concat(Stamp(3, pts)).Concat(Stamp(1, dts))).ToArray()
        Return Packet(pid, True, pes, If(pcr < 0, Nothing, PcrField(pcr, 0)))
    End Function

    Public Function Audio(ByVal pts As Long) As Byte()
        Return Packet(AudioPid, True, New Byte() {0, 0, 1, &HC0, 0, 0, &H80, &H80, 5}.Concat(Stamp(2, pts)).ToArray())
    End Function

    ' An adaptation field with a PCR, its reserved bits set.
    Private Function PcrField(ByVal base As Long, ByVal ext As Integer) As Byte()
        Return New Byte() {&H10, (base >> 25) And &HFF, (base >> 17) And &HFF, (base >> 9) And &HFF, (base >> 1) And &HFF, ((base And 1) << 7) Or &H7E Or (ext >> 8), ext And &HFF}
    End Function

    ' An adaptation-field-only packet on the PCR PID.
    Public Function Pcr(ByVal base As Long, ByVal ext As Integer) As Byte()
        Return Packet(PcrPid, False, New Byte() {}, PcrField(base, ext))
    End Function

    Public Function Filler() As Byte()
        Return Packet(&H1FFF, False, New Byte() {})
    End Function

    Public Function Ts(ParamArray packets As Byte()()) As Byte()
        Return packets.SelectMany(Function(p) p).ToArray()
    End Function

    ' PAT, PMT, a GOP at PTS 1,000,000,000, audio, an odd PCR base, a frame without DTS.
    Public Function GoodFile() As Byte()
        Return Ts(Pat(), Pmt(), Video(1000000000, 999990990), Audio(999995000), Pcr(999994003, 0), Video(1000003003), Audio(1000001003), Filler())
    End Function

    ' GoodFile with every clock moved back by 676,000,000 ticks.
    Public Function GoodFileOut() As Byte()
        Return Ts(Pat(), Pmt(), Video(324000000, 323990990), Audio(323995000), Pcr(323994003, 0), Video(324003003), Audio(324001003), Filler())
    End Function

    ' GoodFile's start with the PCR on the video PID, in a packet that also starts a PES.
    Public Function VideoPcrFile() As Byte()
        Return Ts(Pat(), Pmt(VideoPid), Video(1000000000, 999990990), Audio(999995000), Video(1000003003, pcr:=999994003))
    End Function

    Public Function VideoPcrFileOut() As Byte()
        Return Ts(Pat(), Pmt(VideoPid), Video(324000000, 323990990), Audio(323995000), Video(324003003, pcr:=323994003))
    End Function

    ' The PMT and a GOP are found, but the video stream is on a second PID as well.
    Public Function TwinVideoFile() As Byte()
        Return Ts(Pat(), Pmt(), Video(1000000000, 999990990), Video(1000000000, 999990990, pid:=&H113), Audio(999995000))
    End Function

    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "tstk-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Runs TsTimeKeeperC.exe under mono in dir, with Return on its input, and gives what it printed.
    Public Function RunConsole(ByVal dir As String, ParamArray args As String()) As String
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TsTimeKeeperC.exe")
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.StandardOutputEncoding = Text.Encoding.UTF8
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("LANG") = "C.UTF-8"
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            p.StandardInput.WriteLine()
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
            Return output
        End Using
    End Function
End Module
