Imports RalveLin.UserInterface

Partial Public Class AnalysisForm
    Inherits Form

    ''' <summary>
    ''' Progress of the mesh worker. Called on the worker's thread; progressSink brings the text to
    ''' the status label on the UI thread while the run is active.
    ''' </summary>
    Private Sub ShowMeshProgress(message As String)
        progressSink?.Report(DialogText.Get("メッシュ作成中：") & message)
    End Sub

    ''' <summary>
    ''' Progress of the solver worker, shown like the mesh progress.
    ''' </summary>
    Private Sub ShowSolveProgress(message As String)
        progressSink?.Report(DialogText.Get("解析中：") & message)
    End Sub

    ''' <summary>
    ''' Plain status text from a worker (contact detection), shown as it is.
    ''' </summary>
    Private Sub WriteStatus(message As String)
        progressSink?.Report(message)
    End Sub

End Class
