''' <summary>
''' Checks CLog and the module helpers beside it. SaveMessage writes only when logging is wanted or
''' forced, and LogFilePathName can redirect it to another file. Report lines go to a per-campaign
''' file and are mirrored in the log. The tests also cover the send-button helpers on stub command
''' bars, the string helpers, and the lookup of the profile's data folder.
''' </summary>
Public Class LogTests
    Inherits Harness

    Private ReadOnly Log As New CLog()

    Private Sub Save(ByVal message As String, Optional ByVal forceIt As Boolean = False)
        Log.SaveMessage("LogTests", "Title", message, forceIt)
    End Sub

    ''' <summary>
    ''' Drops each line's time stamp, which ends at the first tab.
    ''' </summary>
    Private Function Logged() As String()
        Return LogLines().Select(Function(line) line.Substring(line.IndexOf(vbTab) + 1)).ToArray()
    End Function

    <Fact>
    Public Sub LogsOnlyWhenWantedOrForcedToTheFolderOrTheGivenPath()
        ' Not wanted and not forced, so this line is dropped; a forced line is kept either way.
        Save("dropped")
        Save("forced", True)
        SaveSetting(AppTitle, "ElnetoSoftware", "LogFileWanted", "1")
        Save("wanted")
        Assert.Equal({"LogTests" & vbTab & "Title" & vbTab & "forced", "LogTests" & vbTab & "Title" & vbTab & "wanted"}, Logged())

        SaveSetting(AppTitle, "ElnetoSoftware", "LogFilePathName", Folder & "other.log")
        Save("elsewhere")
        ' Once a path is set, the default log stops growing and the new file gets the line.
        Assert.Equal(2, LogLines().Length)
        Assert.EndsWith(vbTab & "elsewhere", File.ReadAllText(Folder & "other.log").TrimEnd())
    End Sub

    <Fact>
    Public Sub AFailedWriteOnAnotherThreadLeavesTheLogFreeForTheNext()
        ' Its folder does not exist, so the write fails.
        SaveSetting(AppTitle, "ElnetoSoftware", "LogFilePathName", Folder & "missing" & Path.DirectorySeparatorChar & "x.log")
        Dim failing As New Threading.Thread(Sub() Save("lost", True))
        failing.Start()
        Dim box As Form = Nothing
        WaitFor(Function()
                    ' The failing thread shows a window with this title, which has to be closed on
                    ' its own thread through Invoke before the thread can end.
                    box = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Text = "SIExternal.SaveMessage")
                    Return box IsNot Nothing
                End Function)
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        failing.Join()

        DeleteSetting(AppTitle, "ElnetoSoftware", "LogFilePathName")
        Save("kept", True)
        ' The forced save after the failure succeeds and the lost line is nowhere in the log.
        Assert.Equal({"LogTests" & vbTab & "Title" & vbTab & "kept"}, Logged())
    End Sub

    <Theory>
    <InlineData("1", 2)>
    <InlineData("0", 0)>
    Public Sub ReportLinesAreAppendedUnlessReportIsOffAndAreLoggedEither(ByVal reportWanted As String, ByVal lines As Integer)
        SaveSetting(AppTitle, "ElnetoSoftware", "LogFileWanted", "1")
        Setting("ReportWanted") = reportWanted

        Log.SaveReportMessage("Spring", "one")
        Log.SaveReportMessage("Spring", "two")

        ' A ReportWanted of 0 writes no report lines, yet the log still gets both lines.
        Assert.Equal({"one", "two"}.Take(lines), Report("Spring"))
        Assert.Equal({"SIExternal" & vbTab & "Report" & vbTab & "one", "SIExternal" & vbTab & "Report" & vbTab & "two"}, Logged())
    End Sub

    <Fact>
    Public Sub TruncateKeepsTheFirstBytesOrEmptiesTheLog()
        Save("a line long enough", True)

        ' Truncate with a length keeps that many bytes; with no argument it empties the file.
        Assert.True(Log.Truncate(10))
        Assert.Equal(10, New FileInfo(Folder & "ElnetoSoftwareLog.txt").Length)
        Assert.True(Log.Truncate())
        Assert.Equal(0, New FileInfo(Folder & "ElnetoSoftwareLog.txt").Length)
    End Sub

    <Fact>
    Public Sub SendButtonHelpersChangeOnlyTheSendControlsOfTheStandardBar()
        Dim controls = {2617, 100, 3037, 5469}.Select(Function(id) New CommandBarControl(id)).ToArray()
        Dim window As New Inspector(New CommandBars(New CommandBar("Standard", controls)))
        Dim enabled = Function() controls.Select(Function(control) control.Enabled).ToArray()

        DisableSendButton(window)
        ' The helpers only ever touch the first, third and fourth controls of the Standard bar.
        Assert.Equal({False, True, False, False}, enabled())
        controls(1).Enabled = False
        ResetSendButton(window)
        Assert.Equal({True, False, True, True}, enabled())
        DisableSendButton(window)
        EnableSendButton(window)
        Assert.Equal({True, True, True, True}, enabled())
        controls(0).Enabled = False
        ' ResetStandardToolbar re-enables every control, including the first.
        ResetStandardToolbar(window)
        Assert.Equal({True, True, True, True}, enabled())

        DisableSendButton(New Inspector(New CommandBars()))
        ' With no Standard bar, the error handler logs the failure instead of throwing, even
        ' though logging is not turned on.
        Assert.Contains(Logged(), Function(line) line.StartsWith("ErrorHandler" & vbTab & "SendIndividually.DisableSendButton" & vbTab & "Error occurred."))
    End Sub

    <Fact>
    Public Sub XMLEncodeAndMakeValidFileNameRules()
        Assert.Equal("a &lt;b&gt; &amp;amp; ""c""", XMLEncode("a <b> &amp; ""c"""))
        Dim name = "Q3: a/b\c*?""<>|"
        Assert.Equal("Q3 abc", MakeValidFileName(name))
        ' MakeValidFileName also changes the argument it is given, so the variable holds the
        ' cleaned name.
        Assert.Equal("Q3 abc", name)
    End Sub

    <Fact>
    Public Sub GetAppDataFolderReadsTheCurrentProfilesFolder()
        Assert.Equal(Folder, GetAppDataFolder())
        SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", AppTitle & " new")
        ' A profile with no AppDataFolder setting falls back to a folder under My Documents.
        Assert.Equal(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Elneto Software\", GetAppDataFolder())
    End Sub
End Class
