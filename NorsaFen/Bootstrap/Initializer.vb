Imports System.Reflection

Namespace Bootstrap

''' <summary>
''' Prepare and Release have no body. ExtensionApplication calls them on load and unload.
''' </summary>
Friend Class Initializer

    Public Shared Sub PrepareAssemblies()
    End Sub

    Public Shared Sub ReleaseAssemblies()
    End Sub

    Public Shared Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
    End Function

End Class

End Namespace
