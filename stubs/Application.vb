' Stand-in for Microsoft Excel, which these machines lack: the application, its open workbooks
' and its window. It only holds in memory what the callers set; it draws nothing and prints nothing.

''' <summary>The spreadsheet application.</summary>
Public Class ApplicationClass
    Public Property AlertBeforeOverwriting As Boolean = True
    Public Property DisplayAlerts As Boolean = True
    Public Property ScreenUpdating As Boolean = True
    Public Property Visible As Boolean
    ''' <summary>1 for A1 style, -4150 for R1C1 style.</summary>
    Public Property ReferenceStyle As Integer = 1
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property ActivePrinter As String = "Stand-in Printer"
    Public ReadOnly Property Workbooks As New Workbooks(Me)
    ''' <summary>Each PrintOut lands here instead of on a printer.</summary>
    Public ReadOnly Property PrintJobs As New List(Of (Sheet As String, Copies As Integer, Collate As Boolean, Printer As String))

    Friend Book As Workbook
    Friend Clipboard As Range

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Book
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return Book?.Active
        End Get
    End Property

    Public ReadOnly Property Selection As Range
        Get
            Return ActiveSheet?.Selection
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return New Window(Me)
        End Get
    End Property

    ''' <summary>True while a copied range waits to be pasted; setting False drops it.</summary>
    Public Property CutCopyMode As Boolean
        Get
            Return Clipboard IsNot Nothing
        End Get
        Set(value As Boolean)
            If Not value Then Clipboard = Nothing
        End Set
    End Property

    Public Sub Quit()
        For Each book In Workbooks.Items.ToList()
            book.Close()
        Next
    End Sub
End Class

''' <summary>The workbooks open in the application.</summary>
Public Class Workbooks
    Private ReadOnly App As ApplicationClass
    Friend ReadOnly Items As New List(Of Workbook)

    Friend Sub New(app As ApplicationClass)
        Me.App = app
    End Sub

    ''' <summary>A new workbook with one sheet, Sheet1, made active.</summary>
    Public Function Add() As Workbook
        Dim book As New Workbook
        book.List.Add(New Worksheet With {.SheetName = "Sheet1"})
        book.Active = book.List(0)
        Return Attach(book)
    End Function

    ''' <summary>Reads back a file written by Workbook.SaveAs; any other file throws.</summary>
    Public Function Open(fileName As String) As Workbook
        Using stream = File.OpenRead(fileName)
            Return Attach(Store.Read(Of Workbook)(stream))
        End Using
    End Function

    Friend Function Attach(book As Workbook) As Workbook
        book.App = App
        For Each sheet In book.List
            sheet.Book = book
        Next
        Items.Add(book)
        book.Activate()
        Return book
    End Function
End Class

''' <summary>The window on the active sheet: its scroll position.</summary>
Public Class Window
    Private ReadOnly App As ApplicationClass

    Friend Sub New(app As ApplicationClass)
        Me.App = app
    End Sub

    Public Property ScrollRow As Integer
        Get
            Return App.ActiveSheet.ScrollRow
        End Get
        Set(value As Integer)
            App.ActiveSheet.ScrollRow = value
        End Set
    End Property

    Public Property ScrollColumn As Integer
        Get
            Return App.ActiveSheet.ScrollColumn
        End Get
        Set(value As Integer)
            App.ActiveSheet.ScrollColumn = value
        End Set
    End Property
End Class

''' <summary>Writes and reads the stand-in's model as XML; also used to copy a sheet.</summary>
Friend Module Store
    Private Function Serializer(type As Type) As DataContractSerializer
        Return New DataContractSerializer(type, {GetType(Picture), GetType(OLEObject)}, Integer.MaxValue, False, True, Nothing)
    End Function

    Friend Sub Write(graph As Object, stream As Stream)
        Serializer(graph.GetType()).WriteObject(stream, graph)
    End Sub

    Friend Function Read(Of T)(stream As Stream) As T
        Return DirectCast(Serializer(GetType(T)).ReadObject(stream), T)
    End Function

    Friend Function Clone(Of T)(graph As T) As T
        Using stream As New MemoryStream
            Write(graph, stream)
            stream.Position = 0
            Return Read(Of T)(stream)
        End Using
    End Function
End Module
