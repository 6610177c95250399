' Stand-in for Microsoft Excel, which these machines lack: pictures and linked objects on a sheet.
' A shape keeps its file's name and its place; nothing is drawn.

''' <summary>A shape on a sheet, named after its kind and a number counted per sheet.</summary>
<Serializable>
Public MustInherit Class Shape
    Friend Owner As Worksheet
    Friend ShapeName As String, FileName As String

    Friend Sub New(owner As Worksheet, kind As String, fileName As String)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("No such file.", fileName)
        owner.ShapeCount += 1
        Me.Owner = owner
        Me.ShapeName = kind + " " + CStr(owner.ShapeCount)
        Me.FileName = fileName
        owner.ShapeList.Add(Me)
    End Sub

    Public Property Left As Double
    Public Property Top As Double

    Public Sub Delete()
        Owner.ShapeList.Remove(Me)
    End Sub
End Class

<Serializable>
Public Class Picture
    Inherits Shape

    Friend Sub New(owner As Worksheet, fileName As String)
        MyBase.New(owner, "Picture", fileName)
    End Sub

    Public Property Width As Double
    Public Property Height As Double
End Class

<Serializable>
Public Class OLEObject
    Inherits Shape
    Friend LineVisible As Integer = -1

    Friend Sub New(owner As Worksheet, fileName As String)
        MyBase.New(owner, "Object", fileName)
    End Sub

    ''' <summary>Reads the linked file again: fails while it is gone or locked.</summary>
    Public Sub Update()
        File.OpenRead(FileName).Dispose()
    End Sub

    Public ReadOnly Property ShapeRange As ShapeRange
        Get
            Return New ShapeRange(Me)
        End Get
    End Property
End Class

''' <summary>The outline of an object: ShapeRange.Line.Visible.</summary>
Public Class ShapeRange
    Private ReadOnly Shape As OLEObject

    Friend Sub New(shape As OLEObject)
        Me.Shape = shape
    End Sub

    Public ReadOnly Property Line As LineFormat
        Get
            Return New LineFormat(Shape)
        End Get
    End Property
End Class

Public Class LineFormat
    Private ReadOnly Shape As OLEObject

    Friend Sub New(shape As OLEObject)
        Me.Shape = shape
    End Sub

    Public Property Visible As Integer
        Get
            Return Shape.LineVisible
        End Get
        Set(value As Integer)
            Shape.LineVisible = value
        End Set
    End Property
End Class

Public Class Pictures
    Private ReadOnly Sheet As Worksheet

    Friend Sub New(sheet As Worksheet)
        Me.Sheet = sheet
    End Sub

    ''' <summary>A missing file throws.</summary>
    Public Function Insert(fileName As String) As Picture
        Return New Picture(Sheet, fileName)
    End Function
End Class

Public Class OLEObjects
    Private ReadOnly Sheet As Worksheet

    Friend Sub New(sheet As Worksheet)
        Me.Sheet = sheet
    End Sub

    ''' <summary>A missing file throws. The object keeps its file; Link and DisplayAsIcon change nothing here.</summary>
    Public Function Add(Filename As String, Optional Link As Boolean = False, Optional DisplayAsIcon As Boolean = False) As OLEObject
        Return New OLEObject(Sheet, Filename)
    End Function
End Class

''' <summary>The shapes of a sheet by name; an unknown name throws.</summary>
Public Class Shapes
    Private ReadOnly Sheet As Worksheet

    Friend Sub New(sheet As Worksheet)
        Me.Sheet = sheet
    End Sub

    Default Public ReadOnly Property Item(name As String) As Shape
        Get
            Return Sheet.ShapeList.First(Function(s) s.ShapeName = name)
        End Get
    End Property
End Class
