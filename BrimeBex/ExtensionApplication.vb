' Hooks the add-in into AutoCAD's load cycle: on load it runs the NorsaFen.LoadSharedDlls patch
' step before StartUp_Class_1.Init, and on unload it hands off to StartUp_Class_1.Terminate.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Toolbox

#Region "AutoCAD setup"

#Region "Loads"

Public Class ExtensionApplication
    Implements IExtensionApplication


    Public Sub Initialize() Implements IExtensionApplication.Initialize
        NorsaFen.LoadSharedDlls.Patch(Nothing, Nothing)

        StartUp_Class_1.Init()

    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
        StartUp_Class_1.Terminate()
    End Sub

End Class

#End Region

#End Region
