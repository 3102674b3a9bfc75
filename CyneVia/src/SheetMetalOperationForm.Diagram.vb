' Draws a schematic for the current sheet-metal action into the diagram picture box, unless a
' bitmap is already shown there. The paint handler picks one SheetMetalDiagram drawing routine
' from the action's command, its choice values and the focused diagram field. The handler passes
' DiagramCaption to every routine so each can look up its labels. The apply button runs the same
' action asynchronously.
Imports RalveLin
Imports RalveLin.Actions

Partial Public Class SheetMetalOperationForm
    Inherits Form

    Private Sub PaintDiagram(sender As Object, e As PaintEventArgs) Handles DiagramPicture.Paint
        ' When a bitmap is set, the picture box shows it and this handler draws nothing.
        If DiagramPicture.Image IsNot Nothing Then
            ' Avoid overpainting the bitmap diagrams.
            Return
        End If

        ' The branches are tested in order, so the first match wins. The null-conditional
        ' comparisons give Nothing when there is no action, and an If condition treats that as
        ' false.
        If sheetAction?.Command = SheetMetalCommand.BendTable Then
            SheetMetalDiagram.DrawBendTable(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption)
        ElseIf sheetAction?.Command = SheetMetalCommand.Corner Then
            ' Wrapping the comparison in If(..., False) turns Nothing into False, so AndAlso stops
            ' short and ChoiceValue is never called on a missing action.
            SheetMetalDiagram.DrawCorner(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption,
                                         sheetAction.ChoiceValue("CornerType"))
        ElseIf If(sheetAction?.Command = SheetMetalCommand.Form, False) AndAlso
            sheetAction.ChoiceValue("FormType") = 4 Then
            ' A FormType of 4 draws a louver and 7 draws a bridge. For 5 or 6, DrawDraw runs with
            ' its flag set only for 6.
            SheetMetalDiagram.DrawLouver(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption)
        ElseIf If(sheetAction?.Command = SheetMetalCommand.Form, False) AndAlso
            sheetAction.ChoiceValue("FormType") = 7 Then
            SheetMetalDiagram.DrawBridge(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption)
        ElseIf If(sheetAction?.Command = SheetMetalCommand.Form, False) AndAlso
            (sheetAction.ChoiceValue("FormType") = 5 OrElse sheetAction.ChoiceValue("FormType") = 6) Then
            SheetMetalDiagram.DrawDraw(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption,
                                       sheetAction.ChoiceValue("FormType") = 6)
        ElseIf If(sheetAction?.Command = SheetMetalCommand.Loft, False) AndAlso
            sheetAction.ChoiceValue("LoftKind") > 0 Then
            ' Section1 being visible forces the kind to 4. Otherwise the LoftKind value passes
            ' through. For example, LoftKind 2 with FormingMode 1 gives DrawLoft(2, True).
            SheetMetalDiagram.DrawLoft(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption,
                                       If(sheetAction.IsFieldVisible("Section1"), 4, sheetAction.ChoiceValue("LoftKind")),
                                       sheetAction.ChoiceValue("LoftKind") >= 1 AndAlso
                                       sheetAction.ChoiceValue("FormingMode") = 1)
        ElseIf (sheetAction?.Command = SheetMetalCommand.Flange _
            OrElse sheetAction?.Command = SheetMetalCommand.HemEdge _
            OrElse sheetAction?.Command = SheetMetalCommand.Notch) AndAlso
                (diagramField = "Position" OrElse diagramField = "LengthReference") Then
            ' This branch sits ahead of the general Flange branch, so a flange whose focus is
            ' Position or LengthReference shows references. A Notch sends 0 as its position and a
            ' HemEdge sends 0 as its length reference.
            SheetMetalDiagram.DrawReferences(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption,
                                             If(sheetAction.Command = SheetMetalCommand.Notch, 0,
                                                sheetAction.ChoiceValue("Position")),
                                             If(sheetAction.Command = SheetMetalCommand.HemEdge, 0,
                                                sheetAction.ChoiceValue("LengthReference")))
        ElseIf sheetAction?.Command = SheetMetalCommand.Flange Then
            ' Flanges that reach this point show their extent and end shape instead.
            SheetMetalDiagram.DrawFlangeRange(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption,
                                              sheetAction.ChoiceValue("FlangeExtent"),
                                              sheetAction.ChoiceValue("FlangeEndShape"))
        ElseIf If(sheetAction?.Command = SheetMetalCommand.BendBox, False) AndAlso
            sheetAction.ChoiceValue("RecognitionMode") = 1 Then
            SheetMetalDiagram.DrawBoxConversion(e.Graphics, DiagramPicture.ClientRectangle, AddressOf DiagramCaption)
        Else
            ' Every value here has a default. The command is 0 with no action, and ReliefType and
            ' ThicknessSide fall back to 0 when the action has no such field. A non-Rip action
            ' sends RipType 0 and GapSide 2.
            SheetMetalDiagram.DrawWithRipParameters(e.Graphics, DiagramPicture.ClientRectangle,
                                                    If(sheetAction Is Nothing, 0, sheetAction.Command),
                                                    AddressOf DiagramCaption,
                                                    If(sheetAction IsNot Nothing AndAlso sheetAction.FieldKeys.Contains("ReliefType"),
                                                       sheetAction.ChoiceValue("ReliefType"), 0),
                                                    diagramField,
                                                    If(sheetAction?.Command = SheetMetalCommand.Flange, sheetAction.ChoiceValue("FlangeExtent"),
                                                       If(sheetAction IsNot Nothing AndAlso sheetAction.FieldKeys.Contains("ThicknessSide"),
                                                          sheetAction.ChoiceValue("ThicknessSide"), 0)),
                                                    If(If(sheetAction?.Command = SheetMetalCommand.Rip, False), sheetAction.ChoiceValue("RipType"), 0),
                                                    If(If(sheetAction?.Command = SheetMetalCommand.Rip, False), sheetAction.ChoiceValue("GapSide"), 2))
        End If
    End Sub

    ''' <summary>
    ''' Turns a diagram key into caption text through ReadText lookups.
    ''' </summary>
    Private Function DiagramCaption(key As String) As String
        If key = "Legend" Then
            Return ReadText("Legend.Text", "")
        End If
        ' The lookup tries key & "Label.Text", then "Diagram." & key, then the key itself. For
        ' "Angle" that is "AngleLabel.Text", then "Diagram.Angle", then "Angle". Both lookups run,
        ' because arguments are evaluated before the call.
        Return ReadText(key & "Label.Text", ReadText("Diagram." & key, key))
    End Function

    Private Async Sub ApplyClicked(sender As Object, e As EventArgs) Handles ApplyActionButton.Click
        ' With no action selected, clicking does nothing.
        If sheetAction IsNot Nothing Then
            Await sheetAction.ApplyAsync()
        End If
    End Sub
End Class
