' Declares the private state of fmMain, a Krypton ribbon form that implements IHoleEditorHost and
' ICommandHandler, for the other parts of the partial class to share. The state covers autosave
' timing and change counters, the local customization server and add-in catalog, keyboard
' shortcuts, the updater, layer focus and attribute combo guards, model viewport layouts,
' command-line preview generation, and references to ribbon buttons and tool windows. No methods
' are declared here and no field has an initializer, so each non-constant field holds Nothing,
' False or zero until other code assigns it. The menu and command identifier constants all share
' the MenuId. prefix, and the two Shared fields are common to every fmMain in the process.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports Velopack

Imports CyneVia.Automation
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Analysis
Imports RalveLin.Forms
Imports RalveLin.Attribute
Imports RalveLin.Solid
Imports RalveLin.UserInterface
Imports RalveLin.UserInterface.Helpers
Imports IxroVel

Imports Environment = System.Environment
Imports Path = System.IO.Path

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmMain
    Inherits KryptonForm
    Implements IHoleEditorHost, ICommandHandler

    ''' <summary>
    ''' A single reference to the analysis materials window; being one field, it can point to only
    ''' one such window at a time.
    ''' </summary>
    Private materialsWindow As AnalysisMaterialsForm
    ''' <summary>
    ''' 5000 milliseconds is five seconds between autosave retries.
    ''' </summary>
    Private Const AutoSaveRetryDelayMilliseconds As Integer = 5000
    ''' <summary>
    ''' 1024 * 1024 is 1,048,576 bytes, one mebibyte. Both operands are constants, so the product is
    ''' fixed at compile time.
    ''' </summary>
    Private Const AutoSaveBufferSize As Integer = 1024 * 1024
    ''' <summary>
    ''' The browse command ID is this menu ID with .Browse appended, so the two strings nest under
    ''' one prefix.
    ''' </summary>
    Private Const AutoSaveFolderContextMenuId As String = "MenuId.Setting.AutoSave.Folder"
    Private Const AutoSaveFolderBrowseCommandId As String = "MenuId.Setting.AutoSave.Folder.Browse"
    ''' <summary>
    ''' A System.Windows.Forms.Timer raises Tick on the thread that runs the form's message loop, so
    ''' its handler runs on the UI thread alongside control events.
    ''' </summary>
    Private autoSaveTimer As System.Windows.Forms.Timer
    Private autoSaveRunning As Integer
    Private autoSaveShuttingDown As Boolean
    Private autoSaveSettingsHooked As Boolean
    Private autoSaveTrackedProject As Project
    ''' <summary>
    ''' A Long reaches 9,223,372,036,854,775,807 before overflowing, far more than any count of
    ''' edits in one session.
    ''' </summary>
    Private autoSaveChangeRevision As Long
    Private autoSaveSnapshotRevision As Long
    ''' <summary>
    ''' The customization service, local server and add-in catalog are held as separate references
    ''' next to customizationRunning, so each can be Nothing independently of that flag.
    ''' </summary>
    Private customizationApi As CadApiService
    Private customizationServer As LocalCadServer
    Private customizationCatalog As AddinCatalog
    Private customizationRunning As Boolean

    ''' <summary>
    ''' Container the Windows Forms designer uses for components that are not controls.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods attach to these controls with Handles clauses. Assigning a new
    ''' control to a field detaches those handlers from the old control and attaches them to the new
    ''' one.
    ''' </summary>
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btn_home As System.Windows.Forms.Button
    Friend WithEvents btn_back As System.Windows.Forms.Button
    Friend WithEvents Panel3 As Panel
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents btn_LayerALL_OFF As System.Windows.Forms.Button
    Friend WithEvents btn_LayerALL_ON As System.Windows.Forms.Button
    Friend WithEvents btn_about As System.Windows.Forms.Button
    Friend WithEvents LA_LICENCE1 As Label
    Friend WithEvents LA_LICENCE2 As Label
    Friend WithEvents Licence As System.Windows.Forms.Button
    Friend WithEvents btn_help As System.Windows.Forms.Button
    Friend WithEvents btn_update As System.Windows.Forms.Button
    Friend WithEvents lbl_updateAvailable As Label
    Friend WithEvents btn_support As System.Windows.Forms.Button
    Friend WithEvents btn_LayerLest As System.Windows.Forms.Button

    ''' <summary>
    ''' Starts at 0, like any Integer field without an initializer.
    ''' </summary>
    Private nextDocumentWindowIndex As Integer

#Region "ios"
    ''' <summary>
    ''' The region groups the hole ribbon button with the HoleForm reference. Regions only fold code
    ''' in the editor and change nothing at run time.
    ''' </summary>
    Private _btnHOLE As KryptonRibbonGroupButton
    Private holeWindow As HoleForm
#End Region

    ''' <summary>
    ''' Both IFC windows use the fully qualified CyneVia.Ifc namespace, because no Imports line
    ''' brings that namespace in.
    ''' </summary>
    Private ifcLibraryWindow As CyneVia.Ifc.ComponentExportForm
    Private ifcPortPickWindow As CyneVia.Ifc.PortPickForm
    Private sheetMetalTab As KryptonRibbonTab
    Private sheetMetalWindow As SheetMetalOperationForm
    ''' <summary>
    ''' The shortcut command list, the registered profile, any load error text and an executing flag
    ''' sit beside this one command ID.
    ''' </summary>
    Private Const ShortcutCommandId As String = "MenuId.Shortcuts"
    Private shortcutCommands As List(Of ShortcutCommand)
    Private registeredShortcuts As ShortcutProfile
    Private shortcutLoadError As String
    Private shortcutExecuting As Boolean
    Private updater As UpdateService
    Private updateWindow As UpdateForm
    ''' <summary>
    ''' Shared, so one flag serves every fmMain in the process. A second window finds it already set
    ''' by the first and does not start from False.
    ''' </summary>
    Private Shared globalSettingsFileNameHandlerRegistered As Boolean
    ''' <summary>
    ''' Japanese user-facing text stating that saving and exporting to the listed formats requires
    ''' the STD edition or higher.
    ''' </summary>
    Private Const FreeLicenseDescription As String = "DXF、DWG、JWW、STEP、OBJ、SVG、SXF（P21・SFC）、IFCへの保存・書き出しはSTD以上で対応しています。"
    Private deleteKeyMessageFilter As CadKeyMessageFilter
    Private projectB As Project
    Private modelB As Model
    Private modelViewB As ModelView
    ''' <summary>
    ''' Each hooked field stores one instance of a different type: a projection, the color, line
    ''' width, line pattern and layer lists, and a ModelView kept alongside the layer list.
    ''' </summary>
    Private hookedWorkPlaneProjection As Projection
    Private hookedColorList As ColorList
    Private hookedLineWidthList As LineWidthList
    Private hookedLinePatternList As LinePatternList
    Private hookedLayerList As LayerList
    Private hookedLayerModelView As ModelView
    ''' <summary>
    ''' Focus state is the project the focus belongs to, a per-layer Integer snapshot, and an
    ''' applying flag, next to the transparency constant 150 declared further down.
    ''' </summary>
    Private activeLayerFocusProject As Project
    ''' <summary>
    ''' Keyed by Layer, so each layer appears at most once in the snapshot.
    ''' </summary>
    Private activeLayerTransparencySnapshot As Dictionary(Of Layer, Integer)
    Private applyingActiveLayerFocus As Boolean
    ''' <summary>
    ''' These Boolean guards all start False. Being instance fields, each window has its own set,
    ''' unlike the Shared fields.
    ''' </summary>
    Private syncingPerspectiveToggleButton As Boolean
    Private updatingColorCombo As Boolean
    Private updatingLineWidthCombo As Boolean
    Private updatingLinePatternCombo As Boolean
    Private interferenceCheckRunning As Boolean
    Private Const InterferenceCheckCommandId As String = "MenuId.Constr.Solid.InterferenceCheck"
    ''' <summary>
    ''' The result key ends in .v1, so a later format can use a new key string that will not match
    ''' data stored under this one.
    ''' </summary>
    Private Const InterferenceCheckResultKey As String = "CyneVia.InterferenceCheck.Result.v1"
    Private Const PurgeCommandId As String = "MenuId.Purge"
    Private Const BlockManagerCommandId As String = "MenuId.BlockManager"
    Private Const IfcExportCommandId As String = "MenuId.Export.IFC"
    Private Const LayerShowAllCommandId As String = "MenuId.Layer.ShowAll"
    Private Const LayerShowCurrentOnlyCommandId As String = "MenuId.Layer.ShowCurrentOnly"
    Private selectedAttributeMode As Boolean
    Private selectedColorMixed As Boolean
    Private selectedLineWidthMixed As Boolean
    Private selectedLinePatternMixed As Boolean
    Private toolbarLayerDisplayIsCadForeground As Boolean
    Private toolbarLayerDisplayHasSwatch As Boolean
    Private frameStatusEventsHooked As Boolean
    Private frameDocumentEventsHooked As Boolean
    Private currentStatusConstructAction As ConstructAction
    Private hookedDocumentProject As Project
    Private Const InactiveLayerFocusTransparency As Integer = 150
    ''' <summary>
    ''' Shared, so all main windows in the process use one map, not one each.
    ''' </summary>
    Private Shared ixroVelMap As CsColorMap
    ''' <summary>
    ''' The viewport host and its ToolStripDropDownButton sit beside eleven layout command IDs, all
    ''' under the MenuId.View.ModelViewport. prefix.
    ''' </summary>
    Private modelViewportHost As ModelViewportHost
    Private viewportSplitButton As ToolStripDropDownButton
    Private Const ModelViewportSingleCommandId As String = "MenuId.View.ModelViewport.Single"
    Private Const ModelViewportTwoVerticalCommandId As String = "MenuId.View.ModelViewport.TwoVertical"
    Private Const ModelViewportTwoHorizontalCommandId As String = "MenuId.View.ModelViewport.TwoHorizontal"
    Private Const ModelViewportThreeVerticalCommandId As String = "MenuId.View.ModelViewport.ThreeVertical"
    Private Const ModelViewportThreeHorizontalCommandId As String = "MenuId.View.ModelViewport.ThreeHorizontal"
    Private Const ModelViewportThreeLeftCommandId As String = "MenuId.View.ModelViewport.ThreeLeft"
    Private Const ModelViewportThreeRightCommandId As String = "MenuId.View.ModelViewport.ThreeRight"
    Private Const ModelViewportThreeTopCommandId As String = "MenuId.View.ModelViewport.ThreeTop"
    Private Const ModelViewportThreeBottomCommandId As String = "MenuId.View.ModelViewport.ThreeBottom"
    Private Const ModelViewportFourCommandId As String = "MenuId.View.ModelViewport.Four"
    Private Const ModelViewportStandardFourCommandId As String = "MenuId.View.ModelViewport.StandardFour"
    ''' <summary>
    ''' These are literal command-line switches. Spelling and the double-dash prefix must match
    ''' exactly whatever text a launcher passes.
    ''' </summary>
    Private Const NewDocumentProcessArgument As String = "--new-document"
    Private Const OpenDocumentProcessArgument As String = "--open-document"
    ''' <summary>
    ''' The two preview switches differ only by the -batch suffix. Exact matching is needed to tell
    ''' --create-preview from --create-preview-batch, because a prefix test on the shorter switch
    ''' would also accept the longer one.
    ''' </summary>
    Private Const CreatePreviewProcessArgument As String = "--create-preview"
    Private Const CreatePreviewBatchProcessArgument As String = "--create-preview-batch"
    ''' <summary>
    ''' 800 by 600 is a 4:3 frame of 480,000 pixels.
    ''' </summary>
    Private Const DefaultPreviewWidth As Integer = 800
    Private Const DefaultPreviewHeight As Integer = 600
    Private Const MinimumPreviewSize As Integer = 64
    ''' <summary>
    ''' Preview sides are bounded to 64 through 4096 pixels. The 800 by 600 default already lies
    ''' inside that range.
    ''' </summary>
    Private Const MaximumPreviewSize As Integer = 4096
    ''' <summary>
    ''' 480 by 270 is a 16:9 thumbnail, one quarter of 1920 by 1080 on each side.
    ''' </summary>
    Private Const RecentPreviewWidth As Integer = 480
    Private Const RecentPreviewHeight As Integer = 270
    ''' <summary>
    ''' 60000 milliseconds is one minute.
    ''' </summary>
    Private Const RecentPreviewTimeoutMilliseconds As Integer = 60000
    Private Const RecentPreviewCacheVersion As String = "animation-view-v7-ordered-fills"
    ''' <summary>
    ''' Document session state is whether a session is active and the current file path, which stays
    ''' Nothing until set.
    ''' </summary>
    Private documentSessionActive As Boolean
    Private currentDocumentFilePath As String
    Private fileHomeView As FileHomeView
    Private filePrintView As FilePrintView
    Private printPageMetricsKey As String
    Private printPageMetrics As PrinterPageMetrics
    ''' <summary>
    ''' Render-in-progress and refresh-pending are separate flags, so a refresh can be recorded as
    ''' pending while a render is still marked in progress.
    ''' </summary>
    Private printPreviewRenderInProgress As Boolean
    Private printPreviewRefreshPending As Boolean
    Private statusProgressGeneration As Integer
    Private startupPreviewMode As Boolean
    Private blockManagerForm As BlockManagerForm
    Private currentSelectAction As SelectObjectsAction
    ''' <summary>
    ''' These ribbon button references are plain fields without WithEvents, unlike the designer
    ''' buttons above. They cannot use Handles clauses, so any handlers must be attached with
    ''' AddHandler.
    ''' </summary>
    Private _btnKLine As KryptonRibbonGroupButton
    Private _btnLine As KryptonRibbonGroupButton
    Private _btnCircle As KryptonRibbonGroupButton
    Private _btnArc As KryptonRibbonGroupButton
    Private _btnRect As KryptonRibbonGroupButton
    Private _btnELL As KryptonRibbonGroupButton
    Private _btnEARC As KryptonRibbonGroupButton
    Private _btnHAT As KryptonRibbonGroupButton
    ''' <summary>
    ''' The hatch button's closed-contour check item pairs with ClosedContourCheckCommandId on the
    ''' next line.
    ''' </summary>
    Private _hatchClosedCheckMenuItem As KryptonContextMenuItem
    Private Const ClosedContourCheckCommandId As String = "MenuId.CheckClosedContour"
    Private _btnSpline As KryptonRibbonGroupButton
    Private _btnTEN As KryptonRibbonGroupButton
    Private _btnBox As KryptonRibbonGroupButton
    Private _btnEX As KryptonRibbonGroupButton
    Private _btnMEN As KryptonRibbonGroupButton
    Private _btnWP As KryptonRibbonGroupButton
    ''' <summary>
    ''' The join and overlap-removal IDs correspond to the two trim-button menu items declared after
    ''' them.
    ''' </summary>
    Private Const JoinCommandId As String = "MenuId.Join"
    Private Const RemoveOverlappingCurvesCommandId As String = "MenuId.RemoveOverlappingCurves"
    Private _btnTRIM As KryptonRibbonGroupButton
    Private _trimJoinMenuItem As KryptonContextMenuItem
    Private _trimRemoveOverlapsMenuItem As KryptonContextMenuItem
    Private _btnFILLET As KryptonRibbonGroupButton
    Private _btnSHELL As KryptonRibbonGroupButton
    Private _btnSECTION As KryptonRibbonGroupButton
    Private _btnFILLET3D As KryptonRibbonGroupButton
    Private _btnMEN3D As KryptonRibbonGroupButton
    Private _btnDANMEN3D As KryptonRibbonGroupButton
    Private _btnTEXT As KryptonRibbonGroupButton
    Private _btn3DIM As KryptonRibbonGroupButton
    Private _btnLD As KryptonRibbonGroupButton
    Private _btnpr As KryptonRibbonGroupButton
    Private _btnblock As KryptonRibbonGroupButton
    Private _btnExportCAD As KryptonRibbonGroupButton
    Private _btnExportSVG As KryptonRibbonGroupButton
    Private _btnExportLayout2D As KryptonRibbonGroupButton
    Private _btnDrawingViews As KryptonRibbonGroupButton
    ''' <summary>
    ''' The last ribbon button reference. Like the others, it is Nothing until assigned.
    ''' </summary>
    Private _btnExportIFC As KryptonRibbonGroupButton

End Class
