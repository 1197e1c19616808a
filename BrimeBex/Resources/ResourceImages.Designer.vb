Option Strict On
Option Explicit On

Imports System

Namespace Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module ResourceImages
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BrimeBex.Resources", GetType(ResourceImages).Assembly)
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
        
        Friend ReadOnly Property Image01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText0(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText1(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText2(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText3(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText4(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image06() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText5(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Icon01() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText6(), resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property Image07() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText7(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image08() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText8(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image09() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText9(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image10() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText10(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image11() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText11(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image12() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText12(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image13() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText13(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Image14() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject(StringDecoding.StringTable.GetText14(), resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
    End Module
End Namespace
