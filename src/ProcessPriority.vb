' Converts Win32 process priority classes to and from display names, and reads or changes the
' priority class of a process and the priority of the calling thread through kernel32 and user32
' calls. The process get and set functions pick their target in the same order: an explicit
' process id, else the process owning a window handle, else the current process. They then open a
' handle, call the priority API, read the class back and close the handle. Each public function
' traps runtime errors and reports them through Globals.YSUtil_MsgBox, so on error the caller gets
' whatever result was assigned before the failure.
Option Strict Off
Option Explicit On

Module ProcessPriority
	'1999 May 13
	
	'________________________________________________________
	' Use of these 2 enums is completely arbitrary.
	'________________________________________________________
	Public Enum ProcessPriorities
		''' <summary>
		''' Each value equals the priority class constant of the same level below (64 = &amp;H40
		''' idle, 32 = &amp;H20 normal, 128 = &amp;H80 high). A member can therefore go straight to
		''' SetPriorityClass, and a GetPriorityClass result can be named by ProcessPriorityName.
		''' </summary>
		ppIdle = 64
		ppBelowNormal = &H4000 'Lower than NORMAL_PRIORITY_CLASS, but higher than IDLE_PRIORITY_CLASS. WINDOWS NT 5.0 and higher.
		ppAboveNormal = &H8000 'Higher than NORMAL_PRIORITY_CLASS but lower than HIGH_PRIORITY_CLASS. WINDOWS NT 5.0 and higher.
		ppNormal = 32
		ppHigh = 128
		ppRealtime = 256
	End Enum
	
	''' <summary>
	''' These are the relative levels SetThreadPriority accepts and GetThreadPriority returns; they
	''' match the THREAD_BASE_PRIORITY constants (-2 to 2, plus 15 and -15).
	''' </summary>
	Public Enum ThreadPriority
		THREAD_PRIORITY_LOWEST = -2
		THREAD_PRIORITY_BELOW_NORMAL = -1
		THREAD_PRIORITY_NORMAL = 0
		THREAD_PRIORITY_HIGHEST = 2
		THREAD_PRIORITY_ABOVE_NORMAL = 1
		THREAD_PRIORITY_TIME_CRITICAL = 15
		THREAD_PRIORITY_IDLE = -15
	End Enum
	
	'________________________________________________________
	'Constants used by API calls.
	'________________________________________________________
	Private Const THREAD_BASE_PRIORITY_LOWRT As Integer = 15
	Private Const THREAD_BASE_PRIORITY_MAX As Integer = 2
	Private Const THREAD_BASE_PRIORITY_MIN As Integer = -2
	Private Const THREAD_BASE_PRIORITY_IDLE As Integer = -15
    ''' <summary>
    ''' OpenProcess access rights: query access is what GetPriorityClass needs, and set access is
    ''' what SetPriorityClass needs.
    ''' </summary>
    Private Const PROCESS_QUERY_INFORMATION As Integer = 1024
	Private Const PROCESS_SET_INFORMATION As Integer = 512
	
	'Process priority class values
	Private Const NORMAL_PRIORITY_CLASS As Integer = &H20
	Private Const BELOW_NORMAL_PRIORITY_CLASS As Short = &H4000s
	Private Const ABOVE_NORMAL_PRIORITY_CLASS As Integer = &H8000
	Private Const IDLE_PRIORITY_CLASS As Integer = &H40
	Private Const HIGH_PRIORITY_CLASS As Integer = &H80
	Private Const REALTIME_PRIORITY_CLASS As Integer = &H100
	
	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Declare Function GetCurrentProcess Lib "kernel32" () As Integer
	Private Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
	Private Declare Function GetCurrentThread Lib "kernel32" () As Integer
	Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    Private Declare Function SetThreadPriority Lib "kernel32" (ByVal hThread As Integer, ByVal nPriority As Integer) As Integer
	Private Declare Function GetThreadPriority Lib "kernel32" (ByVal hThread As Integer) As Integer
    ''' <summary>
    ''' The process id comes back through the ByRef argument; the return value is the thread id.
    ''' </summary>
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessID As Integer) As Integer
    Private Declare Function SetPriorityClass Lib "kernel32" (ByVal hProcess As Integer, ByVal dwPriorityClass As Integer) As Integer
    Private Declare Function GetPriorityClass Lib "kernel32" (ByVal hProcess As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Public Function ProcessPriorityName(ByVal priority As ProcessPriorities) As String
		On Error GoTo ProcErr
		
		Select Case priority
			Case ProcessPriorities.ppIdle : ProcessPriorityName = "Idle"
			Case ProcessPriorities.ppBelowNormal : ProcessPriorityName = "Below Normal"
			Case ProcessPriorities.ppNormal : ProcessPriorityName = "Normal"
			Case ProcessPriorities.ppAboveNormal : ProcessPriorityName = "Above Normal"
			Case ProcessPriorities.ppHigh : ProcessPriorityName = "High"
			Case ProcessPriorities.ppRealtime : ProcessPriorityName = "Realtime"
			Case Else
				' Values outside the enum keep their number, so a failed GetPriorityClass result
				' of 0 is shown as "Unknown:0".
				ProcessPriorityName = "Unknown:" & CStr(priority)
		End Select
		
		Exit Function
ProcErr: 
        Globals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "SendIndividually.ProcessPriorityName")
    End Function

    ''' <summary>
    ''' Accepts exactly the names ProcessPriorityName produces, so known values round-trip. The
    ''' ByRef argument is only read.
    ''' </summary>
    Public Function ProcessPrioritiesFromName(ByRef exePriorityName As String) As ProcessPriorities
		On Error GoTo ProcErr
		
		Select Case exePriorityName
			Case "Idle" : ProcessPrioritiesFromName = ProcessPriorities.ppIdle
			Case "Below Normal" : ProcessPrioritiesFromName = ProcessPriorities.ppBelowNormal
			Case "Normal" : ProcessPrioritiesFromName = ProcessPriorities.ppNormal
			Case "Above Normal" : ProcessPrioritiesFromName = ProcessPriorities.ppAboveNormal
			Case "High" : ProcessPrioritiesFromName = ProcessPriorities.ppHigh
			Case "Realtime" : ProcessPrioritiesFromName = ProcessPriorities.ppRealtime
			Case Else
				' Any other name, such as a misspelling, falls back to idle rather than normal.
				ProcessPrioritiesFromName = ProcessPriorities.ppIdle
		End Select
		
		Exit Function
