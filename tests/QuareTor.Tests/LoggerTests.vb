Public Class LoggerTests
    Private Class Viewer
        Implements ILogViewer
        Public ReadOnly Lines As New List(Of String)
        Public Sub Append(logTime As Date, level As Logger.LogLevels, text As String) Implements ILogViewer.Append
            Lines.Add(level.ToString() & ":" & text)
        End Sub
        Public Function LogLevels() As Integer Implements ILogViewer.LogLevels
            Return Logger.LogLevels.Warning Or Logger.LogLevels.Error
        End Function
    End Class

    <Fact>
    Public Sub WritesRotatesAndFeedsTheViewerOnlyItsLevels()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "ice.log")
        Dim log As New Logger(file, True, True)
        Dim viewer As New Viewer()
        log.SetLogViewer(viewer, True)

        log.Info("starting {0}", 1)
        log.Warn("careful")
        log.Error("broken {0}", "x")
        Assert.Equal({"Warning:careful", "Error:broken x"}, viewer.Lines)
        Assert.True(log.Size() > 0)

        log.Rotate(file & ".1")
        log.Info("after")
        log.Close()
        Assert.Contains("[Info] starting 1", IO.File.ReadAllText(file & ".1"))
        Dim current As String = IO.File.ReadAllText(file)
        Assert.Contains("after", current)
        Assert.DoesNotContain("starting", current)
    End Sub
End Class
