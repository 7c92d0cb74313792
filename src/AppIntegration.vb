Imports Microsoft.Win32

''' <summary>
''' The program's place in Windows' start-up: a value under the user's Run key whose command line
''' starts it hidden in the tray.
''' </summary>
Public Class AppIntegration

    ''' <summary>
    ''' The argument that the Run entry passes; MainForm then starts hidden in the tray.
    ''' </summary>
    Public Const StartInTrayArgument As String = "--tray"

    Private Const RunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunValueName As String = "BrineLor"

    Public Shared Sub SetRunAtStartup(enabled As Boolean)
        Using key = Registry.CurrentUser.CreateSubKey(RunKeyPath)
            If enabled Then
                key.SetValue(RunValueName, $"""{Application.ExecutablePath}"" {StartInTrayArgument}")
            Else
                key.DeleteValue(RunValueName, False)
            End If
        End Using
    End Sub
End Class
