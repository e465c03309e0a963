Public Class Form2
    ''' <summary>
    ''' Tick events of this Timer run on the UI thread, so the handlers update controls without
    ''' Invoke.
    ''' </summary>
    Private WithEvents animationTimer As New Timer()
    Private targetPercentage As Integer = 0
    Private currentPercentage As Integer = 0
    ' Controls
    Private progressBar As ProgressBar
    Private lblPercentage As Label
    Private lblFileInfo As Label
    Private lblMethodInfo As Label
    Private lblStatus As Label
    Private lblFileCounter As Label
    ' For file extraction progress
    Private WithEvents marqueeTimer As Timer
    Public Sub New()
        ' Initialize form designer components
        InitializeComponent()

        ' Set form properties for a modern look
        Me.Text = "PPM Tools Installer"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' The window has no close button, so Complete is how this form closes itself.
        Me.ControlBox = False
        Me.Size = New Size(600, 380)
        Me.BackColor = Color.White

        ' Create custom controls
        InitializeControls()

        ' Start animation timer
        animationTimer.Interval = 20 ' milliseconds
        animationTimer.Start()
    End Sub

    Private Sub InitializeControls()
        ' Create a title label
        Dim lblTitle As New Label()
        lblTitle.Text = "📦 PPM Tools Installer"
        lblTitle.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(44, 110, 158) ' Blue color
        lblTitle.Location = New Point(25, 20)
        lblTitle.Size = New Size(550, 35)
        lblTitle.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(lblTitle)

        ' Create instruction label
        Dim lblInstructions As New Label()
        lblInstructions.Text = "Downloading and installing PPM tools..."
        lblInstructions.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblInstructions.ForeColor = Color.FromArgb(102, 102, 102) ' Gray color
        lblInstructions.Location = New Point(25, 55)
        lblInstructions.Size = New Size(550, 20)
        Me.Controls.Add(lblInstructions)

        ' Create progress bar with custom colors (green)
        progressBar = New ProgressBar()
        progressBar.Location = New Point(25, 100)
        progressBar.Size = New Size(550, 40)
        progressBar.Style = ProgressBarStyle.Continuous
        progressBar.Minimum = 0
        progressBar.Maximum = 100
        progressBar.Value = 0

        ' Set custom colors for the progress bar - green
        progressBar.ForeColor = Color.FromArgb(76, 175, 80) ' Green color
        progressBar.BackColor = Color.White

        Me.Controls.Add(progressBar)

        ' Create percentage label
        lblPercentage = New Label()
        lblPercentage.Text = "0%"
        lblPercentage.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblPercentage.ForeColor = Color.White
        lblPercentage.BackColor = Color.Transparent
        lblPercentage.TextAlign = ContentAlignment.MiddleCenter
        ' Place the label at the same position as the progress bar
        lblPercentage.Location = New Point(25, 100)
        lblPercentage.Size = New Size(550, 40)
        lblPercentage.BringToFront()
        Me.Controls.Add(lblPercentage)

        ' Create file counter label
        lblFileCounter = New Label()
        lblFileCounter.Text = "File 0 of 0"
        lblFileCounter.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblFileCounter.ForeColor = Color.FromArgb(102, 102, 102) ' Gray color
        lblFileCounter.Location = New Point(25, 150)
        lblFileCounter.Size = New Size(550, 20)
        lblFileCounter.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(lblFileCounter)

        ' Create file info label
        lblFileInfo = New Label()
        lblFileInfo.Text = "📄 Ready"
        lblFileInfo.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblFileInfo.ForeColor = Color.FromArgb(68, 68, 68) ' Dark gray
        lblFileInfo.Location = New Point(25, 175)
        lblFileInfo.Size = New Size(550, 25)
        lblFileInfo.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(lblFileInfo)

        ' Create method info label
        lblMethodInfo = New Label()
        lblMethodInfo.Text = "🔧 Method: Initializing"
        lblMethodInfo.Font = New Font("Segoe UI", 9, FontStyle.Italic)
        lblMethodInfo.ForeColor = Color.FromArgb(119, 119, 119) ' Lighter gray
        lblMethodInfo.Location = New Point(25, 205)
        lblMethodInfo.Size = New Size(550, 20)
        Me.Controls.Add(lblMethodInfo)

        ' Create a panel for status display with a border
        Dim statusPanel As New Panel()
        statusPanel.Location = New Point(25, 240)
        statusPanel.Size = New Size(550, 80)
        statusPanel.BackColor = Color.FromArgb(249, 249, 249) ' Very light gray
        statusPanel.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(statusPanel)

        ' Create status label
        lblStatus = New Label()
        lblStatus.Text = "Initializing download process..."
        lblStatus.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblStatus.ForeColor = Color.FromArgb(68, 68, 68) ' Dark gray
        lblStatus.BackColor = Color.Transparent
        lblStatus.Location = New Point(35, 250)
        lblStatus.Size = New Size(530, 60)
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(lblStatus)
        ' Keep the status text above the status panel
        lblStatus.BringToFront()

        ' Create a gentle animation timer for the status text
        marqueeTimer = New Timer()
        marqueeTimer.Interval = 500 ' Slower animation
        marqueeTimer.Start()
    End Sub

    Private Sub animationTimer_Tick(sender As Object, e As EventArgs) Handles animationTimer.Tick
        ' The bar only moves upward, one point per 20 ms tick, so 0 to 100 takes about 100 ticks,
        ' roughly two seconds. A target below the current value leaves the bar where it is.
        If currentPercentage < targetPercentage Then
            currentPercentage += 1

            ' Make sure we don't exceed the target
            If currentPercentage > targetPercentage Then
                currentPercentage = targetPercentage
            End If

            ' Update the UI
            progressBar.Value = currentPercentage
            lblPercentage.Text = $"{currentPercentage}%"
        End If
    End Sub

    Private Sub marqueeTimer_Tick(sender As Object, e As EventArgs) Handles marqueeTimer.Tick
        ' Add a subtle "in-progress" effect to status text
        Static dotCount As Integer = 0

        ' Only animate during active phases
        If targetPercentage < 100 And targetPercentage > 0 Then
            If lblStatus.Text.Contains("Downloading") Or lblStatus.Text.Contains("Extracting") Then
                ' Gently animate the dots to show activity
                dotCount = (dotCount + 1) Mod 4

                ' Remove existing dots first
                Dim baseText = lblStatus.Text.TrimEnd("."c)
                lblStatus.Text = baseText & New String("."c, dotCount + 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This may be called from any thread. An empty or Nothing string, or a non-positive file
    ''' count, leaves the matching label unchanged.
    ''' </summary>
    Public Sub UpdateProgress(percentage As Integer, fileName As String, method As String, status As String, currentFile As Integer, totalFiles As Integer)
        ' Check if we need to invoke
        If Me.InvokeRequired Then
            ' Invoke is synchronous, so the calling thread waits until the UI thread has applied
            ' the update.
            Me.Invoke(Sub() UpdateProgress(percentage, fileName, method, status, currentFile, totalFiles))
            Return
        End If

        ' Set the target for smooth animation
        targetPercentage = percentage

        ' Update the UI with current file info
        If currentFile > 0 And totalFiles > 0 Then
            ' Both counts must be positive. Otherwise the previous counter text stays.
            lblFileCounter.Text = $"📊 Progress: File {currentFile} of {totalFiles}"
        End If

        ' Update file information
        If Not String.IsNullOrEmpty(fileName) Then
            ' ".zip" is appended here, so fileName is expected without its extension.
            lblFileInfo.Text = $"📄 {fileName}.zip"
        End If

        ' Update method information
        If Not String.IsNullOrEmpty(method) Then
            ' Map method to nicer emoji/icon
            Dim methodEmoji As String = "🔧"

            ' Matching ignores case. Unknown methods keep the wrench icon, and the label shows the
            ' method text exactly as it was passed.
            Select Case method.ToLower()
                Case "webclient"
                    methodEmoji = "🌐"
                Case "httpclient"
                    methodEmoji = "⚡"
                Case "webrequest"
                    methodEmoji = "📡"
                Case "extracting"
                    methodEmoji = "📦"
                Case "complete"
                    methodEmoji = "✅"
                Case "retry"
                    methodEmoji = "🔄"
            End Select

            lblMethodInfo.Text = $"{methodEmoji} Method: {method}"
        End If

        ' Update status information
        If Not String.IsNullOrEmpty(status) Then
            ' Update the status text immediately
            lblStatus.Text = status
        End If
    End Sub

    ''' <summary>
    ''' Both timers stop in this method, so the bar and the percentage label keep whatever value the
    ''' animation had reached by then. Stopping the marquee also keeps the dots off the final status
    ''' text.
    ''' </summary>
    Public Sub Complete(success As Boolean)
        ' Check if we need to invoke
        If Me.InvokeRequired Then
            Me.Invoke(Sub() Complete(success))
            Return
        End If

        If success Then
            ' Set progress to 100% for completion
            targetPercentage = 100

            ' Update status
            lblStatus.Text = "✅ Installation completed successfully!"
            lblStatus.BackColor = Color.FromArgb(220, 240, 220) ' Light green background

            ' Update file info
            lblFileInfo.Text = "✅ All files installed successfully"
            lblMethodInfo.Text = "🎉 Installation complete"

            ' Set success colors
            progressBar.ForeColor = Color.FromArgb(76, 175, 80) ' Green color
        Else
            ' Keep progress value where it is
            targetPercentage = 0

            ' Update status
            lblStatus.Text = "❌ Installation failed. Please try again or contact support."
            lblStatus.BackColor = Color.FromArgb(255, 220, 220) ' Light red background

            ' Update file info
            lblFileInfo.Text = "❌ Installation failed"
            lblMethodInfo.Text = "⚠️ Error occurred during installation"

            ' Set error colors
            progressBar.ForeColor = Color.FromArgb(244, 67, 54) ' Red color
        End If

        ' Stop animation timers
        animationTimer.Stop()
        marqueeTimer.Stop()

        ' Add a delay and close
        Dim closeTimer = New Timer()
        closeTimer.Interval = 3000
        AddHandler closeTimer.Tick, Sub()
                                        closeTimer.Stop()
                                        closeTimer.Dispose()
                                        Me.Close()
                                    End Sub
        closeTimer.Start()
    End Sub
End Class
