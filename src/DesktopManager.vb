Imports System.Runtime.InteropServices

Public Class HotkeyBinding
    Public Property Modifiers As Integer
    Public Property KeyCode As Integer

    ''' <summary>
    ''' Modifier bits follow the Win32 hotkey flags (1 Alt, 2 Ctrl, 4 Shift, 8 Win) but print as
    ''' Ctrl, Alt, Shift, Win. For example, Modifiers 3 with Keys.F5 gives "Ctrl+Alt+F5".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' A zero key shows "(none)" even when modifiers are set.
        If KeyCode = 0 Then Return "(none)"
        Dim parts As New List(Of String)
        If (Modifiers And HotkeyManager.MOD_CONTROL) <> 0 Then parts.Add("Ctrl")
        If (Modifiers And HotkeyManager.MOD_ALT) <> 0 Then parts.Add("Alt")
        If (Modifiers And HotkeyManager.MOD_SHIFT) <> 0 Then parts.Add("Shift")
        If (Modifiers And HotkeyManager.MOD_WIN) <> 0 Then parts.Add("Win")
        parts.Add(CType(KeyCode, Windows.Forms.Keys).ToString())
        Return String.Join("+", parts)
    End Function
End Class

Public Class DesktopManager

    Private Declare Auto Function SystemParametersInfo Lib "user32.dll" ( _
        ByVal uAction As Integer, _
        ByVal uParam As Integer, _
        ByVal lpvParam As String, _
        ByVal fuWinIni As Integer) As Integer

    <DllImport("user32.dll")>
    Private Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("shell32.dll")>
    Private Shared Sub SHChangeNotify(ByVal wEventId As Integer, ByVal uFlags As UInteger, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)
    End Sub

    Private Const SPI_SETDESKWALLPAPER As Integer = 20
    Private Const SPIF_UPDATEINIFILE As Integer = 1
    Private Const SPIF_SENDCHANGE As Integer = 2

    ' Desktop path notifications
    Private Const SHCNE_UPDATEDIR As Integer = &H1000
    Private Const SHCNE_ASSOCCHANGED As Integer = &H8000000
    Private Const SHCNF_IDLIST As UInteger = &H0
    Private Const SHCNF_PATHW As UInteger = &H5
    Private Const SHCNF_FLUSH As UInteger = &H1000

    Private Const SM_REMOTESESSION As Integer = &H1000

    Public Shared Function IsRemoteSession() As Boolean
        Try
            Return GetSystemMetrics(SM_REMOTESESSION) <> 0
        Catch
            ' A failed call counts as a local session.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Set the desktop wallpaper
    ''' </summary>
    Public Shared Function SetWallpaper(ByVal filePath As String) As Boolean
        ' Missing or empty paths return False without calling the API, so False covers both a bad
        ' path and an API failure.
        If String.IsNullOrEmpty(filePath) OrElse Not IO.File.Exists(filePath) Then
            Return False
        End If
        ' UPDATEINIFILE keeps the wallpaper in the user profile, and SENDCHANGE broadcasts the
        ' change to running windows.
        Return SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, filePath, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE) <> 0
    End Function

    ''' <summary>
    ''' Get the current wallpaper path
    ''' </summary>
    Public Shared Function GetCurrentWallpaper() As String
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", False)
                ' An empty string means the key, the value or the read itself is missing, so
                ' callers cannot tell these apart.
                If key Is Nothing Then Return ""
                Dim wallpaper As Object = key.GetValue("Wallpaper")
                If wallpaper IsNot Nothing Then
                    Return wallpaper.ToString()
                End If
                Return ""
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Get the current desktop folder path
    ''' </summary>
    Public Shared Function GetDesktopFolderPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
    End Function

    ''' <summary>
    ''' Notify the shell that the desktop folder has changed
    ''' </summary>
    Public Shared Sub RefreshDesktop()
        ' Use SHChangeNotify to notify the system that the desktop folder has changed
        Dim desktopPath As IntPtr = Marshal.StringToHGlobalUni(GetDesktopFolderPath())

        Try
            ' Notify the shell that the desktop folder has been updated
            SHChangeNotify(SHCNE_UPDATEDIR, SHCNF_PATHW, desktopPath, IntPtr.Zero)

            ' Also send an association changed notification
            SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
        Finally
            Marshal.FreeHGlobal(desktopPath)
        End Try
    End Sub

    ''' <summary>
    ''' Restart Windows Explorer by waiting for the process to exit and restart itself
    ''' </summary>
    ''' <param name="waitForRestart">If True, wait for explorer.exe to restart before returning</param>
    Public Shared Sub RestartExplorer(Optional ByVal waitForRestart As Boolean = True)
        ' Kill all explorer processes and let Windows restart them
        For Each proc As Process In Process.GetProcessesByName("explorer")
            Try
                proc.Kill()
                proc.WaitForExit(3000)
            Catch
            End Try
        Next

        ' This pause lets an automatic relaunch appear before the loop below starts another shell.
        System.Threading.Thread.Sleep(500)

        ' Check if explorer restarted itself
        Dim retryCount As Integer = 0
        ' At most 10 tries, 500 ms apart, about 5 s. If explorer is still absent, the method
        ' returns without error.
        While Process.GetProcessesByName("explorer").Length = 0 AndAlso retryCount < 10
            Try
                Process.Start("explorer.exe")
            Catch
            End Try
            System.Threading.Thread.Sleep(500)
            retryCount += 1
        End While

        If waitForRestart Then
            ' This polls up to 20 times at 250 ms, then gives 500 ms more once a process exists.
            For i As Integer = 0 To 19
                If Process.GetProcessesByName("explorer").Length > 0 Then
                    System.Threading.Thread.Sleep(500)
                    Exit For
                End If
                System.Threading.Thread.Sleep(250)
            Next
        End If
    End Sub

End Class
