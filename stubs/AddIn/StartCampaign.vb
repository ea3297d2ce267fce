' Stand-in for the add-in's part in starting a campaign, which runs inside Outlook and is not here.
' It writes the settings that the add-in leaves for a campaign with Visual Basic's SaveSetting, then
' starts the program and waits for it to end:
'   StartCampaign <program> <campaign.xml> [Key=Value ...]
' The campaign's template, <campaign>.oft, lies beside its data file. Profile=Name picks the profile
' (Outlook by default); AppDataFolder defaults to the campaign's folder; other pairs are stored as
' they are, LogFileWanted and LogFilePathName in the ElnetoSoftware section, the rest in
' SendIndividually.
Module StartCampaign

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: StartCampaign <program> <campaign.xml> [Key=Value ...]")
            Return 2
        End If
        Dim dataFile = Path.GetFullPath(args(1))
        Dim settings As New Dictionary(Of String, String) From {
            {"Profile", "Outlook"}, {"DataFilePath", dataFile}, {"SendState", "Sending"}, {"RecipientIndex", "0"},
            {"AppDataFolder", Path.GetDirectoryName(dataFile) & Path.DirectorySeparatorChar}}
        For Each pair In args.Skip(2)
            Dim parts = pair.Split({"="c}, 2)
            settings(parts(0)) = parts(1)
        Next
        Dim appTitle = "ElnetoSoftware - " & settings("Profile")
        SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", appTitle)
        For Each setting In settings
            Select Case setting.Key
                Case "Profile"
                Case "AppDataFolder", "LogFileWanted", "LogFilePathName"
                    SaveSetting(appTitle, "ElnetoSoftware", setting.Key, setting.Value)
                Case Else
                    SaveSetting(appTitle, "SendIndividually", setting.Key, setting.Value)
            End Select
        Next
        Using program = Process.Start(Path.GetFullPath(args(0)))
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

End Module
