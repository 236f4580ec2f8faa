''' <summary>
''' Runs the console program on small generated transport streams, each in a fresh temporary folder.
''' Each test checks the printed messages and the exact bytes of the .000.ts file written. A missing
''' output file shows that a run stopped. No test shares a folder or a file with another.
''' </summary>
Public Class ConsoleTests

    <Fact>
    Public Sub NoArgumentsPrintsUsageAndWaitsForReturn()
        ' With no file arguments, usage is printed and the program waits for Return, which
        ' RunConsole sends so the process can exit.
        Dim output As String = RunConsole(NewFolder())
        Assert.Contains("使用法", output)
        Assert.Contains("リターンキーを押してください", output)
    End Sub

    <Fact>
    Public Sub FileIsWrittenAsName000WithEveryClockMovedByTheFirstGopOffset()
        Dim dir As String = NewFolder()
        File.WriteAllBytes(Path.Combine(dir, "rec.ts"), GoodFile())
        Dim output As String = RunConsole(dir, "rec.ts")
        Assert.Contains("検索終了", output)
        Assert.Contains("処理完了", output)
        ' The output keeps the stem and adds .000. Every clock moves by the same amount, so
        ' 1,000,000,000 becomes 324,000,000 and the bytes equal GoodFileOut.
        Assert.Equal(GoodFileOut(), File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))

        ' Here the PCR rides on the video PID, in a packet that also starts a PES, and it must be
        ' moved as well.
        File.WriteAllBytes(Path.Combine(dir, "vpcr.ts"), VideoPcrFile())
        RunConsole(dir, "vpcr.ts")
        Assert.Equal(VideoPcrFileOut(), File.ReadAllBytes(Path.Combine(dir, "vpcr.000.ts")))
    End Sub

    <Fact>
    Public Sub InputAndOutputFoldersAreUsedAndAWrongOneStopsTheRun()
        Dim dir As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(dir, "in"))
        Directory.CreateDirectory(Path.Combine(dir, "out"))
        File.WriteAllBytes(Path.Combine(dir, "in", "rec.ts"), GoodFile())

        ' The code joins folder and name with "\", which MONO_IOMAP maps on absolute paths only.
        RunConsole(dir, "-i:" & Path.Combine(dir, "in"), "elsewhere/rec.ts", "-o:" & Path.Combine(dir, "out"))
        ' With -i: set, the folder part of the name is ignored, so rec.ts is read from in and
        ' written to out.
        Assert.Equal(GoodFileOut(), File.ReadAllBytes(Path.Combine(dir, "out", "rec.000.ts")))

        Assert.Contains("入力フォルダ名が違います", RunConsole(dir, "-i:missing", "rec.ts"))
        Assert.Contains("出力フォルダ名が違います", RunConsole(dir, "-i:" & Path.Combine(dir, "in"), "-o:missing", "rec.ts"))
        ' Neither failing run wrote into the input folder or created the missing folder.
        Assert.False(File.Exists(Path.Combine(dir, "in", "rec.000.ts")))
        Assert.False(Directory.Exists(Path.Combine(dir, "missing")))
    End Sub

    <Fact>
    Public Sub PatEntryWithoutReservedBitsIsAcceptedOnlyWithN()
        Dim dir As String = NewFolder()
        Dim data As Byte() = GoodFile()
        Pat(reserved:=False).CopyTo(data, 0)
        File.WriteAllBytes(Path.Combine(dir, "rec.ts"), data)

        ' A PAT entry with cleared reserved bits is reported as possible damage, and nothing is
        ' written. Adding -n lets the same file through.
        Assert.Contains("ファイルが破損している可能性があります", RunConsole(dir, "rec.ts"))
        Assert.False(File.Exists(Path.Combine(dir, "rec.000.ts")))

        RunConsole(dir, "-n", "rec.ts")
        ' Only the PAT packet differs from GoodFileOut, because the PAT holds no clock.
        Dim expected As Byte() = GoodFileOut()
        Pat(reserved:=False).CopyTo(expected, 0)
        Assert.Equal(expected, File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))
    End Sub

    <Fact>
    Public Sub MissingOrNonTsFileIsReportedAndTheOthersStillRun()
        Dim dir As String = NewFolder()
        File.WriteAllBytes(Path.Combine(dir, "rec.ts"), GoodFile())
        File.WriteAllBytes(Path.Combine(dir, "rec.txt"), GoodFile())

        ' Each bad name is reported with the name right after the message, and the valid file
        ' listed after them is still converted.
        Dim output As String = RunConsole(dir, "missing.ts", "rec.txt", "rec.ts")
        Assert.Contains("入力ファイル名が違いますmissing.ts", output)
        Assert.Contains("入力ファイル名が違いますrec.txt", output)
        Assert.Equal(GoodFileOut(), File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))
    End Sub

    <Fact>
    Public Sub SearchFailuresPrintTheirMessageAndWriteNothing()
        Dim dir As String = NewFolder()
        ' two.ts lists two programs in its PAT. late.ts has audio before the first GOP. mute.ts
        ' has no audio after its GOP.
        File.WriteAllBytes(Path.Combine(dir, "two.ts"), Ts(Pat(programs:=2), Pmt(), Video(1000000000, 999990990), Audio(999995000)))
        File.WriteAllBytes(Path.Combine(dir, "late.ts"), Ts(Pat(), Pmt(), Audio(999995000), Video(1000000000, 999990990), Audio(999998000)))
        File.WriteAllBytes(Path.Combine(dir, "twin.ts"), TwinVideoFile())
        File.WriteAllBytes(Path.Combine(dir, "mute.ts"), Ts(Pat(), Pmt(), Video(1000000000, 999990990), Filler()))

        Assert.Contains("複数の映像が含まれています...処理できません", RunConsole(dir, "two.ts"))
        Assert.Contains("ファイルの先頭がGOPで区切られていません...終了します", RunConsole(dir, "late.ts"))
        Assert.Contains("複数の映像が含まれています...処理できません", RunConsole(dir, "twin.ts"))
        Assert.DoesNotContain("処理完了", RunConsole(dir, "mute.ts"))
        ' Only the four inputs remain, so no failed search wrote an output.
        Assert.Equal({"late.ts", "mute.ts", "twin.ts", "two.ts"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub JumpOfOverTenSecondsPutsTheGop9009TicksAfterThePreviousOne()
        Dim dir As String = NewFolder()
        ' The second GOP's PTS is 5,000,000 ticks after the first, over ten seconds at 90 kHz. It
        ' is therefore placed 9,009 ticks after the first output GOP instead.
        File.WriteAllBytes(Path.Combine(dir, "rec.ts"), Ts(Pat(), Pmt(), Video(1000000000, 999990990), Audio(999995000),
                                                          Video(1005000000, 1004996997), Audio(1005001000), Pcr(1004999000, 7)))
        RunConsole(dir, "rec.ts")
        ' 1,005,000,000 becomes 324,009,009: the offset is now 680,990,991.
        Assert.Equal(Ts(Pat(), Pmt(), Video(324000000, 323990990), Audio(323995000),
                        Video(324009009, 324006006), Audio(324010009), Pcr(324008009, 7)),
                     File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))
    End Sub

    <Fact>
    Public Sub PacketsAfterTheFirstReadAreMovedToo()
        Dim dir As String = NewFolder()
        ' 8,200 filler packets push the final video and PCR packets far past the start, so the
        ' test checks that later data gets the same offset.
        Dim fill As Byte()() = Enumerable.Repeat(Filler(), 8200).ToArray()
        File.WriteAllBytes(Path.Combine(dir, "rec.ts"), Ts(GoodFile(), Ts(fill), Video(1000006006), Pcr(1000000000, 299)))
        RunConsole(dir, "rec.ts")
        Assert.Equal(Ts(GoodFileOut(), Ts(fill), Video(324006006), Pcr(324000000, 299)),
                     File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))
    End Sub

End Class
