Imports System.Runtime.InteropServices

''' <summary>
''' Per-monitor wallpapers through the shell's IDesktopWallpaper COM object. Monitors are named by
''' their device paths (the MONITORID strings that key Profile.WallpaperPaths), in the order the
''' shell enumerates them. Every call creates the object afresh, so a monitor plugged in since the
''' last call is seen.
''' </summary>
Public Class DesktopWallpaperApi

    ''' <summary>
    ''' The values of DESKTOP_WALLPAPER_POSITION, so a position passes to SetPosition unchanged.
    ''' </summary>
    Public Enum WallpaperPosition
        Center = 0
        Tile = 1
        Stretch = 2
        Fit = 3
        Fill = 4
        Span = 5
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Declared in the vtable order of shobjidl.h up to the last method called here; the two
    ''' background-colour methods only hold their slots.
    ''' </summary>
    <ComImport, Guid("B92B56A9-8B55-4E14-9A89-0199BBB6F93B"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IDesktopWallpaper
        Sub SetWallpaper(<MarshalAs(UnmanagedType.LPWStr)> monitorID As String, <MarshalAs(UnmanagedType.LPWStr)> wallpaper As String)
        Function GetWallpaper(<MarshalAs(UnmanagedType.LPWStr)> monitorID As String) As <MarshalAs(UnmanagedType.LPWStr)> String
        Function GetMonitorDevicePathAt(monitorIndex As UInteger) As <MarshalAs(UnmanagedType.LPWStr)> String
        Function GetMonitorDevicePathCount() As UInteger
        Function GetMonitorRECT(<MarshalAs(UnmanagedType.LPWStr)> monitorID As String) As RECT
        Sub SetBackgroundColor(color As UInteger)
        Function GetBackgroundColor() As UInteger
        Sub SetPosition(position As WallpaperPosition)
    End Interface

    ''' <summary>
    ''' The shell's DesktopWallpaper coclass; New calls CoCreateInstance with this CLSID.
    ''' </summary>
    <ComImport, Guid("C2CF3110-460E-4FC1-B9D0-8A1C0C9CC4BD")>
    Private Class DesktopWallpaperClass
    End Class

    Private Shared Function Create() As IDesktopWallpaper
        Return CType(New DesktopWallpaperClass(), IDesktopWallpaper)
    End Function

    ''' <summary>
    ''' The connected monitors' device paths; an empty list when the shell object can't be had.
    ''' </summary>
    Public Shared Function GetMonitorDevicePaths() As List(Of String)
        Dim paths As New List(Of String)
        Try
            Dim api = Create()
            For i As Integer = 0 To CInt(api.GetMonitorDevicePathCount()) - 1
                paths.Add(api.GetMonitorDevicePathAt(CUInt(i)))
            Next
        Catch
        End Try
        Return paths
    End Function

    ''' <summary>
    ''' The image on that monitor now, or "" when it can't be read. Per-monitor wallpapers don't
    ''' exist in a remote session, so there the one desktop wallpaper answers for every monitor.
    ''' </summary>
    Public Shared Function GetWallpaper(monitorId As String) As String
        If DesktopManager.IsRemoteSession() Then Return DesktopManager.GetCurrentWallpaper()
        Try
            Return If(Create().GetWallpaper(monitorId), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The monitor's rectangle on the virtual screen; Rectangle.Empty when it can't be read.
    ''' </summary>
    Public Shared Function GetMonitorRECT(monitorId As String) As Rectangle
        Try
            Dim r = Create().GetMonitorRECT(monitorId)
            Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
        Catch
            Return Rectangle.Empty
        End Try
    End Function

    ''' <summary>
    ''' False when the shell refuses, for example for a monitor that is no longer connected.
    ''' </summary>
    Public Shared Function SetWallpaper(monitorId As String, filePath As String) As Boolean
        Try
            Create().SetWallpaper(monitorId, filePath)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function SetPosition(position As WallpaperPosition) As Boolean
        Try
            Create().SetPosition(position)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
