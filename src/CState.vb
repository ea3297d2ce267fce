Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Xml
Imports Redemption

Friend Class CState

    ' 
    ' This represents an email campaign in progress.  An instance of this will be created each time the
    ' email of a campaign is sent to a message recipient.
    '
    Private m_myRDOSession As RDOSession
    Private m_myOriginalRDOMail As Object
    Private m_myRDOOutboxFolder As RDOFolder
    Private m_itemMessageClass As String
    Private m_recipientsList As XmlNodeList
    Private m_emailFormat As String
    Private m_reportName As String
    Private m_utils As MAPIUtils

    '*************************************************
    Private Sub Class_Terminate()
        m_recipientsList = Nothing
        m_myRDOOutboxFolder = Nothing
        m_myOriginalRDOMail = Nothing
        m_myRDOSession = Nothing
        m_utils = Nothing
    End Sub

    '*************************************************
    ' Public properties
    '*************************************************
    Public ReadOnly Property myRDOSession() As RDOSession
        Get
            Return m_myRDOSession
        End Get
    End Property

    Public ReadOnly Property myOriginalRDOMail() As Object
        Get
            Return m_myOriginalRDOMail
        End Get
    End Property

    ' itemMessageClass indicates type of MAPI item being displayed
    Public ReadOnly Property itemMessageClass() As String
        Get
            Return m_itemMessageClass
        End Get
    End Property

    Public ReadOnly Property myRDOOutboxFolder() As RDOFolder
        Get
            Return m_myRDOOutboxFolder
        End Get
    End Property

    Public ReadOnly Property recipientsList() As XmlNodeList
        Get
            Return m_recipientsList
        End Get
    End Property

    Public ReadOnly Property emailFormat() As String
        Get
            Return m_emailFormat
        End Get
    End Property

    Public ReadOnly Property reportName() As String
        Get
            Return m_reportName
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as reportName, the template subject made file-name safe.
    ''' </summary>
    Public ReadOnly Property campaignName() As String
        Get
            Return m_reportName
        End Get
    End Property

    ' Stored in user settings
    Public ReadOnly Property DisplayFirstMessage() As Integer
        Get
            DisplayFirstMessage = GetSetting(m_appTitle, "SendIndividually", "DisplayFirstMessage", 1)
        End Get
    End Property

    Public ReadOnly Property SendMessageEveryNSeconds() As Integer
        Get
            SendMessageEveryNSeconds = GetSetting(m_appTitle, "SendIndividually", "SendMessageEveryNSeconds", 0)
        End Get
    End Property

    Public ReadOnly Property RecipientIndex() As Integer
        Get
            RecipientIndex = GetSetting(m_appTitle, "SendIndividually", "RecipientIndex", 0)
        End Get
    End Property

    Public ReadOnly Property SendState() As String
        Get
            SendState = GetSetting(m_appTitle, "SendIndividually", "SendState", "Idle")
        End Get
    End Property

    Public ReadOnly Property PerformSendReceiveWanted() As Integer
        Get
            PerformSendReceiveWanted = GetSetting(m_appTitle, "SendIndividually", "PerformSendReceiveWanted", 0)
        End Get
    End Property

    Public ReadOnly Property PerformSendReceiveAt() As Integer
        Get
            ' The stored key is "PerformSendReceive", which differs from the property name.
            PerformSendReceiveAt = GetSetting(m_appTitle, "SendIndividually", "PerformSendReceive", 0)
        End Get
    End Property

    Public ReadOnly Property EmailWhenFinished() As Integer
        Get
            EmailWhenFinished = GetSetting(m_appTitle, "SendIndividually", "EmailWhenFinished", 1)
        End Get
    End Property

    Public ReadOnly Property Utils() As MAPIUtils
        Get
            Return m_utils
        End Get
    End Property

    '*************************************************
    ' Public methods
    '*************************************************

    Public Function Initialize() As Boolean
        On Error GoTo ERROR_HANDLER

        Dim lineNumber As Integer

        ' Set the initialized state to False initially
        Initialize = False

        ' lineNumber values are step markers for the error message, not source line numbers.
        lineNumber = 6
        ' Create a new RDO Session object
        If m_myRDOSession Is Nothing Then
            lineNumber = 7
            m_myRDOSession = CreateObject("SSOutlook.SSRDOSession")
            lineNumber = 8
            Dim currentProfile As String
            ' Read under a fixed application name, because m_appTitle depends on the session
            ' and is not known yet.
            currentProfile = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "")
            Dim profile As String
            ' "ElnetoSoftware - Work" becomes "Work". An empty result logs on with no
            ' profile name.
            profile = Replace(currentProfile, "ElnetoSoftware - ", "", 1, -1)
            If profile <> "" Then
                m_myRDOSession.Logon(profile)
            Else
                m_myRDOSession.Logon()
            End If
        End If

        lineNumber = 10
        ' A profile named "Work" gives "ElnetoSoftware - Work", so all later settings are
        ' kept per profile. This must come after logon.
        m_appTitle = "ElnetoSoftware - " & m_myRDOSession.ProfileName

        lineNumber = 12
        m_utils = CreateObject("SSOutlook.SSMAPIUtils")

        Initialize = True

        Exit Function

ERROR_HANDLER:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".CState.Initialize")
    End Function

    ''' <summary>
    ''' Only the template message is checked, so a loaded state can still have no recipient
    ''' list.
    ''' </summary>
    Public Function IsLoaded() As Boolean
        Dim result = False

        ' The test used should be what it takes to create the state.  So,
        ' any later program changes need to also modify this check set.

        If m_myOriginalRDOMail IsNot Nothing Then
            result = True
        End If

        Return result

    End Function

    ''' <summary>
    ''' Requires a successful Initialize. Returns False on any error, including a missing or
    ''' malformed data file.
    ''' </summary>
    Public Function Load() As Boolean

        On Error GoTo ERROR_HANDLER

        ' Set the loaded state to False to start with
        Load = False

        Dim dataFilePathName As String
        Dim convertedFilePathName As String
        Dim lineNumber As Integer
        lineNumber = 8

        dataFilePathName = GetSetting(m_appTitle, "SendIndividually", "DataFilePath", "")

        ' The template sits beside the data file with the same name. "C:\Data\Spring.xml"
        ' becomes "C:\Data\Spring.oft"; only the file's extension changes.
        convertedFilePathName = Path.ChangeExtension(dataFilePathName, ".oft")

        Dim messageListElement As XmlNode
        Dim attrNode As XmlNode
        Dim nodeList As XmlNodeList
        Dim success As Boolean

        lineNumber = 10
        success = True
        Dim doc = New XmlDocument()
        doc.Load(dataFilePathName)
        If success Then
            ' Get the list of message objects that are related to this campaign.
            nodeList = doc.GetElementsByTagName("campaign")
            If nodeList IsNot Nothing Then
                If nodeList.Count <> 0 Then
                    ' Only the first campaign element is used, and it must carry a
                    ' MessageClass attribute or the error handler runs. If there is no
                    ' campaign element, the recipient list is left as it was.
                    attrNode = nodeList.Item(0).Attributes.GetNamedItem("MessageClass")
                    m_itemMessageClass = attrNode.Value
                    messageListElement = nodeList.Item(0)
                    ' Every child node of the campaign counts as a recipient entry.
                    m_recipientsList = messageListElement.ChildNodes
                    messageListElement = Nothing
                End If
            End If
            nodeList = Nothing
        Else
            YSUtil_MsgBox("Error occurred.  Failed to load xml file at " & dataFilePathName, MsgBoxStyle.OkOnly, "SendIndividually.CState.Load")
        End If
        doc = Nothing

        lineNumber = 12

        m_myOriginalRDOMail = m_myRDOSession.GetMessageFromMsgFile(convertedFilePathName)

        WriteToLog("State.Load", "TypeName(m_myOriginalRDOMail): " & TypeName(m_myOriginalRDOMail))
        WriteToLog("State.Load", "m_myOriginalRDOMail.MessageClass: " & m_myOriginalRDOMail.MessageClass)
        WriteToLog("State.Load", "m_myOriginalRDOMail.Subject: " & m_myOriginalRDOMail.Subject)

        lineNumber = 14

        ' Store the reportname
        m_reportName = MakeValidFileName(CStr(m_myOriginalRDOMail.Subject))

        lineNumber = 16

        ' Compute a formatting string for our message creation
        If m_myOriginalRDOMail.BodyFormat = 1 Then
            m_emailFormat = "TEXT"
        ElseIf m_myOriginalRDOMail.BodyFormat = 2 Then
            m_emailFormat = "HTML"
        ElseIf m_myOriginalRDOMail.BodyFormat = 3 Then
            m_emailFormat = "RTF"
        End If

        lineNumber = 18

        ' Removes any recipients stored in the template, so the loaded message holds none.
        m_myOriginalRDOMail.Recipients.Clear()

        lineNumber = 20

        ' Get the object for the default outbox
        m_myRDOOutboxFolder = m_myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)

        ' If we got to here then everything worked and we have loaded the state
        Load = True

        Exit Function

ERROR_HANDLER:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".State.Load")
    End Function

    Public Function Save() As Boolean
        On Error GoTo ERROR_HANDLER

        Dim lineNumber As Integer

        ' Initialize this in case we crash out
        Save = False

        ' If we got to here then everything worked and we have saved the state
        Save = True

        Exit Function

ERROR_HANDLER:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".State.Save")
    End Function

End Class
