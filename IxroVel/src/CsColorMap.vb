' Loads a color table from a comma-separated text resource embedded in the executing assembly when
' it is constructed, and then maps a numeric ID to a Color through GET_COLOR. The constructor
' reports a missing assembly or resource only by setting pIsError; it throws no exception.
' GET_COLOR searches the DATA array that the constructor filled.
Imports System.Reflection
Imports System.IO


Public Class CsColorMap
    Public pIsError As Boolean = False
    Public Structure S_DATA
        Public ID As Integer
        Public R As Integer
        Public G As Integer
        Public B As Integer
    End Structure
    Public DATA() As S_DATA
    Public SelectID As Integer = 0

    Public Sub New(ByVal Name As String)
        Dim RC As String = "IxroVel." & Name
        Dim asm As Assembly
        Try
            asm = Assembly.GetExecutingAssembly()
        Catch ex As Exception
            pIsError = True
            Return
        End Try
        Dim Strm As Stream = asm.GetManifestResourceStream(RC)
        ' When the resource is missing, the constructor exits at once and DATA is never assigned.
        If Strm Is Nothing Then pIsError = True : Exit Sub
        Dim Reader As StreamReader = New StreamReader(Strm, System.Text.Encoding.GetEncoding("utf-8"))
        If Reader Is Nothing Then pIsError = True : Exit Sub
        Dim Roop As Integer = 0
        Dim sp As String()
        Do While Reader.Peek <> -1
            ' The array grows by one element for each line read, so DATA ends with exactly one
            ' entry per line, indexed by Roop.
            ReDim Preserve DATA(Roop)

            ' Column 0 holds the ID and columns 8 to 10 hold R, G and B. A missing column or
            ' non-numeric text is caught and becomes 0. For example, the line "5,x" yields ID 5
            ' with black (0,0,0).
            sp = Split(Reader.ReadLine(), ",")
            Try
                DATA(Roop).ID = Convert.ToInt32(sp(0))
            Catch ex As Exception
                DATA(Roop).ID = 0
            End Try
            Try
                DATA(Roop).R = Convert.ToInt32(sp(8))
            Catch ex As Exception
                DATA(Roop).R = 0
            End Try
            Try
                DATA(Roop).G = Convert.ToInt32(sp(9))
            Catch ex As Exception
                DATA(Roop).G = 0
            End Try
            Try
                DATA(Roop).B = Convert.ToInt32(sp(10))
            Catch ex As Exception
                DATA(Roop).B = 0
            End Try
            Roop += 1
        Loop
        Reader.Close()
    End Sub

    Public Function GET_COLOR(ByVal No As Integer, Optional Alp As Integer = 255) As Color
        ' IDs above 255 return white, and ID 7 is always black whatever the table says. For any
        ' other ID, the first entry that matches wins. An ID with no match gives opaque white, and
        ' Alp is not applied to it.
        If No > 255 Then Return Color.White
        Dim RET_COLOR As Color = Color.White
        If No = 7 Then Return Color.FromArgb(Alp, 0, 0, 0)
        For Ct As Integer = 0 To DATA.Length - 1
            If DATA(Ct).ID = No Then
                RET_COLOR = Color.FromArgb(Alp, DATA(Ct).R, DATA(Ct).G, DATA(Ct).B)
                Exit For
            End If
        Next
        Return RET_COLOR
    End Function


End Class
