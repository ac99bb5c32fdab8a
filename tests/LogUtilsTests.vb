Imports System.IO

Public Class LogUtilsTests
    <Fact>
    Public Sub Log_AppendsTheMessageAndAMemoryLine()
        LogUtils.Log("message one")

        Dim lines = File.ReadAllLines(LogUtils.LogFilePath)
        ' Each Log call writes two lines: the message after a space-separated prefix, then a
        ' memory line. That is why the message sits second from last.
        Assert.EndsWith(" message one", lines(lines.Length - 2))
        Assert.Contains(" [MEM] WorkingSet=", lines.Last())
    End Sub

    <Fact>
    Public Sub Log_TrimsTheFileTo64KiBAtALineBoundary()
        Directory.CreateDirectory(Path.GetDirectoryName(LogUtils.LogFilePath))
        ' On Windows each line is 21 characters including CRLF, so 4000 lines make 84000
        ' characters, well over the 65536 cap, and the trim has to run. The StartsWith check shows
        ' that the cut lands on a line boundary.
        File.WriteAllText(LogUtils.LogFilePath, String.Concat(Enumerable.Repeat("old line of the log" & Environment.NewLine, 4000)))

        LogUtils.Log("after the cap")

        Dim text = File.ReadAllText(LogUtils.LogFilePath)
        Assert.True(text.Length <= 65536)
        Assert.StartsWith("old line of the log" & Environment.NewLine, text)
        Assert.Contains(" after the cap" & Environment.NewLine, text)
    End Sub
End Class
