Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CyneVia.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dフィレット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dフィレット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dフィレット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dフィレット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dフィレット削除24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dフィレット削除24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dフィレット削除48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dフィレット削除48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dルールド24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dルールド24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3Dルールド48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3Dルールド48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3D回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3D回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3D回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3D回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3D面取り24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3D面取り24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3D面取り48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3D面取り48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _３次元２点間距離24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("３次元２点間距離24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _３次元２点間距離48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("３次元２点間距離48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3点角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_3点角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _3点角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_3点角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _4点角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("4点角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _4点角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("4点角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AcLayer16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AcLayer16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Block作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Block作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Block作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Block作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CAD_書き出し24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CAD_書き出し24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CAD_書き出し48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CAD_書き出し48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CAD_読み込み24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CAD_読み込み24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CAD_読み込み48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CAD_読み込み48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM1_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM1_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM2_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM2_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM2_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM2_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM3_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM3_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM3_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM3_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM4_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM4_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM4_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM4_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM5_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM5_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DIM5_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DIM5_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DLLフォルダー24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DLLフォルダー24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DLLフォルダー48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DLLフォルダー48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DLL読み込み状況24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DLL読み込み状況24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DLL読み込み状況48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DLL読み込み状況48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property IFCライブラリ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IFCライブラリ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property IFCライブラリ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IFCライブラリ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property INS24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("INS24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property INS48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("INS48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property INSERT24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("INSERT24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property INSERT48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("INSERT48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property KOUSA24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KOUSA24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property KOUSA48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KOUSA48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MTEXT24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MTEXT24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MTEXT48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MTEXT48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property OFF16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OFF16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ON16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ON16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Rock_off16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rock_off16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Rock_on16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rock_on16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SA24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SA24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SA48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SA48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ShortcutKeyboard24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ShortcutKeyboard24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ShortcutKeyboard48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ShortcutKeyboard48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SVG_IN24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SVG_IN24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SVG_IN48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SVG_IN48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SVG_OUT24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SVG_OUT24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SVG_OUT48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SVG_OUT48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSX回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSX回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSX回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSX回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSY回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSY回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSY回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSY回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSZ回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSZ回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCSZ回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCSZ回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCS角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCS角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UCS角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UCS角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WA24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WA24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WA48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WA48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Wblock24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Wblock24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Wblock48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Wblock48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSX回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSX回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSX回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSX回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSY回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSY回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSY回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSY回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSZ回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSZ回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WCSZ回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WCSZ回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property アタッチ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("アタッチ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property アタッチ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("アタッチ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property イメージ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("イメージ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property イメージ2点指示24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("イメージ2点指示24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property イメージ2点指示48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("イメージ2点指示48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property イメージ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("イメージ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property エンボス24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("エンボス24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property エンボス48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("エンボス48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property オフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("オフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property オフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("オフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クリップ円形24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クリップ円形24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クリップ円形48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クリップ円形48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クリップ四角24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クリップ四角24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クリップ四角48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クリップ四角48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線124() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線124", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線148() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線148", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線224() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線224", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線248() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線248", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線324() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線324", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property クロソイド曲線348() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("クロソイド曲線348", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property コーナー処理24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("コーナー処理24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property コーナー処理48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("コーナー処理48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property サーフェストリム24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("サーフェストリム24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property サーフェストリム48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("サーフェストリム48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property サーフェスロフトスイープ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("サーフェスロフトスイープ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property サーフェスロフトスイープ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("サーフェスロフトスイープ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property シェル24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("シェル24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property シェル48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("シェル48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ストレッチ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ストレッチ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ストレッチ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ストレッチ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property すぷらいん24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("すぷらいん24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property すぷらいん48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("すぷらいん48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ソリッド分割24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ソリッド分割24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ソリッド分割48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ソリッド分割48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ソリッド容積24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ソリッド容積24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ソリッド容積48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ソリッド容積48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ダイナミックブロック24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ダイナミックブロック24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ダイナミックブロック48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ダイナミックブロック48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ダイナミックブロック修正24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ダイナミックブロック修正24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ダイナミックブロック修正48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ダイナミックブロック修正48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ディバイド24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ディバイド24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ディバイド48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ディバイド48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property データム24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("データム24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property データム48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("データム48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トラス2D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トラス2D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トラス2D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トラス2D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トラス3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トラス3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トラス3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トラス3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トリム24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トリム24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property トリム48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("トリム48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ネットワークサーフェス24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ネットワークサーフェス24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ネットワークサーフェス48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ネットワークサーフェス48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ハッチング24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ハッチング24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ハッチング48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ハッチング48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property バルーン24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("バルーン24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property バルーン48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("バルーン48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フィレット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フィレット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フィレット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フィレット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フィレット変更24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フィレット変更24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フィレット変更48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フィレット変更48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン交差24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン交差24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン交差48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン交差48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン和24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン和24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン和48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン和48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン差24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン差24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブーリアン差48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブーリアン差48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フランジ作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フランジ作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property フランジ作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("フランジ作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブロックマネージャー24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブロックマネージャー24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブロックマネージャー48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブロックマネージャー48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブロック集計24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブロック集計24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ブロック集計48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ブロック集計48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ヘム曲げ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ヘム曲げ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ヘム曲げ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ヘム曲げ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ポリゴン24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ポリゴン24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ポリゴン48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ポリゴン48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ポリライン24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ポリライン24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ポリライン48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ポリライン48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property マーカー24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("マーカー24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property マーカー48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("マーカー48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property マルチライン24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("マルチライン24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property マルチライン48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("マルチライン48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property メッシュ2D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("メッシュ2D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property メッシュ2D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("メッシュ2D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property メッシュ3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("メッシュ3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property メッシュ3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("メッシュ3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラーメン2D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラーメン2D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラーメン2D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラーメン2D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラーメン3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラーメン3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラーメン3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラーメン3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property らせん24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("らせん24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property らせん48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("らせん48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラベル貼り付け24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラベル貼り付け24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ラベル貼り付け48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ラベル貼り付け48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ロフトスイープ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ロフトスイープ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ロフトスイープ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ロフトスイープ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXY24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXY24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXY48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXY48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXYオフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXYオフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXYオフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXYオフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXZ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXZ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXZ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXZ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXZオフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXZオフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンXZオフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンXZオフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンYZ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンYZ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンYZ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンYZ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンYZオフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンYZオフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ワークプレーンYZオフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ワークプレーンYZオフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 一時断面表示24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("一時断面表示24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 一時断面表示48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("一時断面表示48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_２点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_２点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_２点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_２点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_クロス24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_クロス24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_クロス48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_クロス48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_参照角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_参照角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_参照角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_参照角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_垂直24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_垂直24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_垂直48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_垂直48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_基準固定24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_基準固定24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_基準固定48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_基準固定48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_基準移動24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_基準移動24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_基準移動48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_基準移動48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_接物と接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_接物と接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_接物と接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_接物と接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_水平24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_水平24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_水平48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_水平48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_点と接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_点と接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_点と接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_点と接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線_角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線_角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線削除24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線削除24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線削除48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線削除48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線表示非表示24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線表示非表示24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 下書き線表示非表示48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("下書き線表示非表示48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 中心線_2線間24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("中心線_2線間24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 中心線_2線間48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("中心線_2線間48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 中心線_円24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("中心線_円24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 中心線_円48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("中心線_円48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 仕上げ記号24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("仕上げ記号24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 仕上げ記号48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("仕上げ記号48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面3点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面3点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面3点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面3点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面オフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面オフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面オフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面オフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面パスに垂直24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面パスに垂直24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面パスに垂直48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面パスに垂直48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面パス曲線平面24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面パス曲線平面24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面パス曲線平面48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面パス曲線平面48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面要素上面24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面要素上面24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面要素上面48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面要素上面48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面面とエッジと角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面面とエッジと角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 作業平面面とエッジと角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("作業平面面とエッジと角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 全角フィレット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("全角フィレット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 全角フィレット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("全角フィレット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 全角面取り24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("全角面取り24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 全角面取り48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("全角面取り48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_2接物と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_2接物と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_2接物と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_2接物と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_2接物と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_2接物と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_2接物と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_2接物と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_２点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_２点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_２点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_２点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_２点と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_２点と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_２点と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_２点と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_3接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_3接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_3接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_3接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_３点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_３点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_３点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_３点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_中心と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_中心と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_中心と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_中心と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_中心接物と接物と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_中心接物と接物と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_中心接物と接物と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_中心接物と接物と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_半径と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_半径と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_半径と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_半径と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_接物と点と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_接物と点と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円_接物と点と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円_接物と点と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_2接物と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_2接物と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_2接物と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_2接物と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_2接物と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_2接物と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_2接物と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_2接物と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_２点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_２点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_２点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_２点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_２点と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_２点と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_２点と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_２点と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_3接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_3接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_3接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_3接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_３点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_３点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_３点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_３点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_中心と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_中心と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_中心と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_中心と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_半径と点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_半径と点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_半径と点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_半径と点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_接物と点と半径24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_接物と点と半径24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円弧_接物と点と半径48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円弧_接物と点と半径48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円形配列複写24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円形配列複写24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円形配列複写48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円形配列複写48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円柱24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円柱24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円柱48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円柱48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円環体24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円環体24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円環体48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円環体48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円錐24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円錐24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 円錐48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("円錐48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 分解24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("分解24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 分解48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("分解48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 切れ目作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("切れ目作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 切れ目作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("切れ目作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 切断24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("切断24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 切断48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("切断48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 削除24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("削除24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 削除48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("削除48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 包絡24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("包絡24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 包絡48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("包絡48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 単純ハッチング24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("単純ハッチング24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 単純ハッチング48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("単純ハッチング48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 単線24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("単線24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 単線48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("単線48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 名前削除24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("名前削除24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 名前削除48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("名前削除48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 図形単純化24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("図形単純化24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 図形単純化48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("図形単純化48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 垂直寸法24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("垂直寸法24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 垂直寸法48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("垂直寸法48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 基本板作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("基本板作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 基本板作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("基本板作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 境界線24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("境界線24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 境界線48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("境界線48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 外部参照管理24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("外部参照管理24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 外部参照管理48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("外部参照管理48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 寸法線24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("寸法線24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 寸法線48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("寸法線48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 対角矩形24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("対角矩形24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 対角矩形48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("対角矩形48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 尺度変更24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("尺度変更24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 尺度変更48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("尺度変更48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開図作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開図作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開図作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開図作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開図出力24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開図出力24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開図出力48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開図出力48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開補正表24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開補正表24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 展開補正表48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("展開補正表48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 属性設定24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("属性設定24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 属性設定48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("属性設定48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 干渉チェック24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("干渉チェック24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 干渉チェック48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("干渉チェック48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 幾何公差24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("幾何公差24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 幾何公差48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("幾何公差48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 座標寸法24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("座標寸法24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 座標寸法48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("座標寸法48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 延長24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("延長24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 延長48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("延長48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 引き出し線24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("引き出し線24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 引き出し線48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("引き出し線48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 応力解析2D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("応力解析2D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 応力解析2D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("応力解析2D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 応力解析3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("応力解析3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 応力解析3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("応力解析3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 押し出し24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("押し出し24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 押し出し48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("押し出し48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字2点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字2点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字2点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字2点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字輪郭パス化24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字輪郭パス化24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 文字輪郭パス化48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("文字輪郭パス化48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面平面を作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面平面を作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面平面を作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面平面を作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面特性24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面特性24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面特性48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面特性48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線をXY平面24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線をXY平面24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線をXY平面48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線をXY平面48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線設定24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線設定24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 断面線設定48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("断面線設定48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ管理24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ管理24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ管理48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ管理48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ編集24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ編集24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ編集48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ編集48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ逃げ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ逃げ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲げ逃げ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲げ逃げ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲線を面へ投影24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲線を面へ投影24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 曲線を面へ投影48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("曲線を面へ投影48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 材料リスト登録24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("材料リスト登録24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 材料リスト登録48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("材料リスト登録48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金チェック24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金チェック24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金チェック48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金チェック48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金として認識24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金として認識24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金として認識48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金として認識48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金ロフト24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金ロフト24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金ロフト48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金ロフト48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金再曲げ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金再曲げ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金再曲げ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金再曲げ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金展開24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金展開24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金展開48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金展開48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金設定24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金設定24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 板金設定48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("板金設定48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 梁計算24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("梁計算24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 梁計算3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("梁計算3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 梁計算3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("梁計算3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 梁計算48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("梁計算48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円_2点と2方向24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円_2点と2方向24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円_2点と2方向48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円_2点と2方向48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円弧_2点と2方向24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円弧_2点と2方向24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円弧_2点と2方向48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円弧_2点と2方向48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円弧長編短編指示24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円弧長編短編指示24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円弧長編短編指示48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円弧長編短編指示48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円長編短編指示24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円長編短編指示24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 楕円長編短編指示48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("楕円長編短編指示48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 段曲げ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("段曲げ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 段曲げ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("段曲げ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 熱解析2D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("熱解析2D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 熱解析2D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("熱解析2D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 熱解析3D24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("熱解析3D24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 熱解析3D48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("熱解析3D48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 球24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("球24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 球48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("球48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 直方体24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("直方体24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 直方体48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("直方体48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_2点と高さ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_2点と高さ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_2点と高さ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_2点と高さ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_中心と幅高さ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_中心と幅高さ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_中心と幅高さ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_中心と幅高さ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_幅と高さと角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_幅と高さと角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_幅と高さと角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_幅と高さと角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_平行四辺形24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_平行四辺形24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形_平行四辺形48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形_平行四辺形48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形幅と高さ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形幅と高さ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形幅と高さ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形幅と高さ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形配列複写24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形配列複写24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 矩形配列複写48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("矩形配列複写48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 移動24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("移動24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 移動48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("移動48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 穴形状24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("穴形状24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 穴形状48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("穴形状48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 結合24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("結合24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 結合48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("結合48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_中点垂直24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_中点垂直24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_中点垂直48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_中点垂直48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_垂線_点_要素24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_垂線_点_要素24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_垂線_点_要素48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_垂線_点_要素48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_平行線_点24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_平行線_点24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_平行線_点48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_平行線_点48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_平行線_距離24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_平行線_距離24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_平行線_距離48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_平行線_距離48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_接物と接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_接物と接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_接物と接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_接物と接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_接物と角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_接物と角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_接物と角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_接物と角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_端点と接物24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_端点と接物24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_端点と接物48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_端点と接物48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_角度2等分24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_角度2等分24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_角度2等分48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_角度2等分48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_長さと角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_長さと角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線_長さと角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線_長さと角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線で曲げる24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線で曲げる24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 線で曲げる48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("線で曲げる48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 複写24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("複写24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 複写48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("複写48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 要素間寸法24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("要素間寸法24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 要素間寸法48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("要素間寸法48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 要素間角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("要素間角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 要素間角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("要素間角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 連続フランジ24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("連続フランジ24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 連続フランジ48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("連続フランジ48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 連続線() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("連続線", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 連続線24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("連続線24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 連続線48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("連続線48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 部品表24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("部品表24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 部品表48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("部品表48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 重なり除去24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("重なり除去24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 重なり除去48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("重なり除去48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 鏡象24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("鏡象24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 鏡象48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("鏡象48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 閉図形チェック24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("閉図形チェック24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 閉図形チェック48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("閉図形チェック48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 閉図形の周長24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("閉図形の周長24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 閉図形の周長48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("閉図形の周長48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面と面の距離24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面と面の距離24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面と面の距離48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面と面の距離48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の3D回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の3D回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の3D回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の3D回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面のオフセット24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面のオフセット24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面のオフセット48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面のオフセット48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面のテーパー24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面のテーパー24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面のテーパー48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面のテーパー48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の作成24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の作成24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の作成48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の作成48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の削除24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の削除24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の削除48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の削除48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の回転24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の回転24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の回転48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の回転48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の押し出し24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の押し出し24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の押し出し48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の押し出し48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の移動224() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の移動224", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の移動24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の移動24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の移動248() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の移動248", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の移動48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の移動48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の複写24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の複写24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の複写48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の複写48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の角度24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の角度24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面の角度48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面の角度48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面ルールド24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面ルールド24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面ルールド48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面ルールド48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面取り24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面取り24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面取り48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面取り48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面取り寸法24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面取り寸法24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property 面取り寸法48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("面取り寸法48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
