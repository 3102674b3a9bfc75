' Declares the private enums that fmMain uses to tell apart the numbered sub-modes of its drawing
' and editing commands, alongside a separate helper class for document window bounds. That helper
' turns a rectangle into a comma-separated text argument and reads it back from a command line. It
' also computes where a window goes, either by clamping given bounds into a work area or by
' offsetting a new window diagonally from an existing one. Neither part keeps any state between
' calls.
Imports Krypton.Toolkit

Partial Public Class fmMain
    Inherits KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler


    ''' <summary>
    ''' None of the enums here assign values, so members count up from zero in declaration order;
    ''' inserting or reordering a member renumbers every member after it.
    ''' </summary>
    Private Enum RectMode
        Rect1
        Rect2
        Rect3
        Rect4
        Rect5
        Rect6
    End Enum

    Private Enum WPMode
        WP1
        WP2
        WP3
        WP4
        WP5
        WP6
        WP7
        WP8
        WP9
        WP10
        WP11
        WP12
        WP13
        WP14
        WP15
        WP16
        WP17
        WP18
    End Enum

    Private Enum MEN3DMode
        MEN3D1
        MEN3D2
        MEN3D3
        MEN3D4
        MEN3D5
        MEN3D6
        MEN3D7
        MEN3D8
    End Enum

    Private Enum DANMEN3DMode
        DANMEN3D1
        DANMEN3D2
        DANMEN3D3
        DANMEN3D4
    End Enum
    Private Enum FILLET3DMode
        FILLET1
        FILLET2
        FILLET3
        FILLET4
    End Enum

    ''' <summary>
    ''' As Integer only restates the default underlying type; counting from zero,
    ''' TangentCenterCurveRadius is 9, right after Circle9 at 8.
    ''' </summary>
    Private Enum CircleMode As Integer
        Circle1
        Circle2
        Circle3
        Circle4
        Circle5
        Circle6
        Circle7
        Circle8
        Circle9
        TangentCenterCurveRadius    'Tangent center of circle tangent to the curve
    End Enum

    Private Enum MENMode
        MEN1
        MEN2
        MEN3
        MEN4
        MEN5
        MEN6
        MEN7
    End Enum

    Private Enum SECTIONMode
        SECTION1
        SECTION2
        SECTION3
    End Enum

    Private Enum BOXMode
        BOX1
        BOX2
        BOX3
        BOX4
        BOX5
    End Enum

    Private Enum BLOCKMode
        BLOCK1
        BLOCK2
        BLOCK3
        BLOCK4
        BLOCK5
    End Enum

    Private Enum ELLMode
        ELL1
        ELL2
    End Enum

    Private Enum EARCMode
        ELLA1
        ELLA2
    End Enum

    Private Enum SplineMode
        SPLINE1
        SPLINE2
        SPLINE3
        SPLINE4
        SPLINE5
    End Enum

    Private Enum KLineMode
        KLine1
        KLine2
        KLine3
        KLine4
        KLine5
        KLine6
        KLine7
        KLine8
        KLine9
        KLine10
        KLine11
        KLine12
    End Enum

    Private Enum LDMode
        LD1
        LD2
        LD3
        LD4
        LD5
        LD6
        LD7
        SurfaceLabel    'ID02
    End Enum

    ''' <summary>
    ''' FILLET1 to FILLET4 also exist in FILLET3DMode, so uses must qualify them by enum type.
    ''' </summary>
    Private Enum FILLETMode
        FILLET1
        FILLET2
        FILLET3
        FILLET4
        FILLET5
        FILLET6
    End Enum

    Private Enum TRIMMode
        TRIM1
        TRIM2
        TRIM3
        TRIM4
        TRIM5
        TRIM6
        TRIM7
        TRIM8
        TRIM9
    End Enum

    Private Enum DIMMode3
        DIM1
        DIM2
        DIM3
        DIM4
        DIM5
        DIM6
        DIM7
        DIM8
        DIM9
        DIM10
    End Enum

    Private Enum HATMode
        HAT1
        HAT2
        HAT3
        HAT4
        HAT5
        HAT6
    End Enum

    Private Enum LineMode
        Line1
        Line2
        Line3
        Line4
        Line5
        Line6
        Line7
        Line8
        Line9
        Line10
        Line11
        Line12
        Line13
        CenterMark
        CenterBetween
    End Enum

    Private Enum EXMode
        EX1
        EX2
        EX3
        EX4
        EX5
    End Enum

    Private Enum ArcMode
        Arc1
        Arc2
        Arc3
        Arc4
        Arc5
        Arc6
        Arc7
        Arc8
    End Enum

    Private Enum PRMode
        PR1
    End Enum

    Private Enum ARRAYMode
        ARRAY1
        ARRAY2
    End Enum

    Private Enum TEXTMode
        TEXT1
        TEXT2
        TEXT3
        TEXT4
    End Enum

    Private Enum TenMode
        POINT1
        POINT2
    End Enum

End Class

Friend NotInheritable Class DocumentWindowPlacement
    Friend Const BoundsArgument As String = "--window-bounds"

    ''' <summary>
    ''' Shrinks the size to fit the area, with a minimum of 1, then slides the position so the whole
    ''' rectangle lies inside; for example, bounds at X 1900 with width 800 in a 1920-wide area
    ''' starting at 0 moves to X 1120.
    ''' </summary>
    Friend Shared Function Fit(ByVal bounds As Rectangle, ByVal area As Rectangle) As Rectangle
        Dim width As Integer = Math.Clamp(bounds.Width, 1, area.Width)
        Dim height As Integer = Math.Clamp(bounds.Height, 1, area.Height)
        Dim x As Integer = Math.Clamp(bounds.X, area.Left, area.Right - width)
        Dim y As Integer = Math.Clamp(bounds.Y, area.Top, area.Bottom - height)
        Return New Rectangle(x, y, width, height)
    End Function

    ''' <summary>
    ''' Places a window one step down and right of the current one; ordinal picks how many steps,
    ''' and both it and stepSize are raised to at least 1.
    ''' </summary>
    Friend Shared Function Cascade(ByVal current As Rectangle, ByVal restored As Rectangle, ByVal maximized As Boolean, ByVal area As Rectangle,
                                   ByVal stepSize As Integer, ByVal ordinal As Integer) As Rectangle
        stepSize = Math.Max(1, stepSize)
        ordinal = Math.Max(1, ordinal)
        ' A maximized window's current size fills the area, so its restored size is used when that
        ' size is valid.
        Dim source As Rectangle = If(maximized AndAlso restored.Width > 0 AndAlso restored.Height > 0, restored, current)
        ' Leaving stepSize spare keeps at least one step of slack for the offset.
        Dim width As Integer = Math.Clamp(source.Width, 1, Math.Max(1, area.Width - stepSize))
        Dim height As Integer = Math.Clamp(source.Height, 1, Math.Max(1, area.Height - stepSize))
        Dim origin As Point = If(maximized, area.Location, current.Location)
        Dim x As Integer = CascadeCoordinate(origin.X, area.Left, area.Width - width, stepSize, ordinal)
        Dim y As Integer = CascadeCoordinate(origin.Y, area.Top, area.Height - height, stepSize, ordinal)
        Return New Rectangle(x, y, width, height)
    End Function

    ''' <summary>
    ''' Returns origin plus ordinal steps when that stays within minimum to minimum plus slack;
    ''' otherwise it wraps to a grid of step positions starting at minimum.
    ''' </summary>
    Private Shared Function CascadeCoordinate(ByVal origin As Integer, ByVal minimum As Integer, ByVal slack As Integer,
                                              ByVal stepSize As Integer, ByVal ordinal As Integer) As Integer
        ' Computed as Long so a large step times ordinal cannot overflow Integer.
        Dim candidate As Long = origin + CLng(stepSize) * ordinal
        If candidate >= minimum AndAlso candidate <= CLng(minimum) + slack Then
            Return CInt(candidate)
        End If
        ' With slack 100 and step 30 there are 4 positions, so ordinal 5 gives minimum plus 0 and
        ' ordinal 3 gives minimum plus 60.
        Dim positions As Integer = slack \ stepSize + 1
        Return minimum + ((ordinal - 1) Mod positions) * stepSize
    End Function

    ''' <summary>
    ''' Writes X,Y,Width,Height in invariant culture, such as "10,20,800,600", which is the form
    ''' TryRead accepts.
    ''' </summary>
    Friend Shared Function Format(ByVal bounds As Rectangle) As String
        Return String.Join(",", {bounds.X, bounds.Y, bounds.Width, bounds.Height}.Select(Function(value) value.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Looks for the bounds flag right after the mode argument at index 1, then parses the next
    ''' argument; bounds is reset first, so every False return leaves it Empty.
    ''' </summary>
    Friend Shared Function TryRead(ByVal arguments As String(), ByRef bounds As Rectangle) As Boolean
        bounds = Rectangle.Empty
        If arguments Is Nothing OrElse arguments.Length < 2 Then
            Return False
        End If
        Dim indexOffset As Integer
        If String.Equals(arguments(1), "--new-document", StringComparison.OrdinalIgnoreCase) Then
            indexOffset = 2
        ElseIf String.Equals(arguments(1), "--open-document", StringComparison.OrdinalIgnoreCase) Then
            ' One extra argument sits between this mode flag and the bounds flag, so the flag is
            ' at index 3.
            indexOffset = 3
        Else
            Return False
        End If
        If arguments.Length <= indexOffset + 1 OrElse arguments(indexOffset) <> BoundsArgument Then
            Return False
        End If
        Dim parts As String() = arguments(indexOffset + 1).Split(","c)
        If parts.Length <> 4 Then
            Return False
        End If
        Dim values(3) As Integer
        For i As Integer = 0 To 3
            ' NumberStyles.Integer allows surrounding spaces and a sign; widening to Long keeps
            ' Math.Abs from overflowing on Integer.MinValue, and magnitudes over one million are
            ' rejected.
            If Not Integer.TryParse(parts(i), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, values(i)) OrElse Math.Abs(CLng(values(i))) > 1000000L Then
                Return False
            End If
        Next
        ' Position may be negative, but width and height must be positive.
        If values(2) <= 0 OrElse values(3) <= 0 Then
            Return False
        End If
        bounds = New Rectangle(values(0), values(1), values(2), values(3))
        Return True
    End Function
End Class
