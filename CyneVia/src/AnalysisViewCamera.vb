Imports RalveLin

''' <summary>
''' A self contained camera for the analysis window's preview.
''' <see cref="SetView"/> snaps onto the orthographic front/top/side
''' directions and the isometric directions; <see cref="Rotate"/> turns the
''' view by a mouse drag.
''' </summary>
Friend Class AnalysisViewCamera
    ''' <summary>
    ''' Maps model coordinates to view coordinates; Rotate and Project both build on it.
    ''' </summary>
    Public Property Transform As ModOp

    Public Sub New()
        SetView(AnalysisViewDirection.IsometricSE)
    End Sub

    ''' <summary>
    ''' Snaps the camera onto one of the quick-select directions.
    ''' </summary>
    Public Sub SetView(direction As AnalysisViewDirection)
        Dim view As GeoVector
        ' Z is up, except in the top and bottom views, which look along Z and so take Y as up.
        Dim head = GeoVector.ZAxis

        Select Case direction
            Case AnalysisViewDirection.Top
                view = -GeoVector.ZAxis : head = GeoVector.YAxis
            Case AnalysisViewDirection.Front
                view = GeoVector.YAxis
            Case AnalysisViewDirection.Right
                view = -GeoVector.XAxis
            Case AnalysisViewDirection.Left
                view = GeoVector.XAxis
            Case AnalysisViewDirection.Back
                view = -GeoVector.YAxis
            Case AnalysisViewDirection.Bottom
                view = GeoVector.ZAxis : head = GeoVector.YAxis
            Case AnalysisViewDirection.IsometricSE
                ' Equal components on all three axes give the isometric directions.
                view = New GeoVector(1, 1, -1)
            Case AnalysisViewDirection.IsometricSW
                view = New GeoVector(-1, 1, -1)
            Case AnalysisViewDirection.IsometricNE
                view = New GeoVector(1, -1, -1)
            Case AnalysisViewDirection.IsometricNW
                view = New GeoVector(-1, -1, -1)
            Case Else
                ' An undefined enum value throws instead of keeping the previous view.
                Throw New ArgumentOutOfRangeException(NameOf(direction))
        End Select

        view.Norm()
        Dim projection As New Projection(Projection.StandardProjection.Isometric)
        projection.SetDirection(view, head, BoundingCube.UnitBoundingCube, True)
        Transform = projection.UnscaledProjection
    End Sub

    ''' <summary>
    ''' Rotates the view by a screen drag <paramref name="dx"/>/<paramref name="dy"/> (mouse pixels) about
    ''' the screen's right and up axes.
    ''' </summary>
    Public Sub Rotate(dx As Integer, dy As Integer)
        ' The inverse carries the screen's right and up axes into model space, so a drag turns
        ' about what the user sees.
        Dim pInv = Transform.GetInverse()
        Dim xaxis = pInv * GeoVector.XAxis
        Dim yaxis = pInv * GeoVector.YAxis
        ' Five pixels per degree, so a 50-pixel drag turns 10°.
        Dim newtop = Transform * ModOp.Rotate(xaxis, SweepAngle.Deg(dy / 5)) * ModOp.Rotate(yaxis, SweepAngle.Deg(dx / 5))
        Dim newview = newtop * GeoVector.ZAxis

        ' Keep the plan roughly level.
        If Math.Abs(newview.y) > 0.1 Then
            Dim pVP As GeoVector2D = If(newview.y < 0, (-GeoVector2D.YAxis), GeoVector2D.YAxis)
            Dim ang As Angle = New Angle(pVP, New GeoVector2D(newview.x, newview.y))
            ' At most 0.05 rad, about 2.9°, per call, so the levelling builds up gradually over
            ' many drag events.
            Dim rot = Math.Clamp(ang.Radian, -0.05, 0.05)
            If newview.y < 0 AndAlso newview.x < 0 OrElse newview.y > 0 AndAlso newview.x >= 0 Then
                rot = -rot
            End If

            newtop *= ModOp.Rotate(yaxis Xor xaxis, CType(rot, SweepAngle))
        End If

        Transform = newtop
    End Sub

    ''' <summary>
    ''' Projects a model point through this camera with the Y axis mirrored.
    ''' A two-dimensional plan is only mirrored, not transformed.
    ''' </summary>
    Public Function Project(x As Double, y As Double, z As Double, dimension As Integer) As GeoVector
        ' A plan bypasses the camera and is only mirrored.
        If dimension = 2 Then Return New GeoVector(x, -y, z)

        Dim p = Transform * New GeoVector(x, y, z)
        ' Y is negated because screen Y grows downward in Windows Forms.
        Return New GeoVector(p.x, -p.y, p.z)
    End Function
End Class
