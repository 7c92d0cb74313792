''' <summary>
''' Read-only shared pass-through to Licensing for the trial date, days left and startup check;
''' IsExpired is False whenever IsLicensed() returns true.
''' </summary>
Public Class TrialExpiry
    Public Shared ReadOnly Property ExpiryDate As Date
        Get
            Return Licensing.TrialEndDate
        End Get
    End Property

    Public Shared ReadOnly Property IsExpired As Boolean
        Get
            Return If(Licensing.IsLicensed(), False, Licensing.IsTrialExpired)
        End Get
    End Property

    Public Shared ReadOnly Property DaysRemaining As Integer
        Get
            Return Licensing.TrialDaysRemaining
        End Get
    End Property

    Public Shared Function CheckOnStartup() As Boolean
        Return Licensing.CheckOnStartup()
    End Function
End Class
