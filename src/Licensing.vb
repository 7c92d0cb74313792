Imports System.Globalization
Imports System.Security.Cryptography
Imports Microsoft.Win32

''' <summary>
''' The 30-day trial and the licence. The trial's first day is recorded once, at the first start,
''' under HKCU\Software\BrineLor. A licence key stored beside it counts only when its signature
''' verifies against the vendor's public key below; keys are signed with the vendor's private key,
''' which the program never holds.
''' </summary>
Public Class Licensing

    Private Const TrialDays As Integer = 30

    Private Const RegistryPath As String = "Software\BrineLor"
    Private Const TrialStartValue As String = "TrialStart"
    Private Const LicenseKeyValue As String = "LicenseKey"

    ''' <summary>
    ''' The vendor's RSA public key: modulus and exponent, Base64.
    ''' </summary>
    Private Const VendorModulus As String =
        "rBlstJpG70e/gfjbRhjpsnjw3YUB/Vaa/fW/cyVF3PL8uIAq/UwWvk/bZMBKy7fxYPo8JVgeXM7ZMMgD6dYTiPCf4yz7eykCNA4ICEry4FDDpR+/lt9f0fXZ+VbRuNajOMiUVpXT56IjAkqTmtzMjep0fqcW7NAlCPSY8awo/qSulg6FC6KLDkPK6GQQk9aKkrIItlgdbo3G4mJHZiBMhL9PADyD6hkYHxFQSGyNvHCTX82T28OG8yhjF3SICu6b7PHeiJD+4dGBEHDKXr35d0xk4sbdIjL2d+7PoS4zAUN2vDnnvuMjFgAWR4xmTeNQDhRyOfQ0jfdEaiys0SfkGQ=="
    Private Const VendorExponent As String = "AQAB"

    ''' <summary>
    ''' The recorded first start. Before CheckOnStartup has recorded one, the trial starts now.
    ''' </summary>
    Private Shared Function TrialStart() As Date
        Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, False)
            Dim text = TryCast(key?.GetValue(TrialStartValue), String)
            Dim start As Date
            If text IsNot Nothing AndAlso Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, start) Then Return start
        End Using
        Return Date.Now
    End Function

    Public Shared ReadOnly Property TrialEndDate As Date
        Get
            Return TrialStart().AddDays(TrialDays)
        End Get
    End Property

    Public Shared ReadOnly Property IsTrialExpired As Boolean
        Get
            Return Date.Now >= TrialEndDate
        End Get
    End Property

    ''' <summary>
    ''' Whole days left, a part day counting as one; 0 once the trial is over.
    ''' </summary>
    Public Shared ReadOnly Property TrialDaysRemaining As Integer
        Get
            Return Math.Max(0, CInt(Math.Ceiling((TrialEndDate - Date.Now).TotalDays)))
        End Get
    End Property

    ''' <summary>
    ''' A stored key is the licence text and its signature, both Base64, joined by a dot. Anything
    ''' that doesn't verify, malformed keys included, is unlicensed.
    ''' </summary>
    Public Shared Function IsLicensed() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, False)
                Dim parts = If(TryCast(key?.GetValue(LicenseKeyValue), String), "").Split("."c)
                If parts.Length <> 2 Then Return False
                Using rsa As New RSACryptoServiceProvider()
                    rsa.ImportParameters(New RSAParameters With {
                        .Modulus = Convert.FromBase64String(VendorModulus),
                        .Exponent = Convert.FromBase64String(VendorExponent)
                    })
                    Return rsa.VerifyData(Convert.FromBase64String(parts(0)), "SHA256", Convert.FromBase64String(parts(1)))
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the first start, then allows the start while the copy is licensed or the trial
    ''' runs. Otherwise it tells the user that the trial ended, and when, and returns False.
    ''' </summary>
    Public Shared Function CheckOnStartup() As Boolean
        Using key = Registry.CurrentUser.CreateSubKey(RegistryPath)
            If key.GetValue(TrialStartValue) Is Nothing Then
                key.SetValue(TrialStartValue, Date.Now.ToString("o", CultureInfo.InvariantCulture))
            End If
        End Using
        If IsLicensed() OrElse Not IsTrialExpired Then Return True
        ShowTrialEnded()
        Return False
    End Function

    Public Shared Sub ShowTrialEnded()
        MessageBox.Show($"Your BrineLor trial ended on {TrialEndDate.ToString("D")}." & Environment.NewLine &
                        "A licence is needed to go on switching profiles.",
                        "Trial ended", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