ProcErr: 
        Globals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "SendIndividually.ProcessPrioritiesFromName")
    End Function
	
	'Gets the process priority and returns the priority value.
    Public Function ProcessPriorityGet(Optional ByVal ProcessID As Integer = 0, Optional ByVal hWnd As Integer = 0) As Integer
        Dim hProcess As Integer

		On Error GoTo ProcErr
		
		' An explicit nonzero ProcessID wins over hWnd. For example, (0, someWindow) queries that
		' window's process, and calling with no arguments queries this process.
		If ProcessID = 0 Then
			If hWnd <> 0 Then
				Call GetWindowThreadProcessId(hWnd, ProcessID)
			Else
				ProcessID = GetCurrentProcessId()
			End If
		End If
		
		' If the open fails, hProcess is 0, GetPriorityClass fails and returns 0, and the caller
		' receives 0.
		hProcess = OpenProcess(PROCESS_QUERY_INFORMATION, 0, ProcessID)
		ProcessPriorityGet = GetPriorityClass(hProcess) 'the actual return
		Call CloseHandle(hProcess) 'don't forgot to release the handle
		
		Exit Function
ProcErr: 
        Globals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "SendIndividually.ProcessPriorityGet")
	End Function
	
	'Sets the process priority and returns the set value.
    Public Function ProcessPrioritySet(Optional ByVal ProcessID As Integer = 0, Optional ByVal hWnd As Integer = 0, Optional ByVal priority As ProcessPriorities = ProcessPriorities.ppNormal) As Integer
        Dim hProcess As Integer

		On Error GoTo ProcErr
		
		If ProcessID = 0 Then
			If hWnd <> 0 Then
				Call GetWindowThreadProcessId(hWnd, ProcessID)
			Else
				ProcessID = GetCurrentProcessId()
			End If
		End If
		
		' The function asks for both rights first. If that is refused, it reopens with query only,
		' so it can still report the unchanged class.
		hProcess = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_SET_INFORMATION, 0, ProcessID)
		If hProcess <> 0 Then 
			' The success flag of SetPriorityClass is ignored. Callers detect failure by comparing
			' the returned class with the priority they requested.
			Call SetPriorityClass(hProcess, priority)
		Else
			hProcess = OpenProcess(PROCESS_QUERY_INFORMATION, 0, ProcessID)
		End If
		' The class is read back after the set attempt, so the result is the class actually in
		' force, not the one requested.
		ProcessPrioritySet = GetPriorityClass(hProcess) 'the actual return
		Call CloseHandle(hProcess) 'don't forgot to release the handle
		
		Exit Function
ProcErr: 
        Globals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "SendIndividually.ProcessPrioritySet")
	End Function
	
	'Sets the current process thread priority and returns the set value.
    Public Function ProcessThreadPrioritySet(Optional ByVal priority As ThreadPriority = ThreadPriority.THREAD_PRIORITY_NORMAL) As ThreadPriority
        Dim hThread As Integer

		On Error GoTo ProcErr
		
		' GetCurrentThread returns a pseudo-handle for the calling thread, which needs no
		' CloseHandle.
		hThread = GetCurrentThread()
		
		' As with the process version, the set result is discarded. The read-back level below is
		' what tells the caller whether the change took effect.
		Call SetThreadPriority(hThread, priority)
		
		'the actual return
		ProcessThreadPrioritySet = GetThreadPriority(hThread)
		
		Exit Function
ProcErr: 
        Globals.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "SendIndividually.ProcessThreadPrioritySet")
	End Function
End Module
