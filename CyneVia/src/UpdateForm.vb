' Shows an UpdateService's state and re-reads it whenever the service raises Changed, which the
' service-taking constructor subscribes to. RefreshStatus copies version, status, progress and
' notes into the controls and enables the buttons. Check runs the service's check-and-download,
' Apply only raises ApplyRequested for the owner, and closing the form unsubscribes.
Imports RalveLin.UserInterface

Public Class UpdateForm

    Private ReadOnly service As UpdateService

    Public Event ApplyRequested()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Friend Sub New(ByVal value As UpdateService)
        Me.New()
        service = value
        AddHandler service.Changed, AddressOf RefreshStatus
        RefreshStatus()
    End Sub

    Private Sub RefreshStatus()

        If IsDisposed OrElse Disposing OrElse service Is Nothing Then
            Return
        End If

        VersionLabel.Text = DialogText.Get("現在のバージョン: ") &
            service.Version &
            If(DeploymentSettings.Current.TestBuild, DialogText.Get("（検証版）"), "")
        StatusLabel.Text = service.Status
        ' Clamping stops out-of-range service values, such as -5 or 120, from reaching the
        ' progress bar.
        DownloadProgress.Value = Math.Clamp(service.Progress, 0, 100)
        ' Turning CRLF and lone CR into LF first, then LF into CRLF, leaves every break as exactly
        ' one CRLF; replacing LF directly would turn CRLF into CR CR LF.
        NotesBox.Text = If(service.ReleaseNotes, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        CheckButton.Enabled = Not service.IsBusy
        ApplyButton.Enabled = service.CanApply

    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As EventArgs) Handles ApplyButton.Click

        RaiseEvent ApplyRequested()

    End Sub

    Private Sub LaterButton_Click(sender As Object, e As EventArgs) Handles LaterButton.Click

        Close()

    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)

        If service IsNot Nothing Then
            RemoveHandler service.Changed, AddressOf RefreshStatus
        End If

        MyBase.OnFormClosed(e)

    End Sub

    Private Async Sub CheckButton_Click(sender As Object, e As EventArgs) Handles CheckButton.Click
        If service Is Nothing Then
            Return
        End If
        Await service.CheckAndDownloadAsync()
    End Sub

End Class
