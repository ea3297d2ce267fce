' A status window for a send-individually run that mirrors the send state kept in application
' settings under the "SendIndividually" section and lets the user pause, resume or cancel it. On
' load it saves its window handle to the settings so other code can reach it with WM_COPYDATA,
' whose wParam WndProc turns into show, suspend, resume or halt commands. The public Update
' methods may be called from another thread, and each one marshals to the UI thread through
' Invoke. Pausing, cancelling and suspending stop the application timer, while resuming, or
' loading in the "Sending" state, starts it with 100.
Imports VB = Microsoft.VisualBasic
Friend Class frmMain
    Inherits System.Windows.Forms.Form


#Region "WinAPI Calls"

    ''' <summary>
    ''' Only the message number is used: the command travels in wParam, and the COPYDATASTRUCT that
    ''' lParam points to is never read here.
    ''' </summary>
    Private Const WM_COPYDATA As Int32 = &H4A
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal Msg As Integer, _
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Structure COPYDATASTRUCT
        Public dwData As Int32
        Public cbData As Int32
        Public lpData As Int32
    End Structure

#End Region

#Region "SendIndividually Progress Form UI"

    Public Sub UpdateProgressBar(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
        ' The delegate is built on every call but used only when the caller is off the UI thread;
        ' Invoke blocks until the update has run.
        Dim updatePB As New UpdateProgressBarDelegate(AddressOf UpdateProgressBarThreadSafe)
        If Me.InvokeRequired = True Then
            Me.Invoke(updatePB, New Object() {min, max, value})
        Else
            Call UpdateProgressBarThreadSafe(min, max, value)
        End If
    End Sub

    Private Delegate Sub UpdateProgressBarDelegate(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)

    Private Sub UpdateProgressBarThreadSafe(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
        ' The order matters because Value must stay inside the range. For example, with a bar at
        ' 0..10 and value 5, the call (20, 30, 25) sets Minimum to 20, which also raises Maximum
        ' and Value to 20; then Maximum becomes 30 and Value 25. A value outside min..max throws.
        ProgressBar1.Minimum = min
        ProgressBar1.Maximum = max
        ProgressBar1.Value = value
    End Sub

    Public Sub UpdateCampaignName(ByRef campaignName As String)
        Dim updateCN As New UpdateCampaignNameDelegate(AddressOf UpdateCampaignNameThreadSafe)
        If Me.InvokeRequired = True Then
            ' The string is boxed into the argument array, so a ByRef change could not reach the
            ' caller's variable; the target only reads it anyway.
            Me.Invoke(updateCN, New Object() {campaignName})
        Else
            Call UpdateCampaignNameThreadSafe(campaignName)
        End If
    End Sub

    Private Delegate Sub UpdateCampaignNameDelegate(ByRef campaignName As String)

    Public Sub UpdateCampaignNameThreadSafe(ByRef campaignName As String)
        lblCampaignValue.Text = campaignName
    End Sub

    Public Sub UpdateEmailAddress(ByRef emailAddress As String)
        Dim updateEA As New UpdateEmailAddressDelegate(AddressOf UpdateEmailAddressThreadSafe)
        If Me.InvokeRequired = True Then
            Me.Invoke(updateEA, New Object() {emailAddress})
        Else
            Call UpdateEmailAddressThreadSafe(emailAddress)
        End If
    End Sub

    Private Delegate Sub UpdateEmailAddressDelegate(ByRef emailAddress As String)

    Public Sub UpdateEmailAddressThreadSafe(ByRef emailAddress As String)
        lblEmailingValue.Text = emailAddress
    End Sub

    Public Sub UpdateState(ByRef emailingValue As String, ByRef progressValue As String, ByVal progressBarValue As Integer, ByVal cancelEnabled As Boolean, ByVal pauseEnabled As Boolean, ByVal resumeEnabled As Boolean)
        Dim updateStateHdlr As New UpdateStateDelegate(AddressOf UpdateStateThreadSafe)
        If Me.InvokeRequired = True Then
            Me.Invoke(updateStateHdlr, New Object() {emailingValue, progressValue, progressBarValue, cancelEnabled, pauseEnabled, resumeEnabled})
        Else
            Call UpdateStateThreadSafe(emailingValue, progressValue, progressBarValue, cancelEnabled, pauseEnabled, resumeEnabled)
        End If
    End Sub

    Private Delegate Sub UpdateStateDelegate(ByRef emailingValue As String, ByRef progressValue As String, ByVal progressBarValue As Integer, ByVal cancelEnabled As Boolean, ByVal pauseEnabled As Boolean, ByVal resumeEnabled As Boolean)

    ''' <summary>
    ''' All parameters are ignored. Every call sets the finished look: an empty address, "Finished
    ''' sending at" with the current time, a full bar and all three buttons disabled.
    ''' </summary>
    Public Sub UpdateStateThreadSafe(ByRef emailingValue As String, ByRef progressValue As String, ByVal progressBarValue As Integer, ByVal cancelEnabled As Boolean, ByVal pauseEnabled As Boolean, ByVal resumeEnabled As Boolean)
        lblEmailingValue.Text = ""
        lblProgressValue.Text = "Finished sending at " & VB.Now
        ProgressBar1.Value = ProgressBar1.Maximum
        cmdCancel.Enabled = False
        cmdPause.Enabled = False
        cmdResume.Enabled = False
        ' Brings back the form after OK or a blocked close hid it.
        Me.Show()

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        lblProgressValue.Text = "Cancelled"
        ' Saving "Cancelled" and an index of -1 means a later load shows the run as ended, with
        ' every button disabled.
        VB.SaveSetting(m_appTitle, "SendIndividually", "SendState", "Cancelled")
        VB.SaveSetting(m_appTitle, "SendIndividually", "RecipientIndex", -1)

        KillApplicationTimer()
        cmdPause.Enabled = False
        cmdResume.Enabled = False

        WriteToReport("Cancellation requested, exiting")
        ' If m_state.SendState still reads "Sending", FormClosing hides the form instead of
        ' closing it.
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' showErrAt records the last step reached, so the message box can name where the error
        ' happened.
        Dim showErrAt As Integer
        Dim sendState As String
        On Error GoTo ErrorHandler
        showErrAt = 2
        sendState = VB.GetSetting(m_appTitle, "SendIndividually", "SendState", "Idle")
        ' Only an ended run lets OK shut down. It closes m_frmMain or, when that is Nothing, ends
        ' the process at once; any other state just hides the window and the run keeps going.
        If sendState = "Completed" Or sendState = "Cancelled" Then
            WriteToLog("cmdOK_Click", "SendStateOnExit: " & sendState)

            showErrAt = 4
            If m_frmMain Is Nothing = False Then
                Call m_frmMain.Close()
            Else
                End
            End If
        Else
            showErrAt = 6
            Me.Hide()
        End If
        Exit Sub

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & showErrAt & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "SendIndividually.cmdOK")
    End Sub

    Private Sub cmdPause_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPause.Click
        ' The state is saved before the timer stops, so a reload sees "Paused" and disables the
        ' pause button.
        VB.SaveSetting(m_appTitle, "SendIndividually", "SendState", "Paused")
        KillApplicationTimer()

        lblProgressValue.Text = "Paused"
        cmdResume.Enabled = True
        cmdPause.Enabled = False
    End Sub

    Private Sub cmdResume_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdResume.Click
        VB.SaveSetting(m_appTitle, "SendIndividually", "SendState", "Sending")
        lblProgressValue.Text = "Sending"

        cmdPause.Enabled = True
        cmdResume.Enabled = False

        ' This restarts sending with the same timer value that load uses for the "Sending" state.
        SetApplicationTimer(100)
    End Sub

#End Region

#Region "Form Events"


    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim setPriority As ProcessPriority.ProcessPriorities
        Dim priority As String
        Dim sendState As String
        On Error GoTo ErrHandler

        WriteToLog("SIExternal", "Starting up...")
        If m_state Is Nothing Then
            m_state = New CState
            ' If CState cannot initialize, the process ends before any settings are written.
            If m_state.Initialize() = False Then End
        End If
        WriteToLog("SIExternal", "Profile name: " & m_state.myRDOSession.ProfileName)

        ' The handle is stored as text so other code can find this window and post commands to it.
        VB.SaveSetting(m_appTitle, "SendIndividually", "ExternalSIHwnd", CStr(Me.Handle.ToInt32))

        sendState = VB.GetSetting(m_appTitle, "SendIndividually", "SendState", "Idle")

        lblCampaignValue.Text = ""
        If m_state.myOriginalRDOMail Is Nothing = False Then
            lblCampaignValue.Text = m_state.myOriginalRDOMail.Subject
        End If

        lblProgressValue.Text = sendState
        lblEmailingValue.Text = ""
        cmdCancel.Enabled = True
        cmdPause.Enabled = True
        cmdResume.Enabled = True

        ' "Cancelled", "Completed" and "Idle" disable all buttons, "Paused" and "Suspended"
        ' disable pause, and "Sending" disables resume; any other value leaves all three enabled.
        If sendState = "Cancelled" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Completed" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Idle" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Paused" Then
            cmdPause.Enabled = False
        ElseIf sendState = "Sending" Then
            cmdResume.Enabled = False
        ElseIf sendState = "Suspended" Then
            cmdPause.Enabled = False
        End If

        ' If no priority name is saved, the name for ppIdle is used. It is turned back into the
        ' enum and applied to this process.
        priority = VB.GetSetting(m_appTitle, "SendIndividually", "EXEPriorityName", ProcessPriority.ProcessPriorityName(ProcessPriority.ProcessPriorities.ppIdle))
        setPriority = ProcessPriority.ProcessPrioritiesFromName(priority)
        ProcessPriority.ProcessPrioritySet(0, Me.Handle.ToInt32, setPriority)
        WriteToLog("SIExternal", "Setting Priority: " & priority)

        WriteToLog("SIExternal", "State: Sending")
        ' m_frmMain is set whatever the state, so a later resume sends through this window; the
        ' timer is started only when loading in the "Sending" state.
        m_frmMain = Me
        If sendState = "Sending" Then
            WriteToLog("SIExternal", "SetApplicationTimer being called")
            SetApplicationTimer(100)
            WriteToLog("SIExternal", "SetApplicationTimer called")
        End If

        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, String.Concat(My.Application.Info.AssemblyName, ".Form_Load"))
    End Sub

    Private Sub frmMain_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' While sending, a close request only hides the form, so the timer-driven run survives.
        If m_state.SendState = "Sending" Then
            Me.Hide()
            eventArgs.Cancel = True
        End If
    End Sub

    Private Sub frmMain_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Clearing both globals makes the next load create and initialize a fresh CState.
        m_state = Nothing
        m_frmMain = Nothing
    End Sub

