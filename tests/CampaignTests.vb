''' <summary>
''' Runs whole campaigns through the main window and checks what reaches the profile's Outbox and
''' Sent Items, the campaign's report and the log, and also checks MyReplace on its own. Each test
''' writes a data file and template with WriteCampaign, may preset settings, then calls
''' SendCampaign, which blocks until the report shows the finishing email. Submitted keeps only
''' messages marked sent and sorts them by address, so the assertions don't depend on the order the
''' folder's files are listed in.
''' </summary>
Public Class CampaignTests
    Inherits Harness

    Private Const TextTemplate As String = "<Subject>Hello [Substitute: Name, Default: ""Sir""]</Subject><Body>Dear [Substitute: Name, Default: ""Sir""] of [Substitute: City, Default: ""Do not send""]</Body>"
    ''' <summary>
    ''' Expected report name: TextTemplate's subject with its colons and double quotes dropped,
    ''' matching what MakeValidFileName does in LogTests.
    ''' </summary>
    Private Const TextReport As String = "Hello [Substitute Name, Default Sir]"

    ''' <summary>
    ''' Starts the window with the campaign to send, and waits for the last step of its last tick.
    ''' </summary>
    Private Sub SendCampaign(ByVal reportName As String)
        Setting("SendState") = "Sending"
        Start()
        WaitFor(Function() Report(reportName).Any(Function(line) line.StartsWith("Finishing email sent to ")))
    End Sub

    Private Function User() As String
        Return File.ReadAllLines(Path.Combine(ProfileFolder, "accounts.txt"))(0)
    End Function

    Private Shared Function Recipient(ByVal message As XmlDocument) As String
        Return message.DocumentElement("Recipient").GetAttribute("Address")
    End Function

    Private Shared Function Submitted(ByVal messages As List(Of XmlDocument)) As List(Of XmlDocument)
        Return messages.Where(Function(m) Field(m, "Submitted") = "True").OrderBy(AddressOf Recipient).ToList()
    End Function

    <Fact>
    Public Sub SendsAFilledCopyToEachRecipientSkipsDoNotSendAndEmailsTheUser()
        ' Ann has every field. Bob lacks a Name, so the default Sir is used. Cy lacks a City,
        ' whose Do not send default makes that recipient skipped.
        WriteCampaign(TextTemplate, "ann@x.org|Ann|Leeds", "bob@x.org||York", "cy@x.org|Cy|")

        SendCampaign(TextReport)

        Dim outbox = Messages("Outbox")
        Dim sent = Submitted(outbox)
        Assert.Equal({"ann@x.org", "bob@x.org", User()}, sent.Select(AddressOf Recipient))
        Assert.Equal({"Hello Ann", "Hello Sir", "Send Individually finished: " & TextReport}, sent.Select(Function(m) Field(m, "Subject")))
        Assert.Equal({"Dear Ann of Leeds", "Dear Sir of York"}, sent.Take(2).Select(Function(m) Field(m, "Body")))
        Assert.Contains("finished sending the campaign " & TextReport, Field(sent(2), "Body"))
        ' Cy's copy is still saved to the Outbox, only unsubmitted, and its body keeps the City
        ' placeholder unfilled.
        Dim skipped = outbox.Single(Function(m) Field(m, "Submitted") = "False")
        Assert.Equal("cy@x.org", Recipient(skipped))
        Assert.Contains("[Substitute: City", Field(skipped, "Body"))

        Dim lines = Report(TextReport)
        ' The header records the template's raw subject, not the report name; the report's third
        ' line is not checked.
        Assert.Equal({"*** Starting New Campaign ***", "Name: Hello [Substitute: Name, Default: ""Sir""]"}, lines.Take(2))
        Assert.Equal({"Successfully sent to ann@x.org", "Successfully sent to bob@x.org", "Skipped cy@x.org due to missing field", "Failed to send to cy@x.org"}, lines.Skip(3).Take(4))
        Assert.StartsWith("Finished at ", lines(7))
        Assert.Equal("Finishing email sent to " & User(), lines(8))
        Assert.Equal({"Completed", "-1"}, {Setting("SendState"), Setting("RecipientIndex")})
        Assert.StartsWith("Finished sending", Form.lblProgressValue.Text)
        ' No log setting is turned on here, so an empty log means nothing forced an entry into it.
        Assert.Empty(LogLines())
    End Sub

    <Fact>
    Public Sub ADoNotSendInTheSubjectAloneSkipsTheRecipient()
        ' Ann has no City, so the Do not send default appears only in the subject, and that alone
        ' is enough to skip her.
        WriteCampaign("<Subject>Hi [Substitute: City, Default: ""Do not send""]</Subject><Body>Dear [Substitute: Name, Default: ""Sir""]</Body>", "ann@x.org|Ann|")

        SendCampaign("Hi [Substitute City, Default Do not send]")

        Assert.Equal({User()}, Submitted(Messages("Outbox")).Select(AddressOf Recipient))
    End Sub

    <Theory>
    <InlineData(2, "HTMLBody", "&lt;p&gt;Dear [Substitute: Name, Default: &amp;quot;Sir&amp;quot;]&lt;/p&gt;", "<p>Dear Ann</p>")>
    <InlineData(3, "RTFBody", "{\rtf1 Dear [Substitute: Name, Default: ""Sir""]}", "{\rtf1 Dear Ann}")>
    Public Sub FillsTheBodyOfTheTemplatesFormat(ByVal format As Integer, ByVal body As String, ByVal template As String, ByVal expected As String)
        ' BodyFormat 2 fills HTMLBody and 3 fills RTFBody, leaving the plain Body empty. The HTML
        ' is escaped in the file, so its text carries &quot; as the quotes.
        WriteCampaign(String.Format("<Subject>Hi</Subject><BodyFormat>{0}</BodyFormat><{1}>{2}</{1}>", format, body, template), "ann@x.org|Ann|Leeds")

        SendCampaign("Hi")

        Dim copy = Submitted(Messages("Outbox"))(0)
        Assert.Equal(expected, Field(copy, body))
        Assert.Equal("", Field(copy, "Body"))
    End Sub

    <Theory>
    <InlineData("<AccountName>sales@x.org</AccountName>", "sales@x.org", "Sending account: sales@x.org")>
    <InlineData("", "", "Sending with default account: ")>
    Public Sub SendsFromTheTemplatesAccountOrTheDefaultOne(ByVal account As String, ByVal expected As String, ByVal logged As String)
        SaveSetting(AppTitle, "ElnetoSoftware", "LogFileWanted", "1")
        WriteCampaign(TextTemplate & account, "ann@x.org|Ann|Leeds")

        SendCampaign(TextReport)

        Assert.Equal(expected, Field(Submitted(Messages("Outbox"))(0), "AccountName"))
        ' Without an account in the template, AccountName stays empty and the log line ends with
        ' the user's address as the default account.
        Assert.Contains(LogLines(), Function(line) line.EndsWith(logged & If(expected = "", User(), "")))
    End Sub

    <Theory>
    <InlineData("0", 2)>
    <InlineData("1", 0)>
    Public Sub SendReceiveDeliversTheQueuedMessagesAfterTheNthSend(ByVal deleteSentItems As String, ByVal kept As Integer)
        ' Send/receive runs after every second send. Of three recipients, Ann's and Bob's copies
        ' leave the Outbox, so only Cy's and the finishing email stay.
        Setting("PerformSendReceiveWanted") = "1"
        Setting("PerformSendReceive") = "2"
        Setting("DeleteSentItems") = deleteSentItems
        WriteCampaign(TextTemplate, "ann@x.org|Ann|Leeds", "bob@x.org|Bob|York", "cy@x.org|Cy|Hull")

        SendCampaign(TextReport)

        Assert.Equal(kept, Messages("Sent Items").Count)
        Assert.Equal({"cy@x.org", User()}, Submitted(Messages("Outbox")).Select(AddressOf Recipient))
    End Sub

    <Fact>
    Public Sub ResumesAtTheStoredRecipientWithoutANewHeader()
        ' RecipientIndex is zero-based, so 1 resumes at Bob. No Starting New Campaign header is
        ' written, so Bob's line comes first.
        Setting("RecipientIndex") = "1"
        WriteCampaign(TextTemplate, "ann@x.org|Ann|Leeds", "bob@x.org|Bob|York", "cy@x.org|Cy|Hull")

        SendCampaign(TextReport)

        Assert.Equal({"bob@x.org", "cy@x.org", User()}, Submitted(Messages("Outbox")).Select(AddressOf Recipient))
        Assert.Equal("Successfully sent to bob@x.org", Report(TextReport)(0))
    End Sub

    <Theory>
    <InlineData("Hi [Substitute: Title, Default: ""Sir""]!", "Hi Sir!", False)>
    <InlineData("Hi [Substitute: Empty, Default: ""Sir""]!", "Hi Sir!", False)>
    <InlineData("Hi [Substitute: Empty, Default: ""Do not send""]!", "", True)>
    <InlineData("Hi [Substitute: Firm, Default: ""x""]", "Hi Dr & Co", False)>
    <InlineData("Hi [Substitute: Na*, Default: ""x""]", "Hi Ann", False)>
    <InlineData("Hi [<b>Substitute:</b> <i>Name</i>, Default: &quot;x&quot;]", "Hi Ann", False)>
    <InlineData("Please substitute [Substitute: Name, Default: ""x""]", "Please substitute Ann", False)>
    <InlineData("[Note] substitute [Substitute: Name, Default: ""x""]", "[Note] substitute Ann", False)>
    <InlineData("Hi [Substitute: Title, Default: &#8220;Sir&#8221;]", "Hi Sir", False)>
    <InlineData("Hi [Substitute: Title, Default: " & ChrW(8220) & "Sir" & ChrW(8221) & "]", "Hi Sir", False)>
    Public Sub MyReplaceFillsEachPlaceholderByItsRules(ByVal text As String, ByVal expected As String, ByVal doNotSend As Boolean)
        Dim doc As New XmlDocument()
        ' Empty holds a single space yet counts as empty. Firm's CDATA[...] wrapper and escaped
        ' ampersand come out as Dr & Co. The cases show that a key ending in * matches by prefix,
        ' tags inside a placeholder are ignored, curly quotes work literal or as entities, and
        ' text outside a placeholder is left alone.
        doc.LoadXml("<r address=""a@x.org""><f key=""Name"">Ann</f><f key=""Empty""> </f><f key=""Firm"">CDATA[Dr &amp; Co]</f></r>")

        Assert.Equal(expected, MyReplace(text, doc.DocumentElement.ChildNodes, True))
        ' MyReplace signals a Do not send default through the shared m_doNotSend; only that case
        ' returns an empty string.
        Assert.Equal(doNotSend, m_doNotSend)
    End Sub
End Class
