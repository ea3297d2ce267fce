' Stand-in for the Redemption library, which no package registry serves here: a plain model of
' Outlook's message store (MAPI) with only the members that the program calls. Each profile is a
' folder under the user's local application data folder ("MAPI Profiles\<profile>"), holding an
' Outbox and a Sent Items folder and accounts.txt, its mail accounts one name a line. Each message is
' one small XML file: an element per property and a Recipient element per recipient.
Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderOutbox = 4
    End Enum

    Public Enum rdoMailRecipientType
        olTo = 1
    End Enum

    Public Enum rdoAccountCategory
        acMail = 2
    End Enum

    ''' <summary>
    ''' A logon to one profile's store. CreateObject finds it by its ProgId.
    ''' </summary>
    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        ''' <summary>
        ''' The folder of the profile logged on to last, the one that MAPIUtils delivers from.
        ''' </summary>
        Friend Shared LoggedOnFolder As String

        Private m_folder As String

        Public ReadOnly Property ProfileName As String

        ''' <summary>
        ''' With no profile name, logs on to the default profile, "Outlook". A new profile gets its
        ''' folders and one mail account named like an address from the user and machine names.
        ''' </summary>
        Public Sub Logon(Optional ByVal ProfileName As String = "")
            _ProfileName = If(ProfileName = "", "Outlook", ProfileName)
            m_folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MAPI Profiles", _ProfileName)
            Directory.CreateDirectory(Path.Combine(m_folder, "Outbox"))
            Directory.CreateDirectory(Path.Combine(m_folder, "Sent Items"))
            If Not File.Exists(AccountsFile) Then
                File.WriteAllText(AccountsFile, Environment.UserName & "@" & Environment.MachineName & vbLf)
            End If
            LoggedOnFolder = m_folder
        End Sub

        Private ReadOnly Property AccountsFile As String
            Get
                Return Path.Combine(m_folder, "accounts.txt")
            End Get
        End Property

        Public ReadOnly Property Accounts As RDOAccounts
            Get
                Return New RDOAccounts(File.ReadAllLines(AccountsFile).Where(Function(line) line.Trim() <> "").ToArray())
            End Get
        End Property

        ''' <summary>
        ''' The user of the profile, whose address is the profile's first mail account.
        ''' </summary>
        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Return New RDOAddressEntry(Accounts.GetOrder(rdoAccountCategory.acMail).Item(1).Name)
            End Get
        End Property

        ''' <summary>
        ''' Reads a message file, such as a template, from any path.
        ''' </summary>
        Public Function GetMessageFromMsgFile(ByVal FileName As String) As RDOMail
            Return RDOMail.FromFile(FileName)
        End Function

        Public Function GetDefaultFolder(ByVal FolderType As rdoDefaultFolders) As RDOFolder
            If FolderType <> rdoDefaultFolders.olFolderOutbox Then Throw New ArgumentException("No such default folder: " & FolderType)
            Return New RDOFolder(Path.Combine(m_folder, "Outbox"))
        End Function
    End Class

    ''' <summary>
    ''' CreateObject finds it by its ProgId.
    ''' </summary>
    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>
        ''' The send/receive: every message submitted in the logged-on profile's Outbox goes to Sent
        ''' Items, or is deleted when DeleteAfterSubmit is set. Messages only saved stay.
        ''' </summary>
        Public Sub DeliverNow(Optional ByVal Flags As Integer = 0, Optional ByVal ParentWndHandle As Integer = 0)
            For Each fileName In Directory.GetFiles(Path.Combine(RDOSession.LoggedOnFolder, "Outbox"), "*.xml")
                Dim mail = RDOMail.FromFile(fileName)
                If mail.Submitted Then
                    If mail.DeleteAfterSubmit Then
                        File.Delete(fileName)
                    Else
                        File.Move(fileName, Path.Combine(RDOSession.LoggedOnFolder, "Sent Items", Path.GetFileName(fileName)))
                    End If
                End If
            Next
        End Sub
    End Class

    Public Class RDOFolder
        Public ReadOnly Property Items As RDOItems

        Friend Sub New(ByVal folder As String)
            Items = New RDOItems(folder)
        End Sub
    End Class

    Public Class RDOItems
        Private ReadOnly m_folder As String

        Friend Sub New(ByVal folder As String)
            m_folder = folder
        End Sub

        ''' <summary>
        ''' A new message of the class given, written into the folder when it is saved.
        ''' </summary>
        Public Function Add(ByVal Type As Object) As RDOMail
            Return New RDOMail(Path.Combine(m_folder, Guid.NewGuid().ToString("N") & ".xml")) With {.MessageClass = CStr(Type)}
        End Function
    End Class

    Public Class RDOMail
        ''' <summary>
        ''' The properties kept in the message file, each as an element of its name.
        ''' </summary>
        Private Shared ReadOnly StoredProperties As Reflection.PropertyInfo() = Array.ConvertAll(
            {"MessageClass", "Subject", "Body", "HTMLBody", "RTFBody", "BodyFormat", "AccountName", "SendAsICal", "DeleteAfterSubmit", "Submitted"},
            Function(name) GetType(RDOMail).GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic))

        Private ReadOnly m_fileName As String

        Public Property MessageClass As String = "IPM.Note"
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property RTFBody As String = ""
        ''' <summary>
        ''' 1 plain text, 2 HTML, 3 RTF.
        ''' </summary>
        Public Property BodyFormat As Integer = 1
        Public Property SendAsICal As Boolean
        Public Property DeleteAfterSubmit As Boolean
        Public ReadOnly Property Recipients As New RDORecipients
        Friend Property AccountName As String = ""
        ''' <summary>
        ''' Set by Send: the message waits in the Outbox for the next send/receive.
        ''' </summary>
        Friend Property Submitted As Boolean

        Friend Sub New(ByVal fileName As String)
            m_fileName = fileName
        End Sub

        ''' <summary>
        ''' Nothing when the message names no account, so the profile's default account sends it.
        ''' </summary>
        Public Property Account As RDOAccount
            Get
                Return If(AccountName = "", Nothing, New RDOAccount(AccountName))
            End Get
            Set(ByVal value As RDOAccount)
                AccountName = If(value Is Nothing, "", value.Name)
            End Set
        End Property

        Friend Shared Function FromFile(ByVal fileName As String) As RDOMail
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            Dim mail As New RDOMail(fileName)
            For Each element As XmlElement In doc.DocumentElement.SelectNodes("*")
                If element.Name = "Recipient" Then
                    mail.Recipients.AddEx(element.GetAttribute("Name"), element.GetAttribute("Address"), element.GetAttribute("AddressType"), CInt(element.GetAttribute("Type")))
                Else
                    Dim stored = Array.Find(StoredProperties, Function(p) p.Name = element.Name)
                    If stored Is Nothing Then Throw New FormatException("Unknown message property " & element.Name & " in " & fileName)
                    stored.SetValue(mail, Convert.ChangeType(element.InnerText, stored.PropertyType))
                End If
            Next
            Return mail
        End Function

        ''' <summary>
        ''' Copies every property and the recipients onto the target message.
        ''' </summary>
        Public Sub CopyTo(ByVal DestObj As Object)
            Dim target = CType(DestObj, RDOMail)
            For Each stored In StoredProperties
                stored.SetValue(target, stored.GetValue(Me))
            Next
            target.Recipients.Clear()
            For Each recipient In Recipients.List
                target.Recipients.List.Add(recipient)
            Next
        End Sub

        Public Sub Save()
            Dim doc As New XmlDocument()
            Dim message = doc.AppendChild(doc.CreateElement("message"))
            For Each stored In StoredProperties
                Dim value = Convert.ToString(stored.GetValue(Me))
                Dim element = message.AppendChild(doc.CreateElement(stored.Name))
                If value <> "" Then element.InnerText = value
            Next
            For Each recipient In Recipients.List
                Dim element = CType(message.AppendChild(doc.CreateElement("Recipient")), XmlElement)
                element.SetAttribute("Name", recipient.Name)
                element.SetAttribute("Address", recipient.Address)
                element.SetAttribute("AddressType", recipient.AddressType)
                element.SetAttribute("Type", CStr(CInt(recipient.Type)))
            Next
            doc.Save(m_fileName)
        End Sub

        ''' <summary>
        ''' Submits the message: it stays queued in the Outbox until a send/receive delivers it.
        ''' </summary>
        Public Sub Send()
            Submitted = True
            Save()
        End Sub
    End Class

    Public Class RDORecipients
        Friend ReadOnly List As New List(Of RDORecipient)

        Public Sub Clear()
            List.Clear()
        End Sub

        Public Function AddEx(ByVal Name As String, ByVal Address As String, ByVal AddressType As String, ByVal Type As rdoMailRecipientType) As RDORecipient
            Dim recipient As New RDORecipient With {.Name = Name, .Address = Address, .AddressType = AddressType, .Type = Type}
            List.Add(recipient)
            Return recipient
        End Function
    End Class

    Public Class RDORecipient
        Friend Name As String
        Friend Address As String
        Friend AddressType As String
        Friend Type As rdoMailRecipientType
    End Class

    Public Class RDOAccounts
        Private ReadOnly m_names As String()

        Friend Sub New(ByVal names As String())
            m_names = names
        End Sub

        ''' <summary>
        ''' Every account of the stand-in is a mail account.
        ''' </summary>
        Public Function GetOrder(ByVal Category As rdoAccountCategory) As RDOAccountOrderList
            Return New RDOAccountOrderList(m_names)
        End Function
    End Class

    Public Class RDOAccountOrderList
        Private ReadOnly m_names As String()

        Friend Sub New(ByVal names As String())
            m_names = names
        End Sub

        ''' <summary>
        ''' The index is 1-based.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As RDOAccount
            Get
                Return New RDOAccount(m_names(Index - 1))
            End Get
        End Property
    End Class

    Public Class RDOAccount
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class RDOAddressEntry
        Public ReadOnly Property Address As String

        Friend Sub New(ByVal address As String)
            Me.Address = address
        End Sub
    End Class

End Namespace
