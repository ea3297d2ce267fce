' Sends a mail campaign one recipient per timer tick. SetApplicationTimer arms a one-shot
' System.Timers.Timer, and its Elapsed handler calls TimerOccurred. TimerOccurred loads the shared
' CState on first use, checks for cancel or pause, and sends to the recipient at RecipientIndex
' through SendToOneRecipient and PrepareAndSend. It then either saves the next index and re-arms
' the timer, or records completion in the settings. Progress is shared through the module fields
' and through settings stored under m_appTitle. Report lines are appended to a text file named by
' the state's reportName and are also written to the log.
Imports System.IO
Imports Microsoft.Office.Interop.Outlook

Module RefreshTimer
    ''' <summary>
    ''' WithEvents lets the Handles clause on m_timer_Elapsed follow whichever timer this field
    ''' holds, and SetApplicationTimer replaces the timer on every call.
    ''' </summary>
    Private WithEvents m_timer As System.Timers.Timer
    ''' <summary>
    ''' Created by TimerOccurred when Nothing and kept across ticks; closing the form does not set
    ''' this field back to Nothing.
    ''' </summary>
    Friend m_frmMain As frmMain
    Friend m_state As CState
    Friend m_appTitle As String
    ''' <summary>
    ''' Counts messages sent since the last completed campaign. Because PrepareAndSend tests for
    ''' equality, PerformSendReceiveAt = 5 gives one send/receive, after the fifth send only, until
    ''' completion resets the count to 0.
    ''' </summary>
    Private m_performSendReceiveIndex As Integer

    ''' <summary>
    ''' refreshFrequency is in milliseconds, so TimerOccurred passes 30 seconds as 30000. With no
    ''' SynchronizingObject set, Elapsed is raised on a thread-pool thread.
    ''' </summary>
    Public Function SetApplicationTimer(ByRef refreshFrequency As Integer) As Boolean
        Const procName As String = "RefreshTimer.StartTimer"
        Const beginMsg As String = "Timer starting..."

        WriteToLog(procName, beginMsg)

        ' Each call creates a new timer that ticks once. A frequency of 0, no delay, ticks after
        ' 1 ms, which is too soon for the handler to stop a repeating timer before its next tick.
        m_timer = New System.Timers.Timer
        m_timer.AutoReset = False
        ' Interval must be positive, so a negative value is clamped to 1 ms as well, while 2000
        ' stays 2000.
        m_timer.Interval = Math.Max(1, refreshFrequency)
        m_timer.Start()
    End Function

    ''' <summary>
    ''' When no timer has been created yet, this only returns True.
    ''' </summary>
    Public Function KillApplicationTimer() As Boolean
        Const procName As String = "RefreshTimer.KillTimer"
        Const stopMsg As String = "Timer stopped"

        If m_timer IsNot Nothing Then
            m_timer.Stop()

            WriteToLog(procName, stopMsg)
        End If

        Return True
    End Function

    'Define a handler for the Elapsed event.
    Private Sub m_timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_timer.Elapsed
        ' AutoReset is False, so this runs once per SetApplicationTimer call, and another tick
        ' happens only if TimerOccurred re-arms the timer.
        TimerOccurred()
    End Sub

    ''' <summary>
    ''' One campaign step. The index variable marks the last checkpoint reached, and the error
    ''' handler shows this value after the word "line" to identify the stage that failed.
    ''' </summary>
    Public Sub TimerOccurred()
        Const procName As String = "RefreshTimer.TimerOccurred"
        Dim sendCompleted As Boolean
        Dim index As Integer
        Dim recipientNode As Xml.XmlNode
        Dim stateReady As Boolean
        On Error GoTo errHandler

        index = 2

        'Kill the timer
        KillApplicationTimer()

        If m_frmMain Is Nothing Then
            m_frmMain = New frmMain
            m_frmMain.Show()
        End If

        index = 4
        If m_state Is Nothing Then
            m_state = New CState
            ' Load runs only when Initialize succeeds. A failed Initialize or Load closes the
            ' form and ends the tick.
            stateReady = m_state.Initialize
            If stateReady Then
                stateReady = m_state.Load()
            End If
            If stateReady = False Then
                m_frmMain.Close()
                Return
            End If
        Else
            index = 6
            ' An existing state that is not loaded gets Load again but not Initialize.
            If m_state.IsLoaded = False Then
                stateReady = m_state.Load()
                If stateReady = False Then
                    m_frmMain.Close()
                    Return
                End If
            End If
        End If

        index = 8
        ' Cancelled closes the form and returns without re-arming the timer, so no further ticks
        ' are scheduled from here.
        If m_state.SendState = "Cancelled" Then
            WriteToReport("Cancellation requested by user, exiting")
            m_frmMain.Close()
            Return
        End If

        index = 10
        ' Paused keeps the form open, does not re-arm the timer and saves no new index, so sending
        ' continues only when something calls SetApplicationTimer or TimerOccurred again.
        If m_state.SendState = "Paused" Then
            WriteToReport("Pause requested by user, exiting")
            Return
        End If

        index = 12
        ' Index 0 is the first recipient, so the campaign header is written once, before the first
        ' send.
        If m_state.RecipientIndex = 0 Then
            WriteToReport("*** Starting New Campaign ***")
            WriteToReport("Name: " & m_state.myOriginalRDOMail.Subject)
            WriteToReport("Date: " & Now)
        End If

        index = 14
        ' The second argument never equals the third for the first recipient. For 10 recipients
        ' the call is (0, 9, index), which reaches 9 on the last one. One recipient would give 0,
        ' so 2 is used instead. An empty list uses index + 1.
        If m_state.RecipientIndex >= 0 Then
            If Not m_state.recipientsList Is Nothing Then
                If m_state.recipientsList.Count = 0 Then
                    m_frmMain.UpdateProgressBar(0, m_state.RecipientIndex + 1, m_state.RecipientIndex)
                ElseIf m_state.recipientsList.Count = 1 Then
                    m_frmMain.UpdateProgressBar(0, 2, m_state.RecipientIndex)
                Else
                    m_frmMain.UpdateProgressBar(0, m_state.recipientsList.Count - 1, m_state.RecipientIndex)
                End If
            End If

            m_frmMain.UpdateCampaignName(m_state.campaignName)
        End If

        sendCompleted = False

        ' An empty list finishes the campaign at once without any send.
        If m_state.recipientsList.Count = 0 Then
            WriteToReport("No recipients specified")
            sendCompleted = True
        Else
            index = 16
            ' XmlNodeList.Item is zero-based, so RecipientIndex runs from 0 to Count - 1.
            recipientNode = m_state.recipientsList.Item(m_state.RecipientIndex)
            SendToOneRecipient(recipientNode)

            'This is a copy of the node, so release the memory associated
            recipientNode = Nothing
        End If

        index = 19
        ' With 5 recipients, index 4 completes the campaign. Otherwise, or when the send was
        ' cancelled, the else branch saves index + 1 and re-arms the timer, and a cancelled run
        ' stops at the next tick's check.
        If m_state.SendState <> "Cancelled" Then
            'If at last position, we're done
            If m_state.RecipientIndex = (m_state.recipientsList.Count - 1) Then
                sendCompleted = True
            End If
        End If

        index = 19
        If sendCompleted Then
            WriteToReport("Finished at " & Now)
            WriteToLog("Timer", "Finished campaign")

            ' RecipientIndex -1 together with SendState Completed records the finished campaign in
            ' the settings.
            SaveSetting(m_appTitle, "SendIndividually", "RecipientIndex", -1)
            SaveSetting(m_appTitle, "SendIndividually", "SendState", "Completed")

            m_frmMain.UpdateState("", "Finished sending at " & Now, -1, False, False, False)
            m_performSendReceiveIndex = 0

            If m_state.EmailWhenFinished Then
                SendFinishingEmail()
            End If
        Else
            ' Saves the position to continue from. Index 2 saves 3.
            SaveSetting(m_appTitle, "SendIndividually", "RecipientIndex", m_state.RecipientIndex + 1)

            WriteToLog("Timer", "Delaying " & m_state.SendMessageEveryNSeconds & " seconds")
            ' SendMessageEveryNSeconds = 30 arms a one-shot timer of 30000 ms, and 0 arms it at
            ' the 1 ms minimum.
            SetApplicationTimer(m_state.SendMessageEveryNSeconds * 1000)
        End If


        Return

