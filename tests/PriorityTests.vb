''' <summary>
''' Checks the process and thread priority helpers and Execute. Start applies the stored priority
''' name. Names and enum values convert both ways, and an unknown value gets a name that maps back
''' to Idle. Execute returns True when the file starts; when it cannot, it shows a message box and
''' logs the reason.
''' </summary>
Public Class PriorityTests
    Inherits Harness

    <Fact>
    Public Sub StartSetsTheStoredProcessPriority()
        Setting("EXEPriorityName") = "Below Normal"

        Start()

        ' The name Below Normal stored in settings is turned into the matching priority class when
        ' the window starts.
        Assert.Equal(ProcessPriority.ProcessPriorities.ppBelowNormal, CType(ProcessPriority.ProcessPriorityGet(), ProcessPriority.ProcessPriorities))
        Assert.Empty(LogLines())
    End Sub

    <Fact>
    Public Sub PriorityNamesAndClassesMapBothWaysAndAnUnknownNameGivesIdle()
        For Each priority As ProcessPriority.ProcessPriorities In [Enum].GetValues(GetType(ProcessPriority.ProcessPriorities))
            Assert.Equal(priority, ProcessPriority.ProcessPrioritiesFromName(ProcessPriority.ProcessPriorityName(priority)))
        Next
        Assert.Equal("Below Normal", ProcessPriority.ProcessPriorityName(ProcessPriority.ProcessPriorities.ppBelowNormal))
        ' A value outside the enum gets an Unknown:n name, and reading that name back gives
        ' ppIdle.
        Assert.Equal("Unknown:7", ProcessPriority.ProcessPriorityName(7))
        Assert.Equal(ProcessPriority.ProcessPriorities.ppIdle, ProcessPriority.ProcessPrioritiesFromName("Unknown:7"))
    End Sub

    <Fact>
    Public Sub ThreadPrioritySetIsReadBack()
        For Each priority As ProcessPriority.ThreadPriority In [Enum].GetValues(GetType(ProcessPriority.ThreadPriority))
            Assert.Equal(priority, ProcessPriority.ProcessThreadPrioritySet(priority))
        Next
        ProcessPriority.ProcessThreadPrioritySet()
    End Sub

    <Fact>
    Public Sub ExecuteStartsARunnableFile()
        Assert.True(Execute("/bin/true"))
    End Sub

    <Theory>
    <InlineData("missing", "File not found.")>
    <InlineData("missing/file", "Path not found.")>
    <InlineData("c.xml", "No application is associated with this file type.")>
    Public Sub ExecuteLogsWhyAFileCannotBeStarted(ByVal fileName As String, ByVal reason As String)
        File.WriteAllText(Folder & "c.xml", "")
        ' Execute shows the error in a message box too; its user answers it.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).ToList().ForEach(Sub(box) box.Close())
        answer.Start()

        Assert.False(Execute(Folder & fileName))

        answer.Dispose()
        ' The reason is logged even though logging is not turned on.
        Assert.Contains(LogLines(), Function(line) line.EndsWith(vbTab & "Error occurred: " & reason))
    End Sub
End Class
