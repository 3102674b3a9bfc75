''' <summary>解析プレビューの拡大・移動・全体表示（2D・3D共通）。</summary>
Public Interface IAnalysisViewNavigation
    Sub FitView()
    Sub ZoomBy(factor As Double)
    ''' <summary>
    ''' The pan offsets are Single values, while ZoomBy takes its factor as a Double.
    ''' </summary>
    Sub PanBy(dx As Single, dy As Single)
End Interface
