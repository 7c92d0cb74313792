Imports System.ComponentModel
Imports Microsoft.Win32

' ══════════════════════════════════════════════════════════════════════════════
' VirtualDesktopWatcher.vb
'
' Purpose:
'   Watches which virtual desktop the user is currently on by polling the
'   registry, and fires a DesktopChanged event whenever the desktop ID changes.
'   This class is READ-ONLY: it reads registry values and fires events.
'
'   The current desktop GUID is read from HKCU, first under
'     Explorer\VirtualDesktops
'   and otherwise under
'     Explorer\SessionInfo\<SessionID>\VirtualDesktops
'   Desktop names are read from Explorer\VirtualDesktops\Desktops\{GUID} \ Name.
' ══════════════════════════════════════════════════════════════════════════════
Public Class VirtualDesktopWatcher
    Implements IDisposable

    ' ── Events ──────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Raised whenever CurrentVirtualDesktop registry value changes.
    ''' Identifies the new desktop via the GUID and its optional friendly name.
    ''' </summary>
    Public Event DesktopChanged(desktopId As Guid, desktopName As String)

    ' ── Constants ────────────────────────────────────────────────────────────

    ''' <summary>Poll interval in milliseconds.</summary>
    Private Const PollIntervalMs As Integer = 300

    ''' <summary>Paths under HKCU for the current desktop GUID.
    ''' Same value name under both.</summary>
    Private Const VDPath_Win11 As String =
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\VirtualDesktops"

    Private Const VDPath_Win10 As String =
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\SessionInfo\{0}\VirtualDesktops"

    Private Const CurrentValueName As String = "CurrentVirtualDesktop"

    ' Registry path where per-desktop display data is stored.
    Private Const DesktopsSubPath As String =
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\VirtualDesktops\Desktops"

    ' ── Private State ────────────────────────────────────────────────────────

    Private ReadOnly _pollTimer     As Timer
    ''' <summary>
    ''' Guid.Empty means "no id read". Every failed or missing read returns it, and OnTick never
    ''' stores it as the baseline.
    ''' </summary>
    Private _lastSeenDesktopId As Guid = Guid.Empty
    Private _firstReadComplete As Boolean = False
    Private _disposed       As Boolean = False

    ' ── Public methods ──────────────────────────────────────────────────────

    ''' <summary>Creates a watcher.</summary>
    Public Sub New()
        ' The Tick event is delivered through the message loop of the creating thread, so
        ' DesktopChanged is raised on that thread.
        _pollTimer = New Timer() With {.Interval = PollIntervalMs}
        AddHandler _pollTimer.Tick, AddressOf OnTick
    End Sub

    ''' <summary>
    ''' The <paramref name="hostForm"/> parameter is accepted for backwards
    ''' compatibility but is not used; the watcher needs no window handle.
    ''' </summary>
    Public Sub New(hostForm As Form)
        Me.New()   ' hostForm intentionally ignored
    End Sub

    ''' <summary>Starts polling.</summary>
    Public Sub Start()
        ' Once the watcher is disposed, Start does nothing.
        If _disposed Then Return
        _pollTimer.Start()
    End Sub

    ''' <summary>Stops polling.</summary>
    Public Sub [Stop]()
        ' Stopping keeps the baseline. A desktop switch made while stopped is reported on the
        ' first tick after Start.
        _pollTimer.Stop()
    End Sub

    ''' <summary>Returns the current desktop's friendly name straight from the registry.</summary>
    Public Function GetCurrentDesktopName() As String
        Dim id = QueryCurrentDesktopId()
        ' Returns an empty string when neither registry location yields an id.
        If id = Guid.Empty Then Return ""
        Return GetDesktopNameFromRegistry(id)
    End Function

    ''' <summary>
    ''' Reads the friendly name for <paramref name="desktopId"/> from the
    ''' registry. Returns an empty string if not found.
    ''' </summary>
    Public Shared Function GetDesktopNameFromRegistry(desktopId As Guid) As String
        Try
            ' Desktops live under: Desktops\{GUID} (braced, uppercase)
            Dim subKey = $"{DesktopsSubPath}\{{{desktopId.ToString().ToUpperInvariant()}}}"
            Using key = Registry.CurrentUser.OpenSubKey(subKey, False)
                If key Is Nothing Then Return ""
                Dim nameValue = key.GetValue("Name")
                If nameValue Is Nothing Then Return ""
                Return nameValue.ToString()
            End Using
        Catch
            Return ""
        End Try
    End Function

    ' ── Polling ─────────────────────────────────────────────────────────────

    Private Sub OnTick(sender As Object, e As EventArgs)
        Try
            Dim id = QueryCurrentDesktopId()
            ' An unreadable tick leaves the baseline untouched, so a brief read failure never
            ' produces a change event.
            If id = Guid.Empty Then Return

            ' First tick: seed the baseline silently without raising an event.
            If Not _firstReadComplete Then
                _lastSeenDesktopId = id
                _firstReadComplete = True
                Return
            End If

            If id = _lastSeenDesktopId Then Return

            ' The baseline is updated before raising the event. If a handler throws, the exception
            ' is swallowed and the same change is not reported again on the next tick.
            _lastSeenDesktopId = id

            Dim name = GetDesktopNameFromRegistry(id)
            ' The name is empty when the desktop key has no Name value.
            RaiseEvent DesktopChanged(id, name)
        Catch ex As Exception
            ' Do not let an exception in a timer tick tear down the app.
        End Try
    End Sub

    Private Function QueryCurrentDesktopId() As Guid
        ' Method 1: direct HKCU path.
        Dim id = TryReadGuid(Registry.CurrentUser, VDPath_Win11, CurrentValueName)
        ' The direct path takes priority; the session path is read only when the direct path
        ' yields no usable id.
        If id <> Guid.Empty Then Return id

        ' Method 2: session-scoped path.
        Try
            ' The session id fills the {0} placeholder, e.g. session 1 gives
            ' SessionInfo\1\VirtualDesktops.
            Dim sid = Process.GetCurrentProcess().SessionId
            Dim sessionPath = String.Format(VDPath_Win10, sid)
            id = TryReadGuid(Registry.CurrentUser, sessionPath, CurrentValueName)
            If id <> Guid.Empty Then Return id
        Catch
        End Try

        Return Guid.Empty
    End Function

    Private Shared Function TryReadGuid(hive As RegistryKey, subKey As String, valueName As String) As Guid
        Try
            Using k = hive.OpenSubKey(subKey, False)
                If k Is Nothing Then Return Guid.Empty
                Dim bytes = TryCast(k.GetValue(valueName), Byte())
                ' Only a binary value of exactly 16 bytes is accepted; any other type or length
                ' counts as absent. The Guid(Byte()) constructor reads the first three fields
                ' little-endian.
                If bytes Is Nothing OrElse bytes.Length <> 16 Then Return Guid.Empty
                Return New Guid(bytes)
            End Using
        Catch
            Return Guid.Empty
        End Try
    End Function

    ' ── IDisposable ──────────────────────────────────────────────────────────

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set first so that a second Dispose returns early and Start becomes a no-op.
        _disposed = True
        Try
            _pollTimer.Stop()
            _pollTimer.Dispose()
        Catch
        End Try
    End Sub
End Class
