' AutoCAD calls Initialize on load, which hooks assembly resolution before preparing assemblies,
' and calls Terminate on unload.
Imports Autodesk.AutoCAD.Runtime

Namespace NorsaFen
Public Class ExtensionApplication
    Implements IExtensionApplication

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        Bootstrap.AssemblyResolver.HookAssemblyResolve(Nothing, Nothing)
        Bootstrap.Initializer.PrepareAssemblies()
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
        Bootstrap.Initializer.ReleaseAssemblies()
    End Sub


End Class
End Namespace