' The handler shows a message and ends the tick without re-arming the timer, so the campaign halts
' at this recipient.
errHandler:
        Const msg As String = "Error occurred at line "
        YSUtil_MsgBox(msg & index & ".  Reason: " & Err().Description(), , My.Application.Info.AssemblyName & ".Timer")
    End Sub

    ''' <summary>
    ''' Builds one Outbox copy of the campaign item for this recipient. It copies the original,
    ''' carries over the HTML body and account, addresses the copy to the node's address attribute,
    ''' and applies MyReplace with the node's children to the subject and body. It then sends
    ''' through PrepareAndSend unless m_doNotSend is set. The error handler leaves the default False
    ''' as the result.
    ''' </summary>
    Private Function SendToOneRecipient(ByRef recipient As Xml.XmlNode) As Boolean
        Const procName As String = "SendToOneRecipient"
        Dim index As Integer
        Dim newEmailAddress As String
        Dim temp As String
        Dim newSubject As String
        Dim myRDOMailCopy As Object
        Dim myOriginalRDOMail As Redemption.RDOMail
        Dim myRDORecipient As Redemption.RDORecipient
        Dim isOK As Boolean
        Dim myNodeList As Xml.XmlNodeList
        Dim includeAllRecipients As Integer

        On Error GoTo errHandler

        index = 2
        'Get the item to inherit the properties from, and then create a new item
        myRDOMailCopy = m_state.myRDOOutboxFolder.Items.Add(m_state.itemMessageClass)

        index = 4
        myOriginalRDOMail = TryCast(m_state.myOriginalRDOMail, Redemption.RDOMail)
        If myOriginalRDOMail Is Nothing Then
            WriteToLog(procName, "Warning: Failed to cast RDOMail item")
        End If

        myOriginalRDOMail.CopyTo(myRDOMailCopy)
        myOriginalRDOMail = Nothing

        WriteToLog(procName, "Successfully cast RDOMail item")

        ' Saving here means the logged MessageClass and Subject, and the appointment test below,
        ' read the copy after CopyTo has filled it.
        myRDOMailCopy.Save()

        'Primarily used for debugging
        WriteToLog("PrepareAndSend", "TypeName(myRDOMailCopy): " & TypeName(myRDOMailCopy))
        WriteToLog("PrepareAndSend", "myRDOMailCopy.MessageClass: " & myRDOMailCopy.MessageClass)
        WriteToLog("PrepareAndSend", "myRDOMailCopy.Subject: " & myRDOMailCopy.Subject)

        If myRDOMailCopy.MessageClass = "IPM.Appointment" Then
            index = 6
            myRDOMailCopy.SendAsICal = False
        End If

        index = 8
        If m_state.emailFormat = "HTML" Then
            ' In HTML mode the body is taken straight from the original, and placeholders are
            ' replaced in it further down.
            myRDOMailCopy.HTMLBody = m_state.myOriginalRDOMail.HTMLBody
        End If

        ' Checkpoint values here only label the stage in the error message, so their order carries
        ' no meaning.
        index = 320
        If Not m_state.myOriginalRDOMail.Account Is Nothing Then
            'The account is specified at the scheduled event level in the calendar. Copy the account here
            'in order not to use the first account in the list at send time.
            index = 322

            WriteToLog(procName, "Original account: " & m_state.myOriginalRDOMail.Account.Name)

            index = 324
            ' Logs the account the new item got when it was created, before the original's account
            ' replaces it.
            WriteToLog(procName, "Sending account: " & myRDOMailCopy.Account.Name)

            index = 326
            myRDOMailCopy.Account = m_state.myOriginalRDOMail.Account
        Else
            index = 328
            ' Without an account on the original, the copy keeps the account it was created with,
            ' and the default name is looked up only for the log.
            temp = FetchDefaultAccountName(m_state.myRDOSession)
            WriteToLog(procName, "Sending with default account: " & temp)
        End If

        index = 34
        ' Trimming makes an address of only spaces count as blank, so that recipient is logged and
        ' skipped instead of sent.
        newEmailAddress = Trim(recipient.Attributes.GetNamedItem("address").InnerText)
        If newEmailAddress <> "" Then
            'Set the recipient
            myRDORecipient = myRDOMailCopy.Recipients.AddEx(newEmailAddress, newEmailAddress, "SMTP", Redemption.rdoMailRecipientType.olTo)
            m_frmMain.UpdateEmailAddress(newEmailAddress)

            myNodeList = recipient.ChildNodes

            index = 40
            ' The first-line subject is passed with True, as plain text is further down, while
            ' HTML and RTF bodies are passed with False. An empty result keeps the current text.
            newSubject = MyReplace(myRDOMailCopy.Subject, myNodeList, True)
            If newSubject <> "" Then
                myRDOMailCopy.Subject = newSubject
            End If

            index = 44
            If m_doNotSend Then
                ' The subject already asked not to send, so the body is left as it is.
            ElseIf m_state.emailFormat = "HTML" Then
                temp = MyReplace(myRDOMailCopy.HTMLBody, myNodeList, False)
                If temp <> "" Then
                    myRDOMailCopy.HTMLBody = temp
                End If
            ElseIf m_state.emailFormat = "RTF" Then
                temp = MyReplace(myRDOMailCopy.RTFBody, myNodeList, False)
                If temp <> "" Then
                    myRDOMailCopy.RTFBody = temp
                End If
            ElseIf m_state.emailFormat = "TEXT" Then
                temp = MyReplace(myRDOMailCopy.Body, myNodeList, True)
                If temp <> "" Then
                    myRDOMailCopy.Body = temp
                    WriteToLog(procName, "New Plain Text Body: " & vbCrLf & myRDOMailCopy.Body)
                End If
            End If

            index = 46

            ' Saved before the send decision, so the replaced fields and recipient are stored even
            ' when the message is skipped.
            myRDOMailCopy.Save()

            'Prepare and send
            If m_doNotSend Then
                WriteToReport("Skipped " & newEmailAddress & " due to missing field")
                isOK = False
            Else
                index = 48
                isOK = PrepareAndSend(myRDOMailCopy)
            End If

            If isOK Then
                WriteToReport("Successfully sent to " & newEmailAddress)
            Else
                ' A failed or skipped send is reported only when IncludeAllRecipientsInReport is
                ' nonzero, which is the default of 1. A skip for a missing field has already been
                ' reported just above.
                includeAllRecipients = GetSetting(m_appTitle, "SendIndividually", "IncludeAllRecipientsInReport", 1)
                If includeAllRecipients Then
                    WriteToReport("Failed to send to " & newEmailAddress)
                End If
            End If
        Else
            WriteToLog("SendToOneRecipient", "Warning: Skipped blank email address at index " & CStr(m_state.RecipientIndex))
        End If

        ' Returns True even when the send failed or was skipped, and TimerOccurred does not read
        ' the result.
        Return True

errHandler:
        Const msg As String = "Error occurred at line "
        YSUtil_MsgBox(msg & index & ".  Reason: " & Err().Description, , My.Application.Info.AssemblyName & ".SendToOneRecipient")
    End Function

    ''' <summary>
    ''' Returns True only when Send and the optional send/receive finish without error. A
    ''' cancellation or an error keeps the False set first.
    ''' </summary>
    Private Function PrepareAndSend(ByRef myRDOMailCopy As Object) As Boolean
        On Error GoTo errHandler

        PrepareAndSend = False

        If m_state.SendState = "Cancelled" Then
            WriteToReport("User cancelled")
            Exit Function
        End If

        'Prepare and send
        Dim deleteSentItemMessage As Integer
        ' DeleteSentItems defaults to 0, which keeps sent copies. Any nonzero value sets
        ' DeleteAfterSubmit on this copy before Send.
        deleteSentItemMessage = GetSetting(m_appTitle, "SendIndividually", "DeleteSentItems", 0)
        If deleteSentItemMessage Then
            myRDOMailCopy.DeleteAfterSubmit = True
        End If

        myRDOMailCopy.Send()

        If m_state.PerformSendReceiveWanted Then
            m_performSendReceiveIndex = m_performSendReceiveIndex + 1
            If m_state.PerformSendReceiveAt = m_performSendReceiveIndex Then
                DoSendReceive()
            End If
        End If

        PrepareAndSend = True

        Exit Function

errHandler:
        Const msg As String = "Error occurred.  Reason: "
        YSUtil_MsgBox(msg & Err().Description, , My.Application.Info.AssemblyName & ".PrepareAndSend")
    End Function

    ''' <summary>
    ''' Sends the person running the campaign, the session's current user, one plain-text message
    ''' through the Outbox saying that sending finished and when.
    ''' </summary>
    Private Sub SendFinishingEmail()
        Const procName As String = "SendFinishingEmail"
        Dim index As Integer
        Dim myRDOMail As Object
        Dim userAddress As String

        On Error GoTo errHandler

        index = 2
        myRDOMail = m_state.myRDOOutboxFolder.Items.Add("IPM.Note")

        index = 4
        userAddress = m_state.myRDOSession.CurrentUser.Address
        myRDOMail.Recipients.AddEx(userAddress, userAddress, "SMTP", Redemption.rdoMailRecipientType.olTo)

        index = 6
        myRDOMail.BodyFormat = 1
        myRDOMail.Subject = m_friendlyName & " finished: " & m_state.campaignName
        myRDOMail.Body = m_friendlyName & " finished sending the campaign " & m_state.campaignName & " at " & Now & "."

        index = 8
        myRDOMail.Send()
        myRDOMail = Nothing

        WriteToLog(procName, "Finishing email sent to " & userAddress)
        WriteToReport("Finishing email sent to " & userAddress)

        Exit Sub

errHandler:
        Const msg As String = "Error occurred at line "
        YSUtil_MsgBox(msg & index & ".  Reason: " & Err().Description, , My.Application.Info.AssemblyName & ".SendFinishingEmail")
    End Sub

    ''' <summary>
    ''' Called from PrepareAndSend, at most once per campaign, using the MAPIUtils object held by
    ''' the state.
    ''' </summary>
    Private Sub DoSendReceive()
        Dim myMAPIUtils As Redemption.MAPIUtils
        myMAPIUtils = m_state.Utils
        With myMAPIUtils
            .DeliverNow(3, 0)
        End With
        WriteToLog("DoSendReceive", "Send Receive performed")

        myMAPIUtils = Nothing
    End Sub

    Private Function FetchDefaultAccountName(ByRef myRDOSession As Redemption.RDOSession) As String
        Const procName As String = "FetchDefaultAccountName"
        Dim index As Integer
        Dim myRDOAccount As Redemption.RDOAccount
        Dim myRDOAccounts As Redemption.RDOAccounts
        Dim myRDOAccountOrder As Redemption.RDOAccountOrderList
        Dim versionStr As String

        On Error GoTo errHandler

        index = 2
        FetchDefaultAccountName = ""

        versionStr = GetSetting(m_appTitle, "SendIndividually", "OutlookVersion", "")
        ' A setting that starts with 9 skips the lookup and returns the empty string. An empty
        ' setting does not start with 9, so it still reads the account order.
        If Left(versionStr, 1) <> "9" Then
            myRDOAccounts = myRDOSession.Accounts

            index = 12
            myRDOAccountOrder = myRDOAccounts.GetOrder(Redemption.rdoAccountCategory.acMail)

            index = 14
            ' The first entry of the mail account order is taken as the default account.
            myRDOAccount = myRDOAccountOrder.Item(1)

            index = 16
            FetchDefaultAccountName = myRDOAccount.Name

            myRDOAccount = Nothing
            myRDOAccountOrder = Nothing
            myRDOAccounts = Nothing
        End If

        Exit Function

errHandler:
        YSUtil_MsgBox("Error occurred at line " & index & ".  Reason: " & Err().Description(), , "SendIndividually.FetchDefaultAccountName")
    End Function


    ''' <summary>
    ''' Each message uses a fresh CLog, and a logging failure shows a message box instead of raising
    ''' to the caller.
    ''' </summary>
    Public Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        On Error GoTo errHandler

        Dim objYTLog As CLog
        objYTLog = New CLog

        objYTLog.SaveMessage("SendIndividually", functionName, msg)

        objYTLog = Nothing

        Exit Sub

errHandler:
        MsgBox("Error while writing the log file: " & Err().Description, , "SIExternal.WriteToLog")
    End Sub

    Public Sub WriteToReport(ByVal msg As String)
        Dim reportName As String

        ' Requires m_state to be set, since the report file name comes from it.
        reportName = m_state.reportName
        SaveReportMessage(reportName, msg)
    End Sub

    Private Sub SaveReportMessage(ByRef reportName As String, ByRef message As String)
        Dim fullPath As String
        Dim myStamp As String
        Dim reportWriter As StreamWriter
        Dim reportPath As String
        Dim reportWanted As Integer

        On Error GoTo errHandler

        reportWanted = GetSetting(m_appTitle, "SendIndividually", "ReportWanted", 1)

        If reportWanted Then
            ' The folder and name are joined with no separator added, so the folder value must end
            ' with one. For example, C:\Reports\ and Spring give C:\Reports\Spring.txt.
            reportPath = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder", GetAppDataFolder())
            fullPath = reportPath & reportName & ".txt"
            myStamp = Now() & vbTab & message

            ' Each call opens the file, writes one tab-separated, timestamped line, flushes and
            ' closes, so the file is not held open between messages.
            If My.Computer.FileSystem.FileExists(fullPath) Then
                reportWriter = New StreamWriter(fullPath, True)
            Else
                'The second parameter overwrites the file
                reportWriter = New StreamWriter(fullPath, False)
            End If

            reportWriter.WriteLine(myStamp)

            reportWriter.Flush()

            reportWriter.Close()
        End If

        ' Logged even when ReportWanted is 0 and no file is written.
        WriteToLog("Report", message)

        Exit Sub

errHandler:
        MsgBox("Error occurred during reporting.  Reason: " & Err().Description() & vbCrLf & "Trying to write to " & fullPath, , My.Application.Info.AssemblyName & ".SaveReportMessage")
        ' After clearing the error, the writer is handed to CLog.CloseAfterFailure, and the log
        ' line above is not written on this path.
        Err().Clear()
        CLog.CloseAfterFailure(reportWriter)
    End Sub

    ''' <summary>
    ''' The nine reserved characters are removed rather than replaced, so a:b?c becomes abc.
    ''' FileName is ByRef, so the caller's variable changes too.
    ''' </summary>
    Public Function MakeValidFileName(ByRef FileName As String) As String
        'For a file name, you cannot have these characters:    \ / : * ? " < > |
        FileName = Replace(FileName, "\", "")
        FileName = Replace(FileName, "/", "")
        FileName = Replace(FileName, ":", "")
        FileName = Replace(FileName, "*", "")
        FileName = Replace(FileName, "?", "")
        FileName = Replace(FileName, """", "")
        FileName = Replace(FileName, "<", "")
        FileName = Replace(FileName, ">", "")
        FileName = Replace(FileName, "|", "")

        Return FileName
    End Function

End Module
