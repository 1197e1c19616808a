Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Ookii.Dialogs
Namespace BrimeBex.AutoCAD_Select
''' <summary>
''' Represent an AutoCAD Drawing object like: Layout, ModelSpace, Block, Layer, Linetype, TextStyle, DimStyle, UCS, RegApp
''' </summary>
Public Class DrawingObject
    ''' <summary>
    ''' A public object that can be use to store some additional information. Invisible to AutoCAD_Select Object Model
    ''' </summary>
    Public Tag As String
    Public Desc As String
    Private mName As String
    Private mParent As DrawingFile
    ''' <summary>
    ''' Defaults to 0 for objects other than layouts, so sorting those by TabOrder gives no
    ''' meaningful order.
    ''' </summary>
    Private mTabOrder As Integer
    Public XTagObject As Object
    ''' <summary>
    ''' Return the object's TabOrder. This is useful for Layout only.
    ''' </summary>
    Public ReadOnly Property TabOrder As Integer
        Get
            Return mTabOrder
        End Get
    End Property

    ''' <summary>
    ''' Return the Object Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property [Name] As String
        Get
            Return mName
        End Get
    End Property
    ''' <summary>
    ''' Return the DrawingFile where this object store.
    ''' </summary>
    Public ReadOnly Property Parent As DrawingFile
        Get
            ' This is the file that created the object. Copies made through CopyObjectsFrom keep
            ' pointing at that original file.
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' Prevents creating an object without a name and parent.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Create an DrawingObject
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Parent"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Name As String, ByVal Parent As DrawingFile, Optional ByVal TabOrder As Integer = 0)
        ' The name is stored as given, with its case kept. Filtering upper-cases a copy.
        mName = Name
        mParent = Parent
        mTabOrder = TabOrder
    End Sub
End Class
End Namespace
