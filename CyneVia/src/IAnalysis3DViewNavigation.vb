''' <summary>3D解析プレビューの視点切替。</summary>
Public Interface IAnalysis3DViewNavigation
    Sub ResetView()
    ''' <summary>
    ''' Takes the target direction as an AnalysisViewDirection value, while ResetView takes no
    ''' argument.
    ''' </summary>
    Sub SetView(direction As AnalysisViewDirection)
End Interface
