Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Threading

''' <summary>
''' Writes timestamped, tab-separated lines to text files. Failures are shown in a message box
''' and cleared rather than raised, so callers carry on.
''' </summary>
Friend Class CLog

    '*************************************************
    Public Sub SaveReportMessage(ByRef reportName As String, ByRef message As String)
        On Error GoTo ERROR_HANDLER

        Dim fh As StreamWriter
        Dim s As String
        Dim pathName As String
        Dim datafolder As String
        Dim reportWanted As Integer

        ' ReportWanted defaults to 1, so a report is written unless the setting is turned off.
        ' The general log entry below is written either way.
        reportWanted = GetSetting(m_appTitle, "SendIndividually", "ReportWanted", 1)
        If (reportWanted <> 0) Then
            datafolder = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder", "C:\")
            ' The folder is joined with no separator, so the setting must end in one. For
            ' example "C:\" & "Spring Sale" gives "C:\Spring Sale.txt".
            pathName = datafolder & reportName & ".txt"
            s = Now & Chr(9) & message
            If My.Computer.FileSystem.FileExists(pathName) Then
                ' Appends when the file exists and creates it otherwise. Either way each call
                ' adds exactly one line.
                fh = New StreamWriter(pathName, True)
            Else
                fh = New StreamWriter(pathName, False)
            End If
            fh.WriteLine(s)
            fh.Flush()
            fh.Close()
        End If

        ' Also copies the message to the general log, which has its own on/off setting.
        SaveMessage(My.Application.Info.AssemblyName, "Report", message)

        Exit Sub

ERROR_HANDLER:
        ' pathName is still empty if the failure happens before it is built.
        MsgBox("Error occurred during reporting.  Reason: " & Err.Description & vbNewLine & "Trying to write to " & pathName, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".SaveReportMessage")
        Err.Clear()
        CloseAfterFailure(fh)
    End Sub

    ''' <summary>
    ''' forceIt writes the entry even when LogFileWanted is 0.
    ''' </summary>
    Public Sub SaveMessage(ByRef moduleName As String, ByRef title As String, ByRef message As String, Optional ByRef forceIt As Boolean = False)
        On Error GoTo ERROR_HANDLER

        Dim logFilePathName As String
        Dim fh As StreamWriter

        ' Make sure we have a valid m_appTitle
        '
        If m_appTitle = "" Then Exit Sub

        ' Check if logging is wanted
        ' Avoid timer conflicts by checking if already in here
        ' Wait until we own it, if necessary
        '
        Dim logFileWanted As Integer
        logFileWanted = GetSetting(m_appTitle, "ElnetoSoftware", "LogFileWanted", 0)
        ' TryEnter waits up to 100 ms and then gives up, so a message can be dropped while
        ' another caller holds the lock. AndAlso means the lock is only tried when logging is
        ' wanted.
        If (logFileWanted <> 0 Or forceIt) AndAlso Monitor.TryEnter(Me, 100) Then
            logFilePathName = LogFilePath()
            Dim s As String = Now & VB.vbTab & moduleName & VB.vbTab & title & VB.vbTab & message
            If My.Computer.FileSystem.FileExists(logFilePathName) Then
                fh = New StreamWriter(logFilePathName, True)
            Else
                fh = New StreamWriter(logFilePathName, False)
            End If
            fh.WriteLine(s)
            fh.Flush()
            fh.Close()
            ' Releases the lock taken by TryEnter. It is only reached inside the branch where
            ' TryEnter succeeded; the error handler releases it after a failure.
            Monitor.Exit(Me)
        End If

        Exit Sub

ERROR_HANDLER:
        If Monitor.IsEntered(Me) Then Monitor.Exit(Me)
        MsgBox("Error occurred during logging.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".SaveMessage")
        Err.Clear()
        CloseAfterFailure(fh)
    End Sub

    ''' <summary>
    ''' The log file that SaveMessage writes to and Truncate shortens.
    ''' </summary>
    Private Function LogFilePath() As String
        Dim logFileName As String
        Dim datafolder As String
        logFileName = "ElnetoSoftwareLog.txt"
        datafolder = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder", "C:\")
        ' A LogFilePathName setting overrides the default of data folder plus the fixed
        ' file name.
        Return GetSetting(m_appTitle, "ElnetoSoftware", "LogFilePathName", datafolder & logFileName)
    End Function

    ''' <summary>
    ''' Closes a file that an error handler finds open, if any. Closing may fail the same way as the
    ''' write did, so that error is passed over.
    ''' </summary>
    Friend Shared Sub CloseAfterFailure(ByVal fh As StreamWriter)
        On Error Resume Next
        If fh IsNot Nothing Then fh.Close()
    End Sub

    '*************************************************
    ''' <summary>
    ''' Shortens the log file that SaveMessage writes to, keeping no more than its first
    ''' toFileLength bytes; -1, the default, empties it. A missing log file needs no shortening.
    ''' </summary>
    Public Function Truncate(Optional ByRef toFileLength As Integer = -1) As Boolean
        On Error GoTo ERROR_HANDLER

        Dim fh As FileStream
        Dim logFilePathName As String

        Truncate = False
        logFilePathName = LogFilePath()
        If My.Computer.FileSystem.FileExists(logFilePathName) Then
            fh = New FileStream(logFilePathName, FileMode.Open, FileAccess.Write)
            fh.SetLength(Math.Min(fh.Length, Math.Max(0, toFileLength)))
            fh.Close()
        End If
        Truncate = True

        Exit Function

ERROR_HANDLER:
        MsgBox("Error occurred during logging.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".Truncate")
        Err.Clear()
    End Function

End Class
