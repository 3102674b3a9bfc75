''' <summary>
''' Holds a license plan, its expiry and key and device details, and derives status from them. A
''' Free plan or a missing expiry makes both IsActive and IsExpired False. Otherwise exactly one of
''' them is True, decided against UTC now, so ValidUntil is read as a UTC time.
''' </summary>
Public Class LicenseInfo

    Public Property Plan As AppLicensePlan = AppLicensePlan.Free

    Public Property ValidUntil As Date?

    Public Property LicenseKey As String

    Public Property DeviceName As String

    Public ReadOnly Property IsActive As Boolean
        Get
            Return Plan <> AppLicensePlan.Free AndAlso
                   ValidUntil.HasValue AndAlso
                   ValidUntil.Value > Date.UtcNow
        End Get
    End Property

    Public ReadOnly Property IsExpired As Boolean
        Get
            Return Plan <> AppLicensePlan.Free AndAlso
                   ValidUntil.HasValue AndAlso
                   ValidUntil.Value <= Date.UtcNow
        End Get
    End Property

    Public ReadOnly Property DaysRemaining As Integer
        Get
            ' A missing expiry counts as zero days, even for a Free plan.
            If Not ValidUntil.HasValue Then Return 0

            Dim TimeSpan As TimeSpan = ValidUntil.Value - Date.UtcNow
            ' Rounds up: 1.2 days left gives 2, 0.5 days past gives 0 and 1.5 days past gives -1.
            Return CInt(Math.Ceiling(TimeSpan.TotalDays))
        End Get
    End Property

End Class
