Public Class ConsoleTests

    <Fact>
    Public Sub NoArgumentsPrintsUsageAndWaitsForReturn()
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
        Assert.Equal(GoodFileOut(), File.ReadAllBytes(Path.Combine(dir, "rec.000.ts")))
    End Sub

End Class
