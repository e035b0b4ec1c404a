Imports System.Runtime.InteropServices

''' <summary>
''' Keeps one shared taskbar COM object for the whole app. Every public call swallows its own
''' failures, so a progress display problem never interrupts the work.
''' </summary>
Public Module TaskbarProgress

    ''<summary>
    ''  taskbar button progress states
    ''</summary>
    Public Enum TaskbarStates
        ''' <summary>
        ''' These numbers go straight to the native SetProgressState call, so they must keep the
        ''' values the taskbar API defines for each state.
        ''' </summary>
        NoProgress = 0
        Indeterminate = 1
        Normal = 2
        [Error] = 4
        Paused = 8
    End Enum

    ''<summary>
    ''  provides methods to set and control the progress state 
    ''  and value of a taskbar button
    ''</summary>
    <ComImport(), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ITaskbarList3
        ' ITaskbarList

        Sub HrInit()

        ''' <summary>
        ''' The members must follow the native vtable order of ITaskbarList, then ITaskbarList2,
        ''' then ITaskbarList3. Removing or reordering the unused ones would make the progress
        ''' calls hit the wrong slot.
        ''' </summary>
        Sub AddTab(hwnd As IntPtr)

        Sub DeleteTab(hwnd As IntPtr)

        Sub ActivateTab(hwnd As IntPtr)

        Sub SetActiveAlt(hwnd As IntPtr)

        ' ITaskbarList2

        Sub MarkFullscreenWindow(hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> fFullscreen As Boolean)

        ' ITaskbarList3

        Sub SetProgressValue(hwnd As IntPtr, ullCompleted As UInt64, ullTotal As UInt64)
        Sub SetProgressState(hwnd As IntPtr, state As TaskbarStates)
    End Interface

#Region "GUIDs of relevant Windows API-classes and -interfaces"

    Private ReadOnly IID_ITaskbarList3 As New Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf")

    Private ReadOnly CLSID_TaskbarList As New Guid("56fdf344-fd6d-11d0-958a-006097c9a090")

#End Region

    ''' <summary>
    ''' Stays Nothing until creation succeeds, so every later call retries creation.
    ''' </summary>
    Private _taskbarInstance As ITaskbarList3 = Nothing

    Private Sub InitializeTaskbar()
        ' The shell's taskbar object exists only on Windows; elsewhere (Mono) creating it aborts
        ' the runtime instead of throwing, so it is not attempted there.
        If _taskbarInstance Is Nothing AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Try
                Dim taskbarInstanceType As Type = Type.GetTypeFromCLSID(CLSID_TaskbarList)
                _taskbarInstance = CType(Activator.CreateInstance(taskbarInstanceType), ITaskbarList3)
                ' HrInit must run before any other method on the object.
                _taskbarInstance.HrInit()
            Catch ex As Exception
                ' On failure the field goes back to Nothing, so the ?. calls below do nothing
                ' and the next call tries again.
                _taskbarInstance = Nothing
            End Try
        End If
    End Sub

#Region "Public API methods"

    ''<summary>
    ''  Sets the state of the current taskbar button,
    ''  e.g. ‚NoProgress, ‚Indeterminate, ‚Normal, ‚Error or ‚Paused
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    ''<param name="state">taskbar button state</param>
    Public Sub SetProgressState(windowHandle As IntPtr, state As TaskbarStates)
        Try
            InitializeTaskbar()
            ' Nothing here means the taskbar object could not be created; the call is then
            ' skipped.
            _taskbarInstance?.SetProgressState(windowHandle, state)
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    ''<summary>
    ''  Displays or updates a progress bar hosted in a taskbar button to show 
    ''  the specific percentage completed of the full operation.
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    ''<param name="currentProgress">a number indicating the proportion of the operation that has been completed at the time the method is called</param>
    ''<param name="maximumProgress">a number indicating the value currentProgress will have when the operation is complete</param>
    Public Sub SetProgressValue(windowHandle As IntPtr, currentProgress As UInt64, maximumProgress As UInt64)
        Try
            InitializeTaskbar()
            _taskbarInstance?.SetProgressValue(windowHandle, currentProgress, maximumProgress)
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

#End Region

    ''<summary>
    ''  Displays a marquee progress bar hosted in a taskbar button to show that an operation is ongoing
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    Public Sub StartMarquee(windowHandle As IntPtr)
        SetProgressState(windowHandle, TaskbarStates.Indeterminate)
    End Sub
    ''<summary>
    ''  Stops displaying progress on Taskbar.
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    Public Sub StopProgress(windowHandle As IntPtr)
        SetProgressState(windowHandle, TaskbarStates.NoProgress)
    End Sub

    ''<summary>
    ''  Shows a normal progress bar (green) in a taskbar button with the specified percentage completed of the 
    ''  full operation.
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    ''<param name="percentage">percentage of the progress done so far</param>
    Public Sub ShowProgress(windowHandle As IntPtr, percentage As Integer)
        ' The state is set to Normal first, so a bar left in NoProgress or Indeterminate shows
        ' the value.
        SetProgressState(windowHandle, TaskbarStates.Normal)
        ' Clamped to 0..100 before CULng, because a negative Integer would throw on
        ' conversion. For example, 150 shows as 100 and -5 shows as 0.
        SetProgressValue(windowHandle,
                         CULng(Math.Max(0, Math.Min(100, percentage))),
                         100UL)
    End Sub

    ''<summary>
    ''  Shows a error progress bar (red) in a taskbar button.
    ''  Use this to stop the current progress with an error.
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    Public Sub ShowError(windowHandle As IntPtr)
        SetProgressState(windowHandle, TaskbarStates.[Error])
    End Sub


    ''<summary>
    ''  Shows a paused progress bar (yellow) in a taskbar button.
    ''</summary>
    ''<param name="windowHandle">the current window handle (Me.Handle)</param>
    Public Sub ShowPaused(windowHandle As IntPtr)
        SetProgressState(windowHandle, TaskbarStates.Paused)
    End Sub

End Module
