' Declares a Windows Forms form's component container, a sheet-metal command action reference, and
' its state flags and caption, with no methods here.
Imports RalveLin.Actions
Imports CyneVia.Core
Imports CyneVia.Model
Imports Velopack

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SheetMetalOperationForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Private sheetAction As SheetMetalCommandAction
    ''' <summary>
    ''' These Boolean fields start as False, and closeCaption starts as Nothing, until something
    ''' assigns them.
    ''' </summary>
    Private syncing As Boolean
    Private closingFromAction As Boolean
    Private closeWhenIdle As Boolean
    Private closeCaption As String

End Class
