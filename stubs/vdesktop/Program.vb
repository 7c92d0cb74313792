Imports Microsoft.Win32

''' <summary>
''' Stand-in for Windows' virtual desktops: "vdesktop name" makes the desktop of that name current,
''' creating it when there is none, and records it in HKCU as Windows does: CurrentVirtualDesktop
''' (the desktop GUID's 16 bytes) under Explorer\VirtualDesktops and the desktop's Name under
''' VirtualDesktops\Desktops\{GUID}. A running program's VirtualDesktopWatcher then sees the change.
''' </summary>
Module Program
    Private Const VirtualDesktopsPath As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\VirtualDesktops"

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: vdesktop <desktop name>")
            Return 2
        End If
        Dim name = String.Join(" ", args)
        Using desktops = Registry.CurrentUser.CreateSubKey(VirtualDesktopsPath & "\Desktops")
            Dim id = Guid.Empty
            For Each subKeyName In desktops.GetSubKeyNames()
                Using desktop = desktops.OpenSubKey(subKeyName)
                    If String.Equals(TryCast(desktop.GetValue("Name"), String), name, StringComparison.Ordinal) Then
                        id = New Guid(subKeyName)
                    End If
                End Using
            Next
            If id = Guid.Empty Then
                id = Guid.NewGuid()
                Using desktop = desktops.CreateSubKey("{" & id.ToString().ToUpperInvariant() & "}")
                    desktop.SetValue("Name", name)
                End Using
            End If
            Using virtualDesktops = Registry.CurrentUser.CreateSubKey(VirtualDesktopsPath)
                virtualDesktops.SetValue("CurrentVirtualDesktop", id.ToByteArray(), RegistryValueKind.Binary)
            End Using
            Console.WriteLine($"Current virtual desktop: {name} {{{id.ToString().ToUpperInvariant()}}}")
        End Using
        Return 0
    End Function
End Module
