Module GL
    ''' <summary>
    ''' Declared without As, so it is typed Object and holds the title string.
    ''' </summary>
    Friend G_PROG_TITLE = "CyneVia"

    ''' <summary>
    ''' OK ボタンフラグ [true=OK/false=BREAK]
    ''' </summary>
    Friend pOK_FLG As Boolean

    ''' <summary>
    ''' [ByBlock] 用色計算色
    ''' </summary>
    Friend pColor_base As Color    ' ※ 未使用

    Friend ByVisible As Boolean = True  ' [ByVisible = Color 50%]
    Friend BW_MODE As Boolean = False   ' 印刷色切り替え中

    ''' <summary>
    ''' 選択色_No
    ''' </summary>
    Friend pCOLOR_NO As Integer


End Module
