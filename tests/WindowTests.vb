''' <summary>
''' Drives the window through a three-recipient campaign with one second between sends. It checks
''' its buttons, Pause and Resume, Cancel, OK and Close, and the commands the add-in sends. Progress
''' is read from the report, and commands are given by calling the form's protected WndProc
''' directly.
''' </summary>
Public Class WindowTests
    Inherits Harness

    ''' <summary>
    ''' A campaign of three, a second apart, with the window started in the state given.
    ''' </summary>
    Private Sub StartCampaign(ByVal state As String, Optional ByVal recipientIndex As String = "0")
        ' One second apart gives room to act between two sends.
        Setting("SendMessageEveryNSeconds") = "1"
        Setting("SendState") = state
        Setting("RecipientIndex") = recipientIndex
        WriteCampaign("<Subject>Hi</Subject><Body>Hi</Body>", "ann@x.org|Ann|Leeds", "bob@x.org|Bob|York", "cy@x.org|Cy|Hull")
        Start()
    End Sub

    ''' <summary>
    ''' Waits until the recipient has been sent to and the next tick is due a second on. The report
    ''' is watched, not the settings, which Mono's registry may not give two threads at once.
    ''' </summary>
    Private Sub WaitUntilSentTo(ByVal address As String)
        WaitFor(Function() Report("Hi").Contains("Successfully sent to " & address))
        ' The extra 200 ms lets the tick that did the send finish first.
        Pump(200)
    End Sub

    Private Sub WaitUntilFinished()
        WaitFor(Function() Report("Hi").Any(Function(line) line.StartsWith("Finishing email sent")))
    End Sub

    Private Function Buttons() As Boolean()
        Return {Form.cmdCancel.Enabled, Form.cmdPause.Enabled, Form.cmdResume.Enabled}
    End Function

    ''' <summary>
    ''' Gives the window the add-in's WM_COPYDATA message with the command in wParam.
    ''' </summary>
    Private Sub Command(ByVal id As Integer)
        Dim message = Windows.Forms.Message.Create(Form.Handle, &H4A, New IntPtr(id), IntPtr.Zero)
        ' WndProc is not public, so reflection is used; &H4A is WM_COPYDATA.
        GetType(frmMain).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {message})
    End Sub

    <Fact>
    Public Sub ResumeAfterAPausedStartSendsOnInTheSameWindowUntilPaused()
        ' Paused at index 1, so sending resumes with Bob.
        StartCampaign("Paused", "1")

        Click(Form.cmdResume)
        Assert.Equal({"Sending", "Sending"}, {Setting("SendState"), Form.lblProgressValue.Text})
        Assert.Equal({True, True, False}, Buttons())
        WaitUntilSentTo("bob@x.org")
        Click(Form.cmdPause)
        ' Pausing after Bob stores 2, the next recipient to send.
        Assert.Equal({"Paused", "2"}, {Setting("SendState"), Setting("RecipientIndex")})
        Assert.Equal({True, False, True}, Buttons())
        Click(Form.cmdResume)
        WaitUntilFinished()

        Assert.Equal({"Successfully sent to bob@x.org", "Successfully sent to cy@x.org"}, Report("Hi").Where(Function(line) line.StartsWith("Successfully")))
        ' Pausing and resuming keep the same window as the module's m_frmMain.
        Assert.Same(Form, m_frmMain)
        Assert.StartsWith("Finished sending", Form.lblProgressValue.Text)
    End Sub

    <Fact>
    Public Sub CancelStopsSendingReportsItAndClosesTheWindow()
        StartCampaign("Sending")
        WaitUntilSentTo("ann@x.org")

        Click(Form.cmdCancel)

        Assert.Equal({"Cancelled", "-1"}, {Setting("SendState"), Setting("RecipientIndex")})
        Assert.Equal("Cancellation requested, exiting", Report("Hi").Last())
        Assert.True(Form.IsDisposed)
        Assert.Null(m_frmMain)
    End Sub

    <Fact>
    Public Sub ACancelledStateStopsTheNextTickAndClosesTheWindow()
        StartCampaign("Sending")
        WaitUntilSentTo("ann@x.org")

        ' A state written from outside is read on the next tick, which ends sending.
        Setting("SendState") = "Cancelled"
        WaitFor(Function() Form.IsDisposed)
        ' Waits past the time the next send was due, to show none happens.
        Pump(1500)

        Assert.Equal("Cancellation requested by user, exiting", Report("Hi").Last())
        ' Only Ann's copy was ever written to the Outbox.
        Assert.Single(Messages("Outbox"))
        Assert.Empty(LogLines())
    End Sub

    <Fact>
    Public Sub OkHidesTheWindowWhileSendingAndClosesItOnceCompleted()
        StartCampaign("Sending")
        WaitUntilSentTo("ann@x.org")

        ' While sending, OK only hides the window; it shows again when sending ends, and a second
        ' OK then closes it.
        Click(Form.cmdOk)
        Assert.False(Form.Visible)
        WaitUntilFinished()
        Assert.True(Form.Visible)
        Click(Form.cmdOk)

        Assert.True(Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ClosingWhileSendingOnlyHidesTheWindow()
        StartCampaign("Sending")
        WaitUntilSentTo("ann@x.org")

        Form.Close()

        Assert.False(Form.Visible)
        Assert.False(Form.IsDisposed)
        Assert.Same(Form, m_frmMain)
    End Sub

    <Fact>
    Public Sub AddInCommandsShowResumeAndHalt()
        StartCampaign("Paused")
        Form.Hide()

        ' Commands: 1 shows the window, 3 resumes, 4 cancels.
        Command(1)
        Assert.True(Form.Visible)
        Command(3)
        Assert.Equal("Sending", Setting("SendState"))
        WaitUntilSentTo("ann@x.org")
        Command(4)

        Assert.Equal({"Cancelled", "-1"}, {Setting("SendState"), Setting("RecipientIndex")})
        Assert.True(Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub AddInSuspendCommandSavesTheStateAndClosesTheWindow()
        StartCampaign("Paused")

        ' Command 2 stores Suspended and closes the window.
        Command(2)

        Assert.Equal("Suspended", Setting("SendState"))
        Assert.True(Form.IsDisposed)
        Assert.Null(m_frmMain)
    End Sub
End Class
