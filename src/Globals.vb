' Shared helpers for an Outlook add-in: MyReplace fills markers of the form [Substitute: key,
' Default: "text"] in a message body from a list of XML nodes. It uses MyInStr to find markers
' that HTML tags may split, and StripHTML to clean the key and default text. Execute opens a file
' through the shell's ShellExecute and reports failures. The remaining routines disable, enable or
' reset send buttons on an inspector's Standard command bar, read the data folder from registry
' settings, and pass messages to CLog. Option Compare Text makes the string =, Like and InStr
' comparisons here ignore case.
Option Compare Text

Module Globals

    Public Const m_addInId As Integer = 38
    Public Const m_section As String = "SendIndividually"
    Public Const m_elnetoSection As String = "ElnetoSoftware"
    Public Const m_friendlyName As String = "Send Individually"

    ''' <summary>
    ''' ANSI entry point of ShellExecute; it returns a handle value on success or an error code from
    ''' 0 to 32 on failure, which Execute turns into text.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
       (ByVal hWnd As Int32, _
        ByVal lpOperation As String, _
        ByVal lpFile As String, _
        ByVal lpParameters As String, _
        ByVal lpDirectory As String, _
        ByVal nShowCmd As Int32) As Int32

    ''' <summary>
    ''' Set by MyReplace: cleared at the start of each call and set when a "Do not send" default is
    ''' chosen or an error occurs, so it describes only the most recent call.
    ''' </summary>
    Public m_doNotSend As Boolean

    Public Const m_sendStateSending As String = "Sending"
    Public Const m_sendStateCancelled As String = "Cancelled"
    Public Const m_sendStatePaused As String = "Paused"
    Public Const m_sendStateSuspended As String = "Suspended"
    Public Const m_sendStateCompleted As String = "Completed"
    Public Const m_sendStateIdle As String = "Idle"

    ''' <summary>
    ''' Control Ids that the send button routines look for on the inspector's "Standard" command
    ''' bar.
    ''' </summary>
    Private Const m_cmdSendButtonId As Integer = 2617
    Private Const m_cmdSendFromAccountsButtonId As Integer = 5469
    Private Const m_cmdSend2007 As Integer = 3037

    Public Const m_cmdInternalShow As Integer = 1
    Public Const m_cmdInternalPause As Integer = 2
    Public Const m_cmdInternalResume As Integer = 3
    Public Const m_cmdInternalHalt As Integer = 4

    ''' <summary>
    ''' Error codes ShellExecute can return, used by Execute to choose a message.
    ''' </summary>
    Private Const ERROR_FILE_NOT_FOUND As Short = 2
    Private Const ERROR_PATH_NOT_FOUND As Short = 3
    Private Const ERROR_BAD_FORMAT As Short = 11
    Private Const SE_ERR_ACCESSDENIED As Short = 5
    Private Const SE_ERR_ASSOCINCOMPLETE As Short = 27
    Private Const SE_ERR_DDEBUSY As Short = 30
    Private Const SE_ERR_DDEFAIL As Short = 29
    Private Const SE_ERR_DDETIMEOUT As Short = 28
    Private Const SE_ERR_DLLNOTFOUND As Short = 32
    Private Const SE_ERR_FNF As Short = 2
    Private Const SE_ERR_NOASSOC As Short = 31
    Private Const SE_ERR_PNF As Short = 3
    Private Const SE_ERR_OOM As Short = 8
    Private Const SE_ERR_SHARE As Short = 26

    ''' <summary>
    ''' Opens exeFile with the shell's "OPEN" verb and returns True when ShellExecute reports
    ''' success. On a failure code it shows a message box naming the file and writes two error
    ''' entries through YSUtil_MsgBox. On a runtime error it writes the error and the file name the
    ''' same way and returns False.
    ''' </summary>
    Public Function Execute(ByRef exeFile As String) As Boolean
        On Error GoTo ErrorHandler

        Dim Ret As Integer
        Dim ExeFileErrMsg As String

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        Execute = False
        ' No window handle is given and the parameters and directory are empty; the return code is
        ' logged before it is checked.
        Ret = ShellExecute(0, "OPEN", exeFile, "", "", 0)
        msg = "Starting " & exeFile & ": " & CStr(Ret)
        funcName = "Execute"
        Call WriteToLog(funcName, msg)

        ' Values 0 to 32 are failures; anything above 32, and any negative value, counts as
        ' success.
        If Ret < 0 Or Ret > 32 Then
            Execute = True
        Else
            Select Case Ret
                Case 0 '  {Out of memory
                    ExeFileErrMsg = "Out of memory."
                Case ERROR_FILE_NOT_FOUND '  {ERROR_FILE_NOT_FOUND
                    ExeFileErrMsg = "File not found."
                Case ERROR_PATH_NOT_FOUND '  {ERROR_PATH_NOT_FOUND
                    ExeFileErrMsg = "Path not found."
                Case ERROR_BAD_FORMAT '  {ERROR_BAD_FORMAT
                    ExeFileErrMsg = "The executable file is invalid or corrupt."
                Case SE_ERR_ACCESSDENIED ' {SE_ERR_ACCESSDENIED
                    ExeFileErrMsg = "Path/file access error."
                Case SE_ERR_ASSOCINCOMPLETE ' {SE_ERR_ASSOCINCOMPLETE
                    ExeFileErrMsg = "This file type does not have a valid file association."
                Case SE_ERR_DDEBUSY ' {SE_ERR_DDEBUSY
                    ExeFileErrMsg = "The file could not be opened because the target application is busy. Please try again in a moment."
                Case SE_ERR_DDEFAIL ' {SE_ERR_DDEFAIL
                    ExeFileErrMsg = "The file could not be opened because the DDE transaction failed. Please try again in a moment."
                Case SE_ERR_DDETIMEOUT ' {SE_ERR_DDETIMEOUT
                    ExeFileErrMsg = "The file could not be opened due to time out. Please try again in a moment."
                Case SE_ERR_DLLNOTFOUND ' {SE_ERR_DLLNOTFOUND
                    ExeFileErrMsg = "The specified dynamic-link library was not found."
                Case SE_ERR_FNF ' {SE_ERR_FNF
                    ExeFileErrMsg = "The specified dynamic-link library was not found."
                Case SE_ERR_NOASSOC ' {SE_ERR_NOASSOC
                    ExeFileErrMsg = "No application is associated with this file type."
                Case SE_ERR_OOM ' {SE_ERR_OOM
                    ExeFileErrMsg = "Out of memory."
                Case SE_ERR_PNF
                Case SE_ERR_SHARE ' {SE_ERR_SHARE
                    ExeFileErrMsg = "A sharing violation occurred."
                Case Else '   {Unknown error
                    ExeFileErrMsg = "An error occurred occurred whilst trying to run the selected file."
            End Select
            ' Chr(13) & Chr(10) twice puts a blank line between the reason and the file name.
            Call MsgBox("Error: " & ExeFileErrMsg & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Trying to execute " & exeFile, MsgBoxStyle.OkOnly, m_friendlyName)
            msg = "Error occurred: " & ExeFileErrMsg
            msgBxStyle = MsgBoxStyle.OkOnly
            funcName = "SendIndividually.Execute"
            YSUtil_MsgBox(msg, msgBxStyle, funcName)
            msg = "Error occurred processing: " & exeFile
            msgBxStyle = MsgBoxStyle.OkOnly
            funcName = "SendIndividually.Execute"
            YSUtil_MsgBox(msg, msgBxStyle, funcName)
            Execute = False
        End If
        Exit Function

ErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.Execute"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
        msg = "Error occurred processing: " & exeFile
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.Execute"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
    End Function

    ''' <summary>
    ''' Replaces each [Substitute: key, Default: "text"] marker in bodyText with the value of the
    ''' first node in substitutionList whose key matches, or with the default text when no node
    ''' matches or its value is blank. When the chosen default is "Do not send" it returns "" and
    ''' sets m_doNotSend.
    ''' </summary>
    Public Function MyReplace(ByRef bodyText As String, ByRef substitutionList As System.Xml.XmlNodeList, ByRef usingPlainText As Boolean) As String
        On Error GoTo ErrorHandler

        Dim lineNum As Integer

        Dim defaultStartPos As Integer
        Dim defaultEndPos As Integer
        Dim quoteEndPos As Integer
        Dim rawDefaultText As String
        Dim defaultText As String

        Dim keyStartPos As Integer
        Dim keyEndPos As Integer
        Dim keyText As String

        Dim replaceByText As String
        Dim sendPos As Integer
        Dim part1 As String
        Dim part2 As String
        Dim newString As String
        Dim doSubstitution As Boolean

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        Dim substitutionNode As System.Xml.XmlNode
        Dim i As Integer
        Dim substitutionKey As String
        Dim substitutionValue As String

        ' lineNum only records how far each pass got, for the error message.
        lineNum = 2
        replaceByText = ""
        m_doNotSend = False
        newString = bodyText
        funcName = "MyReplace"
        msg = "BEFORE SUBST:" & bodyText
        Call WriteToLog(funcName, msg)

        ' Markers are found with MyInStr so that HTML tags between "[" and "Substitute" are
        ' allowed.
        sendPos = MyInStr(1, newString, "[Substitute", CompareMethod.Text)

        While sendPos > 0
            lineNum = 4
            ' The key runs from after "Substitute:" to the next comma, with any HTML inside it
            ' stripped; for [Substitute: Name, Default: "Sir"] it is "Name".
            keyStartPos = InStr(sendPos, newString, "Substitute:") + Len("Substitute:")
            keyEndPos = InStr(keyStartPos + 1, newString, ",")
            keyText = Trim(Mid(newString, keyStartPos, keyEndPos - keyStartPos))
            keyText = StripHTML(keyText)
            funcName = "MyReplace"
            msg = "*** Now working with keyword: " & keyText
            Call WriteToLog(funcName, msg)

            lineNum = 6
            ' The default runs from after "Default:" to the first "]", which also ends the marker,
            ' so a default containing "]" is cut short there.
            defaultStartPos = InStr(keyEndPos, newString, "Default:") + Len("Default:")
            defaultEndPos = InStr(defaultStartPos, newString, "]")
            rawDefaultText = Trim(Mid(newString, defaultStartPos, defaultEndPos - defaultStartPos))
            rawDefaultText = StripHTML(rawDefaultText)

            lineNum = 608
            ' HTML entities for quotes become plain quote characters so that the quote search
            ' below finds them.
            rawDefaultText = Replace(rawDefaultText, "&#8220;", Chr(34))
            rawDefaultText = Replace(rawDefaultText, "&#8221;", Chr(34))
            rawDefaultText = Replace(rawDefaultText, "&quot;", Chr(34))
            rawDefaultText = Replace(rawDefaultText, "&quot;", Chr(34))
            funcName = "MyReplace"

            msg = "*** Now working with default: " & rawDefaultText
            Call WriteToLog(funcName, msg)

            lineNum = 610
            ' The default must be quoted, either by a pair of Chr(34), or else by an opening
            ' Chr(147) or Chr(148) closed by Chr(148). Text outside the quotes is dropped, and a
            ' missing quote gives an empty default.
            defaultStartPos = InStr(1, rawDefaultText, Chr(34))
            If defaultStartPos = 0 Then
                defaultStartPos = InStr(1, rawDefaultText, Chr(147))

                If defaultStartPos = 0 Then
                    defaultStartPos = InStr(1, rawDefaultText, Chr(148))
                End If

                quoteEndPos = InStr(defaultStartPos + 1, rawDefaultText, Chr(148))
            Else
                quoteEndPos = InStr(defaultStartPos + 1, rawDefaultText, Chr(34))
            End If

            lineNum = 612
            If defaultStartPos = 0 Or quoteEndPos = 0 Then
                defaultText = ""
            Else
                funcName = "MyReplace"
                msg = "*** DefaultStartPos: " & CStr(defaultStartPos) & "; DefaultEndPos: " & CStr(quoteEndPos)
                Call WriteToLog(funcName, msg)
                ' Takes the text strictly between the quotes: for "Sir" with quotes at 1 and 5
                ' this is Mid(rawDefaultText, 2, 3), which is Sir.
                defaultText = Trim(Mid(rawDefaultText, defaultStartPos + 1, quoteEndPos - defaultStartPos - 1))
            End If

            funcName = "MyReplace"
            msg = "*** Now working with default: " & defaultText
            Call WriteToLog(funcName, msg)

            lineNum = 614
            ' A default that is just a quote character is treated as empty.
            If defaultText = Chr(34) Then
                defaultText = ""
            ElseIf defaultText = Chr(148) & "" Then
                defaultText = ""
            End If

            doSubstitution = False
            ' Nodes are tried in order and the first match wins; a node's key comes from its first
            ' attribute and its value from Value, or from InnerText when Value is empty.
            For i = 0 To substitutionList.Count - 1
                substitutionNode = substitutionList.Item(i)
                substitutionKey = substitutionNode.Attributes.Item(0).InnerText
                substitutionValue = substitutionNode.Value
                If substitutionValue = "" Then
                    substitutionValue = substitutionNode.InnerText
                End If
                ' A value starting with "CDATA" loses its first six characters and its last one,
                ' so "CDATA[abc]" becomes "abc".
                If Left(substitutionValue, 5) Like "CDATA" Then
                    substitutionValue = Mid(substitutionValue, 7, Len(substitutionValue) - 7)
                End If
                ' keyText is the Like pattern, so wildcard characters in the marker key can match
                ' several node keys; the comparison ignores case.
                If substitutionKey Like keyText Then
                    If substitutionValue = "" Then
                        replaceByText = defaultText
                        ' An empty node value falls back to the default, and a "Do not send"
                        ' default leaves the loop at once.
                        If defaultText = "Do not send" Then
                            m_doNotSend = True
                            Exit For
                        End If
                    Else
                        replaceByText = substitutionValue
                    End If
                    doSubstitution = True
                    Exit For
                End If
                substitutionNode = Nothing
            Next i

            ' With no matching node the default is used, under the same "Do not send" rule.
            If doSubstitution = False Then
                replaceByText = defaultText
                If defaultText = "Do not send" Then
                    m_doNotSend = True
                End If
            End If

            ' Returning "" at once means the later markers are not processed.
            If m_doNotSend = True Then
                funcName = "MyReplace"
                msg = "Default 'Do not send' activated...not sending"
                Call WriteToLog(funcName, msg)
                MyReplace = ""
                Exit Function
            End If
            ' A value made only of spaces is replaced by the default too.
            If Trim(replaceByText) = "" Then
                replaceByText = defaultText
            End If

            lineNum = 10
            ' part1 is everything before the "["; part2 is everything after the "]" that ended the
            ' default.
            part1 = Mid(newString, 1, sendPos - 1)

            lineNum = 12
            part2 = Mid(newString, defaultEndPos + 1, Len(newString) - defaultEndPos)

            lineNum = 14
            newString = part1 & replaceByText & part2

            lineNum = 16
            ' The next search starts at the last character of the inserted text, so text inserted
            ' before that point is not scanned for markers again. With a part1 of 10 characters
            ' and the replacement "Bob" the search restarts at 13; an empty replacement restarts
            ' it at 10.
            sendPos = MyInStr(Math.Max(1, Len(part1) + Len(replaceByText)), newString, "[Substitute", CompareMethod.Text)
        End While

        funcName = "MyReplace"
        msg = "AFTER SUBST:" & newString
        Call WriteToLog(funcName, msg)

        MyReplace = newString
        Exit Function

' On error the text is returned as substituted so far, and m_doNotSend is set so that it is not
' sent.
ErrorHandler:
        ' lineNum in the message shows which step failed.
        msg = "Error occurred at line " & CStr(lineNum) & ".  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkCancel
        funcName = "SendIndividually.MyReplace"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
        m_doNotSend = True
        MyReplace = newString
    End Function

    ''' <summary>
    ''' Finds "Substitute" (the pattern minus its first character) from startPos, then takes the
    ''' nearest "[" at or before that match. This lets the "[" be separated from the word by HTML
    ''' tags. A match whose "[" lies before startPos, or is separated from it by other text, is the
    ''' plain word and is passed over; with no other match the result is 0. searchfor needs at
    ''' least one character.
    ''' </summary>
    Private Function MyInStr(ByRef startPos As Integer, ByRef myText As String, ByRef searchfor As String, ByRef compareType As CompareMethod) As Integer
        Dim firstChar As String
        Dim remainingChars As String
        Dim firstPos As Integer
        Dim bracketPos As Integer

        firstChar = Left(searchfor, 1)
        ' remainingChars is searchfor without its first character; compareType makes the match
        ' ignore case.
        remainingChars = Right(searchfor, Len(searchfor) - 1)

        firstPos = InStr(startPos, myText, remainingChars, compareType)

        While firstPos > 0
            ' Searching back from the match finds the closest "[" at or before it, or 0 when there
            ' is none.
            bracketPos = InStrRev(myText, firstChar, firstPos, compareType)
            ' Only tags, &nbsp; entities and spaces may lie between the "[" and the word;
            ' "[<b>Substitute" passes because StripHTML turns "<b>" into "".
            If bracketPos >= startPos AndAlso StripHTML(Mid(myText, bracketPos + 1, firstPos - bracketPos - 1)) = "" Then
                Return bracketPos
            End If
            firstPos = InStr(firstPos + 1, myText, remainingChars, compareType)
        End While
        ' The loop only ends here with firstPos at 0.
        MyInStr = firstPos
    End Function

    ''' <summary>
    ''' Removes line breaks and HTML tags from htmlText, trims it and drops &amp;nbsp; entities. CR
    ''' is deleted and LF becomes a space, so "a" &amp; CR &amp; LF &amp; "b" becomes "a b".
    ''' </summary>
    Private Function StripHTML(ByRef htmlText As String) As String
        Dim returnValue As String
        Dim pos2 As Integer
        Dim text1 As String
        Dim text2 As String

        returnValue = htmlText
        returnValue = Replace(htmlText, Chr(13), "")
        returnValue = Replace(returnValue, Chr(10), " ")

        Dim pos1 As Integer
        ' Each pass cuts from the first "<" to the next ">" and searches again from the start, so
        ' "<b>x</b>" becomes "x". A "<" with no later ">" stops the loop, and the rest is kept as
        ' it is.
        pos1 = InStr(1, returnValue, "<")
        While pos1 > 0
            pos2 = InStr(pos1, returnValue, ">")
            If pos2 = 0 Then
                Exit While
            End If
            text1 = Mid(returnValue, 1, pos1 - 1)
            text2 = Mid(returnValue, pos2 + 1, Len(returnValue) - pos2)
            returnValue = text1 & text2
            pos1 = InStr(1, returnValue, "<")
        End While
        returnValue = Trim(returnValue)
        ' One Replace pass turns each pair of spaces into one, so four spaces become two.
        returnValue = Replace(returnValue, "  ", " ")
        ' &nbsp; is removed after trimming, so spaces next to it can stay at the ends: "&nbsp; x"
        ' becomes " x".
        StripHTML = Replace(returnValue, "&nbsp;", "")
    End Function

    ''' <summary>
    ''' Escapes &amp;, &lt; and &gt; for XML. The &amp; is done first so that the &amp; of entities
    ''' added afterwards is not escaped again: "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c".
    ''' </summary>
    Public Function XMLEncode(ByRef expression As String) As String
        Dim returnValue As String
        returnValue = expression
        returnValue = Replace(returnValue, "&", "&amp;")
        returnValue = Replace(returnValue, "<", "&lt;")
        returnValue = Replace(returnValue, ">", "&gt;")
        XMLEncode = returnValue
    End Function

    ''' <summary>
    ''' Disables every control on the inspector's "Standard" command bar whose Id is one of the
    ''' three send button Ids. A runtime error is written to the error log and not raised.
    ''' </summary>
    Public Sub DisableSendButton(ByRef inspector As Microsoft.Office.Interop.Outlook.Inspector)
        On Error GoTo ErrorHandler

        Dim cbar As Microsoft.Office.Core.CommandBar
        Dim index As Integer

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        funcName = "DisableSendButton"
        msg = "Entering DisableSendButton"
        Call WriteToLog(funcName, msg)

        cbar = inspector.CommandBars.Item("Standard")
        ' The controls are walked from last to first, and every matching control is changed, not
        ' just the first.
        For index = cbar.Controls.Count To 1 Step -1
            If cbar.Controls.Item(index).Id = m_cmdSendButtonId Or cbar.Controls.Item(index).Id = m_cmdSend2007 Or cbar.Controls.Item(index).Id = m_cmdSendFromAccountsButtonId Then
                cbar.Controls.Item(index).Enabled = False
            End If
        Next index
        cbar = Nothing
        msg = "DisableSendButton"
        funcName = "Leaving DisableSendButton"
        ' The two variables are passed in swapped order, which still logs the function name as the
        ' first argument and the "Leaving" text as the message.
        Call WriteToLog(msg, funcName)

        Exit Sub

ErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.DisableSendButton"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
    End Sub

    ''' <summary>
    ''' Resets the whole "Standard" bar, then enables the send controls found on it. The reset comes
    ''' before the loop, so the loop works on the bar's reset controls.
    ''' </summary>
    Public Sub EnableSendButton(ByRef inspector As Microsoft.Office.Interop.Outlook.Inspector)
        On Error GoTo ErrorHandler

        Dim cbar As Microsoft.Office.Core.CommandBar
        Dim index As Integer

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        funcName = "EnableSendButton"
        msg = "Entering EnableSendButton"
        Call WriteToLog(funcName, msg)

        cbar = inspector.CommandBars.Item("Standard")
        cbar.Reset()
        For index = cbar.Controls.Count To 1 Step -1
            If cbar.Controls.Item(index).Id = m_cmdSendButtonId Or cbar.Controls.Item(index).Id = m_cmdSend2007 Or cbar.Controls.Item(index).Id = m_cmdSendFromAccountsButtonId Then
                cbar.Controls.Item(index).Enabled = True
            End If
        Next index
        cbar = Nothing
        msg = "EnableSendButton"
        funcName = "Leaving EnableSendButton"
        Call WriteToLog(msg, funcName)

        Exit Sub

ErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.EnableSendButton"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
    End Sub
    ''' <summary>
    ''' Resets only the send controls on the "Standard" bar and leaves the other controls as they
    ''' are, unlike ResetStandardToolbar.
    ''' </summary>
    Public Sub ResetSendButton(ByRef inspector As Microsoft.Office.Interop.Outlook.Inspector)
        On Error GoTo ErrorHandler

        Dim cbar As Microsoft.Office.Core.CommandBar
        Dim index As Integer

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        funcName = "ResetSendButton"
        msg = "Entering ResetSendButton"
        Call WriteToLog(funcName, msg)

        cbar = inspector.CommandBars.Item("Standard")
        For index = cbar.Controls.Count To 1 Step -1
            If cbar.Controls.Item(index).Id = m_cmdSendButtonId Or cbar.Controls.Item(index).Id = m_cmdSend2007 Or cbar.Controls.Item(index).Id = m_cmdSendFromAccountsButtonId Then
                cbar.Controls.Item(index).Reset()
            End If
        Next index
        cbar = Nothing
        msg = "ResetSendButton"
        funcName = "Leaving ResetSendButton"
        Call WriteToLog(msg, funcName)
        Exit Sub

ErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.ResetSendButton"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
    End Sub

    ''' <summary>
    ''' Resets the entire "Standard" bar of the inspector; its log entries use the ResetSendButton
    ''' names.
    ''' </summary>
    Public Sub ResetStandardToolbar(ByRef inspector As Microsoft.Office.Interop.Outlook.Inspector)
        On Error GoTo ErrorHandler

        Dim cbar As Microsoft.Office.Core.CommandBar

        Dim msg As String
        Dim funcName As String
        Dim msgBxStyle As MsgBoxStyle

        funcName = "ResetSendButton"
        msg = "Entering ResetSendButton"
        Call WriteToLog(funcName, msg)

        cbar = inspector.CommandBars.Item("Standard")
        cbar.Reset()
        cbar = Nothing
        msg = "ResetSendButton"
        funcName = "Leaving ResetSendButton"
        Call WriteToLog(msg, funcName)
        Exit Sub

ErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        msgBxStyle = MsgBoxStyle.OkOnly
        funcName = "SendIndividually.ResetSendButton"
        YSUtil_MsgBox(msg, msgBxStyle, funcName)
    End Sub
    ''' <summary>
    ''' Reads two registry settings with GetSetting: first the current profile name, then that
    ''' profile's AppDataFolder value. When either setting is missing its fixed default is used, and
    ''' the folder default is a subfolder of My Documents ending in a backslash.
    ''' </summary>
    Public Function GetAppDataFolder() As String
        Dim currentProfile As String
        currentProfile = GetSetting(m_elnetoSection, m_elnetoSection, "CurrentProfile", "ElnetoSoftware - Outlook")
        GetAppDataFolder = GetSetting(currentProfile, m_elnetoSection, "AppDataFolder", My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Elneto Software\")
    End Function

    ''' <summary>
    ''' Writes msg through CLog.SaveMessage with "ErrorHandler" as the first argument, title as the
    ''' second and True as the last; it shows no dialog.
    ''' </summary>
    Public Sub YSUtil_MsgBox(ByRef msg As String, Optional ByRef btn As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByRef title As String = "")

        Dim yslog As New CLog
        yslog.SaveMessage("ErrorHandler", title, msg, True)
        yslog = Nothing

    End Sub

    ''' <summary>
    ''' Works like YSUtil_MsgBox but passes m_section as the first argument and False as the last.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)

        Dim ysLog As New CLog
        ysLog.SaveMessage(m_section, functionName, msg, False)
        ysLog = Nothing

    End Sub

End Module
