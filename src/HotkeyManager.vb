' Registers system-wide hotkeys against a hidden native window and turns each received hotkey
' message back into the profile string it was registered with. Register hands out increasing IDs
' and records only successful bindings. The window's WndProc passes the message's WParam ID to
' OnHotkeyMessage, which raises HotkeyPressed. Dispose unregisters every binding before destroying
' the window.
Imports System.Runtime.InteropServices

''' <summary>
''' System-wide global hotkey registration via RegisterHotKey. Allocates
''' each binding an int ID, intercepts WM_HOTKEY (0x0312) on a hidden
''' message window, and raises HotkeyPressed(profileId).
''' </summary>
Public Class HotkeyManager
    Implements IDisposable

    ''' <summary>
    ''' Modifier flags can be combined with Or and are passed unchanged to RegisterHotKey.
    ''' </summary>
    Public Const MOD_ALT As Integer = &H1
    Public Const MOD_CONTROL As Integer = &H2
    Public Const MOD_SHIFT As Integer = &H4
    Public Const MOD_WIN As Integer = &H8
    Private Const WM_HOTKEY As Integer = &H312

    Public Event HotkeyPressed(profileId As String)

    Private ReadOnly _window As MessageWindow
    Private ReadOnly _bindings As New Dictionary(Of Integer, String)()
    Private _nextId As Integer = 1

    <DllImport("user32.dll")>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    Public Sub New()
        _window = New MessageWindow(AddressOf OnHotkeyMessage)
    End Sub

    Public Function Register(profileId As String, modifiers As Integer, keyCode As Integer) As Boolean
        ' A zero key code is rejected before any ID is used.
        If keyCode = 0 Then Return False
        ' The ID is taken before the call, so a failed registration still advances the counter.
        ' IDs are not reused within one instance.
        Dim id As Integer = _nextId
        _nextId += 1
        If RegisterHotKey(_window.Handle, id, modifiers, keyCode) Then
            _bindings(id) = profileId
            Return True
        End If
        Return False
    End Function

    Public Sub UnregisterAll()
        ' Return values are ignored, and the dictionary is cleared whatever happens.
        For Each id In _bindings.Keys.ToList()
            UnregisterHotKey(_window.Handle, id)
        Next
        _bindings.Clear()
    End Sub

    Private Sub OnHotkeyMessage(id As Integer)
        Dim profileId As String = Nothing
        ' IDs without a binding are ignored.
        If _bindings.TryGetValue(id, profileId) Then
            RaiseEvent HotkeyPressed(profileId)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UnregisterAll()
        _window.DestroyHandle()
    End Sub

    Private Class MessageWindow
        Inherits NativeWindow

        Private ReadOnly _callback As Action(Of Integer)

        Public Sub New(callback As Action(Of Integer))
            _callback = callback
            ' No window styles are set, so the window is never shown and exists only to receive
            ' messages on the thread that created it.
            CreateHandle(New CreateParams() With {.Caption = ""})
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_HOTKEY Then
                _callback(m.WParam.ToInt32())
            End If
            ' Every message, including WM_HOTKEY, still goes to the base handler.
            MyBase.WndProc(m)
        End Sub
    End Class
End Class
