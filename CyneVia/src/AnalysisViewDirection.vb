''' <summary>解析プレビューの視点方向。</summary>
Public Enum AnalysisViewDirection
    Top
    Front
    Right
    Left
    Back
    Bottom
    ''' <summary>
    ''' The toolbar's isometric button passes this value, and it resets the view rather than calling
    ''' SetView.
    ''' </summary>
    IsometricSE
    IsometricSW
    IsometricNE
    IsometricNW
End Enum
