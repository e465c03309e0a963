Imports System.Reflection
Imports System.Threading

''' <summary>
''' These tests drive Form2 only through UpdateProgress and Complete, called from worker threads,
''' and check its private controls through reflection.
''' </summary>
Public Class Form2Tests
    ' Pumps messages, so that the dialog's timers tick and Invoke calls return, until done holds or
    ' the time runs out.
    Private Shared Function PumpUntil(done As Func(Of Boolean), seconds As Double) As Boolean
        ' The deadline uses wall-clock time, and done is checked before each pump, so a condition
        ' that is already true returns without pumping.
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until done() OrElse DateTime.Now > deadline
            Application.DoEvents()
            ' The short sleep keeps the loop from spinning, yet it samples well within a 20 ms
            ' tick.
            Thread.Sleep(5)
        Loop
        ' Checking done once more means a timeout returns False unless the condition came true at
        ' the last moment.
        Return done()
    End Function

    ' Makes the call from a worker thread, as the installing program does, and pumps until it returns.
    Private Shared Sub FromWorker(work As Action)
        ' An exception in work is carried back here and rethrown on the test thread, where it
        ' fails the test.
        Dim failure As Exception = Nothing
        Dim worker As New Thread(Sub()
                                     Try
                                         work()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        worker.Start()
        ' Waiting with Join instead of pumping would block this thread, which created the form, so
        ' no Invoke aimed at it could run.
        Assert.True(PumpUntil(Function() Not worker.IsAlive, 5))
        If failure IsNot Nothing Then Throw failure
    End Sub

    ' The control that the dialog shows under this name.
    Private Shared Function Shown(Of T As Control)(form As Form2, name As String) As T
        ' GetField finds only private instance fields by exact name, and a wrong name makes it
        ' return Nothing, so the call throws.
        Return CType(GetType(Form2).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    <Fact>
    Public Sub ReportProgressFromWorkerShowsCounterFileMethodAndStatus()
        Using form As New Form2()
            form.Show()
            ' The first report fills all four labels: the counter shows file 2 of 3, and the name
            ' gets a .zip suffix.
            FromWorker(Sub() form.UpdateProgress(10, "name", "HttpClient", "Connecting", 2, 3))
            Assert.Equal("📊 Progress: File 2 of 3", Shown(Of Label)(form, "lblFileCounter").Text)
            Assert.Equal("📄 name.zip", Shown(Of Label)(form, "lblFileInfo").Text)
            Assert.Equal("⚡ Method: HttpClient", Shown(Of Label)(form, "lblMethodInfo").Text)
            Assert.Equal("Connecting", Shown(Of Label)(form, "lblStatus").Text)

            ' A Nothing status and a total of 0 leave the earlier texts, while the method icon
            ' changes, with ⚡ for HttpClient and 🔧 for FTP.
            FromWorker(Sub() form.UpdateProgress(20, "", "FTP", Nothing, 5, 0))
            Assert.Equal("🔧 Method: FTP", Shown(Of Label)(form, "lblMethodInfo").Text)
            ' A Nothing name, empty method and status, and a total of 0 overwrite nothing, so
            ' every label keeps its earlier text.
            FromWorker(Sub() form.UpdateProgress(30, Nothing, "", "", 0, 3))
            Assert.Equal("📊 Progress: File 2 of 3", Shown(Of Label)(form, "lblFileCounter").Text)
            Assert.Equal("📄 name.zip", Shown(Of Label)(form, "lblFileInfo").Text)
            Assert.Equal("🔧 Method: FTP", Shown(Of Label)(form, "lblMethodInfo").Text)
            Assert.Equal("Connecting", Shown(Of Label)(form, "lblStatus").Text)
        End Using
    End Sub

    <Fact>
    Public Sub BarClimbsToTargetAPointATickAndNeverDrops()
        Using form As New Form2()
            form.Show()
            Dim bar = Shown(Of ProgressBar)(form, "progressBar")
            Dim seen As New List(Of Integer)
            ' The stopwatch starts before the report, so the elapsed time covers the whole climb.
            Dim climb = Stopwatch.StartNew()
            FromWorker(Sub() form.UpdateProgress(30, "", "", "", 0, 0))
            Assert.True(PumpUntil(Function()
                                      ' Every pump records the current value, so the values in
                                      ' between are caught.
                                      seen.Add(bar.Value)
                                      Return bar.Value = 30
                                  End Function, 5))
            ' 30 ticks of 20 ms at the least, through the values in between.
            Assert.True(climb.Elapsed.TotalSeconds >= 0.55, $"climbed in {climb.Elapsed}")
            ' A value strictly between 0 and 30 shows that the bar climbs step by step rather than
            ' jumping.
            Assert.Contains(seen, Function(value) value > 0 AndAlso value < 30)
            Assert.Equal("30%", Shown(Of Label)(form, "lblPercentage").Text)

            ' A target below the current value must be ignored, so 0.3 s later the bar and its
            ' label still read 30.
            FromWorker(Sub() form.UpdateProgress(10, "", "", "", 0, 0))
            PumpUntil(Function() False, 0.3)
            Assert.Equal(30, bar.Value)
            Assert.Equal("30%", Shown(Of Label)(form, "lblPercentage").Text)
        End Using
    End Sub

    <Fact>
    Public Sub StatusDotsMoveOnlyWhileDownloadingOrExtractingBelowHundred()
        ' Each case holds a target, a status, and whether dots should move; only 50 moves, and
        ' never for Verifying.
        Dim cases = {(50, "Downloading a", True), (50, "Extracting a", True), (50, "Verifying a", False),
                     (100, "Downloading a", False), (0, "Extracting a", False)}
        Dim forms = cases.Select(Function(c) New Form2()).ToArray()
        Dim texts = cases.Select(Function(c) New HashSet(Of String)).ToArray()
        For i = 0 To cases.Length - 1
            Dim form = forms(i), target = cases(i).Item1, status = cases(i).Item2
            form.Show()
            FromWorker(Sub() form.UpdateProgress(target, "", "", status, 0, 0))
        Next
        ' The marquee ticks every 500 ms.
        PumpUntil(Function()
                      For i = 0 To cases.Length - 1
                          texts(i).Add(Shown(Of Label)(forms(i), "lblStatus").Text)
                      Next
                      ' Returning False pumps the full 1.3 s, which gives each marquee two or more
                      ' ticks.
                      Return False
                  End Function, 1.3)
        For i = 0 To cases.Length - 1
            forms(i).Dispose()
            Dim status = cases(i).Item2
            If cases(i).Item3 Then
                ' The set keeps distinct texts, so two or more dotted texts mean the dot count
                ' changed.
                Assert.True(texts(i).Where(Function(text) text.StartsWith(status & ".")).Count() >= 2, String.Join(" | ", texts(i)))
                ' Every text seen must be the status followed only by dots.
                Assert.All(texts(i), Sub(text) Assert.Matches($"^{status}\.*$", text))
            Else
                ' A still status shows exactly its own text, with no dots added.
                Assert.Equal({status}, texts(i))
            End If
        Next
    End Sub

    <Fact>
    Public Sub CompleteShowsOutcomeStopsTheBarAndClosesAfterThreeSeconds()
        ' Both forms run side by side so that their closing delays overlap and one five-second
        ' wait covers both.
        Dim success As New Form2(), failure As New Form2()
        For Each form In {success, failure}
            form.Show()
            FromWorker(Sub() form.UpdateProgress(80, "name", "WebClient", "Downloading name", 1, 2))
        Next
        ' Pumping 0.2 s lets each bar climb partway toward 80 before Complete stops it.
        PumpUntil(Function() False, 0.2)
        Dim closing = Stopwatch.StartNew()
        FromWorker(Sub() success.Complete(True))
        FromWorker(Sub() failure.Complete(False))
        Dim stoppedAt = {Shown(Of ProgressBar)(success, "progressBar").Value, Shown(Of ProgressBar)(failure, "progressBar").Value}
        PumpUntil(Function() False, 0.5)

        Assert.Equal("✅ Installation completed successfully!", Shown(Of Label)(success, "lblStatus").Text)
        Assert.Equal(Color.FromArgb(220, 240, 220), Shown(Of Label)(success, "lblStatus").BackColor)
        Assert.Equal("✅ All files installed successfully", Shown(Of Label)(success, "lblFileInfo").Text)
        Assert.Equal("🎉 Installation complete", Shown(Of Label)(success, "lblMethodInfo").Text)
        Assert.Equal("❌ Installation failed. Please try again or contact support.", Shown(Of Label)(failure, "lblStatus").Text)
        Assert.Equal(Color.FromArgb(255, 220, 220), Shown(Of Label)(failure, "lblStatus").BackColor)
        Assert.Equal("❌ Installation failed", Shown(Of Label)(failure, "lblFileInfo").Text)
        Assert.Equal("⚠️ Error occurred during installation", Shown(Of Label)(failure, "lblMethodInfo").Text)
        ' A value from 1 to 79 means the climb had begun but had not reached its target.
        Assert.InRange(stoppedAt(0), 1, 79)
        ' The values stay the same after 0.5 s of pumping, so Complete halted the climb, and the
        ' label shows the frozen value.
        Assert.Equal(stoppedAt, {Shown(Of ProgressBar)(success, "progressBar").Value, Shown(Of ProgressBar)(failure, "progressBar").Value})
        Assert.Equal($"{stoppedAt(0)}%", Shown(Of Label)(success, "lblPercentage").Text)

        Assert.True(PumpUntil(Function() success.IsDisposed AndAlso failure.IsDisposed, 5))
        ' Timing starts before Complete, and the range allows for the three-second delay plus
        ' pumping slack.
        Assert.InRange(closing.Elapsed.TotalSeconds, 2.8, 4.5)
    End Sub
End Class
