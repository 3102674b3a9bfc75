''' <summary>
''' アプリケーション実行中に有効だった検証済みライセンス状態を表します。
''' まだ期限内であればプランを引き続き適用し、期限を越えていれば自然にFree扱いに戻ります。
''' </summary>
Friend NotInheritable Class LicenseSession
    ''' <summary>
    ''' All values are fixed at construction; a session does not change as time passes, and it needs
    ''' a new instance to reflect a later time.
    ''' </summary>
    Public ReadOnly Property Plan As AppLicensePlan
    Public ReadOnly Property ValidUntil As DateTime?
    Public ReadOnly Property LicenseKey As String
    Public ReadOnly Property DeviceName As String
    Public ReadOnly Property IsActive As Boolean
    Public ReadOnly Property IsExpired As Boolean
    Public ReadOnly Property DaysRemaining As Integer

    Friend Sub New(verifiedLicense As LicenseInfo, checkedAtUtc As DateTime)
        If verifiedLicense Is Nothing Then Throw New ArgumentNullException(NameOf(verifiedLicense))

        Plan = verifiedLicense.Plan
        ValidUntil = verifiedLicense.ValidUntil
        LicenseKey = verifiedLicense.LicenseKey
        DeviceName = verifiedLicense.DeviceName
        ' IsActive and IsExpired are never both true, and both are false for Free or when
        ' ValidUntil is empty.
        IsActive = Me.Plan <> AppLicensePlan.Free AndAlso Me.ValidUntil.HasValue AndAlso Me.ValidUntil.Value > checkedAtUtc
        IsExpired = Me.Plan <> AppLicensePlan.Free AndAlso Me.ValidUntil.HasValue AndAlso Me.ValidUntil.Value <= checkedAtUtc
        If Me.ValidUntil.HasValue Then
            ' Rounded up: 36 hours left gives 2, and 30 hours past gives -1. Without ValidUntil
            ' the value stays 0.
            DaysRemaining = CInt(Math.Ceiling((Me.ValidUntil.Value - checkedAtUtc).TotalDays))
        End If
    End Sub
End Class
