' Activates the referenced component libraries and creates the shared license object, then prints
' a product banner to the AutoCAD command line. Init runs ActivateDlls first, which builds
' LicenseOptions from the executing assembly and stores the result in JTBW_License. After that,
' Init writes the banner only when a drawing is open. ThisAssemblyInfo supplies the product name,
' version and company for the banner and for library activation.
Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Acaddb = Autodesk.AutoCAD.DatabaseServices
Imports Acadap = Autodesk.AutoCAD.ApplicationServices
Imports BrimeBex.AutoCAD_Select
Imports AutoCAD_SheetSet
Imports FENROTOR.AutoCAD
Imports FENROTOR.AutoCAD.Attribute.Spreadsheet
Imports FENROTOR_World
Imports _7cadAppForm

Friend Class StartUp_Class_1

    ''' <summary>
    ''' Stays Nothing until Init has run ActivateDlls.
    ''' </summary>
    Public Shared JTBW_License As License

    Public Shared Sub Init()

        ActivateDlls()

        ' Activation runs whether or not a drawing is open, but the banner is skipped when
        ' ThisDocument returns Nothing.
        If ThisDocument() IsNot Nothing Then StartUpNote()

    End Sub

    Public Shared Sub Terminate()

    End Sub

    Private Shared Sub StartUpNote()
        ThisEditor.WriteMessage(vbCrLf & vbCrLf & "--------------------------------------------------------" &
      vbCrLf & ThisAssemblyInfo.ProductName & " | Ver " & ThisAssemblyInfo.Version.ToString & " | " & ThisAssemblyInfo.CompanyName &
      vbCrLf & "--------------------------------------------------------" & vbCrLf)
    End Sub

    Private Shared Sub ActivateDlls()
        'Activate(s) commons dll
        Commons1.Activate("YOUR_ACTIVATION_CODE")
        Commons2.Activate("YOUR_ACTIVATION_CODE")
        Toolbox.Commons1.Activate("YOUR_ACTIVATION_CODE")
        Toolbox.Commons2.Activate("YOUR_ACTIVATION_CODE")
        Plot.Activate("YOUR_ACTIVATION_CODE")
        dgvAttributesSpreadsheet.Activate("YOUR_ACTIVATION_CODE")

        SheetSet.Activate("YOUR_ACTIVATION_CODE", ThisAssemblyInfo.ProductName)
        BrimeBex.AutoCAD_Select.Commons.Activate("YOUR_ACTIVATION_CODE", ThisAssemblyInfo.ProductName)
        dgvAttributesSpreadsheet.Activate("YOUR_ACTIVATION_CODE")

        ' AppPath is the folder holding this assembly. ProductName uses a null-conditional read,
        ' so it becomes Nothing when the assembly has no AssemblyProductAttribute.
        Dim LicenseOpt = New LicenseOptions
        With LicenseOpt
            Dim Asm As Assembly = [Assembly].GetExecutingAssembly(),
                    Path As String = Asm.Location
            .AppPath = IO.Path.GetDirectoryName(Path)
            .iCode = "YOUR_ICODE"
            .ProductName = Asm.GetCustomAttribute(Of AssemblyProductAttribute)?.Product
            .ProductVersion = Asm.GetName.Version
            .AcadAppCOM = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
            .SpecialKey = "YOUR_SPECIAL_KEY"
            .TrialMode = License.TrialMode.He_Ras_Trial
            .TrialLimit = 30
        End With
        JTBW_License = License.NewLicense(LicenseOpt, "YOUR_ACTIVATION_CODE")
    End Sub

    ''' <summary>
    ''' Builds a new AssemblyInfo for this assembly on every call. Nothing is cached.
    ''' </summary>
    Public Shared Function ThisAssemblyInfo() As AssemblyInfo
        Return New AssemblyInfo([Assembly].GetExecutingAssembly)
    End Function
End Class
