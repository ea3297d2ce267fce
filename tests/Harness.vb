''' <summary>
''' Each test gets a profile of its own, so its settings, Outbox and report folder are its own; the
''' modules' shared state is cleared first. Tests run one at a time.
''' </summary>
Public MustInherit Class Harness
    Implements IDisposable

    Protected ReadOnly AppTitle As String
    ''' <summary>The campaign's folder, which is also the AppDataFolder for its report and log.</summary>
    Protected ReadOnly Folder As String
    Protected ReadOnly ProfileFolder As String
    Friend Form As frmMain

    Protected Sub New()
        KillApplicationTimer()
        m_state = Nothing
        m_frmMain = Nothing
        Dim profile = "T" & Guid.NewGuid().ToString("N")
        AppTitle = "ElnetoSoftware - " & profile
        ' As CState.Initialize sets it once logged on, for the tests that start no window.
        m_appTitle = AppTitle
        Folder = Path.Combine(Path.GetTempPath(), profile) & Path.DirectorySeparatorChar
        ProfileFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MAPI Profiles", profile)
        Directory.CreateDirectory(Folder)
        SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", AppTitle)
        SaveSetting(AppTitle, "ElnetoSoftware", "AppDataFolder", Folder)
    End Sub

    Protected Property Setting(ByVal key As String) As String
        Get
            Return GetSetting(AppTitle, "SendIndividually", key, "")
        End Get
        Set(ByVal value As String)
            SaveSetting(AppTitle, "SendIndividually", key, value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the campaign's data file, with a recipient element with a Name and a City field for
    ''' each "address|Name|City" given, and its template beside it; the settings point at it.
    ''' </summary>
    Protected Sub WriteCampaign(ByVal template As String, ByVal ParamArray recipients() As String)
        Dim data = "<campaign MessageClass=""IPM.Note"">"
        For Each recipient In recipients
            Dim fields = recipient.Split("|"c)
            data &= String.Format("<r address=""{0}""><f key=""Name"">{1}</f><f key=""City"">{2}</f></r>", fields(0), fields(1), fields(2))
        Next
        File.WriteAllText(Folder & "c.xml", data & "</campaign>")
        File.WriteAllText(Folder & "c.oft", "<message>" & template & "</message>")
        Setting("DataFilePath") = Folder & "c.xml"
    End Sub

    ''' <summary>
    ''' The messages in one of the profile's folders.
    ''' </summary>
    Protected Function Messages(ByVal folderName As String) As List(Of XmlDocument)
        Dim found As New List(Of XmlDocument)
        For Each fileName In Directory.GetFiles(Path.Combine(ProfileFolder, folderName))
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            found.Add(doc)
        Next
        Return found
    End Function

    Protected Shared Function Field(ByVal message As XmlDocument, ByVal name As String) As String
        Return message.DocumentElement(name).InnerText
    End Function

    ''' <summary>
    ''' The lines of the campaign's report, without their time stamps.
    ''' </summary>
    Protected Function Report(ByVal reportName As String) As String()
        Dim fileName = Folder & reportName & ".txt"
        If Not File.Exists(fileName) Then Return {}
        ' Read as the program's writer allows, so that the window's next report line is not refused.
        Using reader As New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Select(Function(line) line.Substring(line.IndexOf(vbTab) + 1)).ToArray()
        End Using
    End Function

    Protected Function LogLines() As String()
        Return If(File.Exists(Folder & "ElnetoSoftwareLog.txt"), File.ReadAllLines(Folder & "ElnetoSoftwareLog.txt"), {})
    End Function

    ''' <summary>
    ''' Starts the window as the program does, its Load event logging on and reading the state.
    ''' </summary>
    Protected Sub Start()
        Form = New frmMain()
        Form.Show()
    End Sub

    ''' <summary>
    ''' Runs the window's messages, so the timer's updates reach it, until the condition holds.
    ''' </summary>
    Protected Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Runs the window's messages for a while, past any tick that is under way.
    ''' </summary>
    Protected Shared Sub Pump(ByVal milliseconds As Integer)
        Dim until = Now.AddMilliseconds(milliseconds)
        WaitFor(Function() Now > until)
    End Sub

    Protected Shared Sub Click(ByVal button As Button)
        button.PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        KillApplicationTimer()
        If Form IsNot Nothing AndAlso Not Form.IsDisposed Then
            Pump(100)
            Form.Dispose()
        End If
    End Sub
End Class
