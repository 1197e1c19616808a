Option Strict On
Option Explicit On

Imports System

Namespace SheetSetResources
    
    '''<summary>
    '''  A strongly-typed resource module, for looking up images.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module ImageResources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this module.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property Manager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AutoCAD_SheetSet.Resources", GetType(ImageResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource module.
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
        Friend Function GetDsdIcon() As System.Drawing.Bitmap
            Dim obj As Object = Manager.GetObject(ResourceStrings.DsdIconName(), resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Function
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Function GetDwgIcon() As System.Drawing.Bitmap
            Dim obj As Object = Manager.GetObject(ResourceStrings.DwgIconName(), resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Function
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Function GetSheetIcon() As System.Drawing.Bitmap
            Dim obj As Object = Manager.GetObject(ResourceStrings.SheetIconName(), resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Function
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Function GetSheetIconAlternate() As System.Drawing.Bitmap
            Dim obj As Object = Manager.GetObject(ResourceStrings.SheetIconAlternateName(), resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Function
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Function GetSubSetIcon() As System.Drawing.Bitmap
            Dim obj As Object = Manager.GetObject(ResourceStrings.SubSetIconName(), resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Function
    End Module
End Namespace
