' Lazily creates one ResourceManager over the assembly's embedded resource set and hands out four
' bitmaps from it by fixed keys. Each bitmap property calls Resources first, so the manager exists
' before any lookup, and each lookup passes the shared culture field.
Imports System.Globalization
Imports System.Resources


''' <summary>
'''   A strongly-typed resource class, for looking up localized strings, etc.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module ImageResources
    
    Private resourceMan As Global.System.Resources.ResourceManager
    
    ''' <summary>
    ''' When this is Nothing, GetObject falls back to the current thread's CurrentUICulture.
    ''' </summary>
    Private resourceCulture As Global.System.Globalization.CultureInfo
    
    '<summary>
    '  Returns the cached ResourceManager instance used by this class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property Resources() As Global.System.Resources.ResourceManager
        Get
            ' The manager is built on first access only and then reused for every later lookup.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                ' The base name must match the embedded resource name, or the first GetObject call
                ' throws MissingManifestResourceException.
                resourceMan = New Global.System.Resources.ResourceManager("BrimeBex.Resources", GetType(ImageResources).Assembly)
            End If
            Return resourceMan
        End Get
    End Property
    
    '<summary>
    '  Overrides the current thread's CurrentUICulture property for all
    '  resource lookups using this strongly typed resource class.
    '</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            ' A new value applies to every lookup made after it is set.
            resourceCulture = value
        End Set
    End Property
    
    Friend ReadOnly Property LoadBitmapAlpha() As System.Drawing.Bitmap
        Get
            ' A missing key makes GetObject return Nothing, which the cast passes through; a
            ' stored object that is not a Bitmap throws InvalidCastException.
            Return CType(Resources.GetObject("BitmapAlpha", resourceCulture), System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend ReadOnly Property LoadBitmapBeta() As System.Drawing.Bitmap
        Get
            Return CType(Resources.GetObject("BitmapBeta", resourceCulture), System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend ReadOnly Property LoadBitmapGamma() As System.Drawing.Bitmap
        Get
            Return CType(Resources.GetObject("BitmapGamma", resourceCulture), System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend ReadOnly Property LoadBitmapDelta() As System.Drawing.Bitmap
        Get
            ' Like the other three properties, this returns whatever the manager resolves for its
            ' key under the current culture setting.
            Return CType(Resources.GetObject("BitmapDelta", resourceCulture), System.Drawing.Bitmap)
        End Get
    End Property
End Module
