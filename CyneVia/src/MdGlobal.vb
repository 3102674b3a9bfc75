''' <summary>
''' Program-wide state shared by the main window and its helpers.
''' </summary>
Public Module MdGlobal

    ''' <summary>The frame of the main window, created in fmMain_Load.</summary>
    Public myFrame As RalveLin.Forms.CadFrame

    ''' <summary>Title shown in the caption and in message boxes.</summary>
    Public G_PROG_TITLE As String = "CyneVia"

    ''' <summary>
    ''' Folder of the ini file below AppData; it begins with a backslash because CsIniCreate
    ''' appends it to the AppData path.
    ''' </summary>
    Public G_INI_PATH As String = "\CyneVia"

    ''' <summary>Full path of the ini file, set in fmMain_Load.</summary>
    Public G_INIFILE As String

    ''' <summary>True once fmMain_Load has finished; ribbon tab changes are ignored before.</summary>
    Public G_LOAD_VIEW As Boolean

    ''' <summary>Plan and expiry texts shown on the file screen.</summary>
    Public APP_TYPE As String = "FREE"
    Public APP_DATE As String = ""

    ''' <summary>Screen being shown: OZ_FILE (the file screen) or OZ_DRAW (the drawing).</summary>
    Public MENU_TYPE As Integer
    Public Const OZ_FILE As Integer = 1
    Public Const OZ_DRAW As Integer = 2

    ''' <summary>OzMenu request that closes the pop-up menus of the main window.</summary>
    Public Const L_CLOSE As Integer = 0

    ''' <summary>The licence read at start and refreshed from the server.</summary>
    Public CurrentLicense As LicenseInfo

End Module