#End Region

#Region "Outlook Message Pump Events"

    ''' <summary>
    ''' cmdId is compared with the four internal command values, and any other value is ignored.
    ''' Resume and halt reuse the button handlers, so the settings and timer change exactly as they
    ''' do for a click.
    ''' </summary>
    Private Sub OutlookMessage(ByRef cmdId As Integer)
        If cmdId = m_cmdInternalShow Then
            WriteToLog("OutlookMessage", "Show cmd from Outlook")
            Me.Show()
        ElseIf cmdId = m_cmdInternalPause Then
            WriteToLog("OutlookMessage", "Suspend cmd from Outlook")
            KillApplicationTimer()
            ' "Suspended" is saved before closing; on the next load, pause is disabled and resume
            ' enabled, but the timer is not started.
            VB.SaveSetting(m_appTitle, "SendIndividually", "SendState", "Suspended")
            m_frmMain.Close()
        ElseIf cmdId = m_cmdInternalResume Then
            WriteToLog("OutlookMessage", "Resuming cmd from Outlook")
            cmdResume_Click(cmdResume, New System.EventArgs())
        ElseIf cmdId = m_cmdInternalHalt Then
            WriteToLog("OutlookMessage", "Halt cmd from Outlook")
            cmdCancel_Click(cmdCancel, New System.EventArgs())
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Default processing runs first, then only WM_COPYDATA is acted on.
        MyBase.WndProc(m)
        Select Case m.Msg
            Case WM_COPYDATA
                OutlookMessage(m.WParam.ToInt32)
        End Select
    End Sub

#End Region


End Class
