' Shows the current license state and lets the user activate or return a key. Load, a successful
' activation and every deactivation all end in RefreshLicenseDisplay, which reads the shared
' session and sets the plan label, the expiry, the key box and which of the two action buttons is
' enabled. Activation and deactivation are awaited through the form's LicenseManager instance.
' Each handler disables its own button while its call runs, so the user cannot start a second
' request.
Imports RalveLin.UserInterface

Public Class LicenseForm
    ' ライセンスマネージャー（非同期処理を担います）
    Private ReadOnly _licManager As New LicenseManager()

    Private Sub LicenseForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 起動時に現在の状態を表示
        RefreshLicenseDisplay()
    End Sub

    ''' <summary>
    ''' 現在のプラン状況を画面に反映します
    ''' </summary>
    Private Sub RefreshLicenseDisplay()
        ' The session is read from the type's shared CurrentSession property, not from the
        ' _licManager field. The display therefore shows whatever that property holds after the
        ' instance's calls finish.
        Dim session As LicenseSession = LicenseManager.CurrentSession

        ' 変数 currentPlan に値を代入（IsActiveがFalseなら無条件で FREE）
        Dim currentPlan As AppLicensePlan =
        If(session.IsActive, session.Plan, AppLicensePlan.FREE)

        ' Select Caseによる振り分け
        Select Case currentPlan

            ' --- パターンA: STD ---
            Case AppLicensePlan.STD
                lblCurrentPlan.Text = DialogText.Get("現在のプラン: Standard (STD) 版")
                lblCurrentPlan.ForeColor = Color.DodgerBlue

                ' This expects an active STD session to carry an expiry, because .Value throws on
                ' an empty nullable. The date is converted to local time before it is formatted as
                ' year/month/day.
                lblExpiry.Text = DialogText.Format("有効期限: {0:yyyy/MM/dd}", session.ValidUntil.Value.ToLocalTime())

                ' If the session has no key, whatever is already in the text box stays there.
                If Not String.IsNullOrEmpty(session.LicenseKey) Then
                    txtLicenseKey.Text = session.LicenseKey
                End If

                ' ボタン制御: STDならActivate不可、Deactivate可
                btnActivate.Enabled = False
                btnDeactivate.Enabled = True

                ' --- パターンB: PRO ---
            Case AppLicensePlan.PRO
                lblCurrentPlan.Text = DialogText.Get("現在のプラン: PRO 版")
                lblCurrentPlan.ForeColor = Color.Purple

                lblExpiry.Text = DialogText.Format("有効期限: {0:yyyy/MM/dd}", session.ValidUntil.Value.ToLocalTime())

                If Not String.IsNullOrEmpty(session.LicenseKey) Then
                    txtLicenseKey.Text = session.LicenseKey
                End If

                ' ボタン制御: PROならActivate不可、Deactivate可
                btnActivate.Enabled = False
                btnDeactivate.Enabled = True

                ' --- パターンC: FREE（未認証/失効中） ---
            Case Else ' FREE または 他の未定義値
                ' An active session whose plan is neither STD nor PRO also lands here and is shown
                ' as Free.
                lblCurrentPlan.Text = DialogText.Get("現在のプラン: Free 版")
                lblCurrentPlan.ForeColor = Color.Gray

                ' FREEの場合は「常にリセット」
                lblExpiry.Text = DialogText.Get("有効期限: なし")
                txtLicenseKey.Text = ""

                ' ボタン制御: FREEならActivate可、Deactivate不可
                btnActivate.Enabled = True
                btnDeactivate.Enabled = False
        End Select
    End Sub

    ' フォームを閉じる
    Private Sub btn_close_Click(sender As Object, e As EventArgs) Handles btn_close.Click
        Me.Close()
    End Sub

    ' --- 認証ボタン押下 ---
    Private Async Sub btnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        ' Trimming makes input that is only whitespace count as empty.
        Dim key = txtLicenseKey.Text.Trim()
        If String.IsNullOrEmpty(key) Then
            MessageBox.Show(DialogText.Get("ライセンスキーを入力してください。"), DialogText.Get("入力エラー"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The button is enabled again whatever the result. On success, the refresh then disables
        ' it again if the plan is now STD or PRO.
        btnActivate.Enabled = False
        Dim res = Await _licManager.ActivateAsync(key)
        btnActivate.Enabled = True

        If res.Success Then
            MessageBox.Show(res.Message, DialogText.Get("認証成功"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            RefreshLicenseDisplay()
        Else
            MessageBox.Show(res.Message, DialogText.Get("認証エラー"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ' --- 返却ボタン押下 ---
    Private Async Sub btnDeactivate_Click(sender As Object, e As EventArgs) Handles btnDeactivate.Click
        ' The key comes from the text box, which the refresh fills for STD and PRO sessions.
        ' Unlike activation, an empty key is not checked here.
        Dim key = txtLicenseKey.Text.Trim()
        btnDeactivate.Enabled = False
        Dim res = Await _licManager.DeactivateAsync(key)
        btnDeactivate.Enabled = True

        ' The information icon is used for every outcome, and the display is refreshed even if the
        ' return failed.
        MessageBox.Show(res.Message, DialogText.Get("ライセンス返却"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        RefreshLicenseDisplay()
    End Sub

End Class
