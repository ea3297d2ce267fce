''' <summary>
''' Starting the window logs on to the profile named in the title and creates its Outbox. It stores
''' its handle in ExternalSIHwnd, shows the stored state, and enables only the buttons that state
''' allows: none for Idle, Cancel and Resume for Paused.
''' </summary>
Public Class StartTests
    Inherits Harness

    <Theory>
    <InlineData("Idle", False, False, False)>
    <InlineData("Paused", True, False, True)>
    Public Sub StartLogsOnAndShowsTheStoredState(ByVal state As String, ByVal cancelEnabled As Boolean, ByVal pauseEnabled As Boolean, ByVal resumeEnabled As Boolean)
        Setting("SendState") = state

        Start()

        Assert.Equal(AppTitle, "ElnetoSoftware - " & m_state.myRDOSession.ProfileName)
        Assert.True(Directory.Exists(Path.Combine(ProfileFolder, "Outbox")))
        Assert.Equal(CStr(Form.Handle.ToInt32), Setting("ExternalSIHwnd"))
        Assert.Equal(state, Form.lblProgressValue.Text)
        Assert.Equal({cancelEnabled, pauseEnabled, resumeEnabled}, {Form.cmdCancel.Enabled, Form.cmdPause.Enabled, Form.cmdResume.Enabled})
    End Sub
End Class
