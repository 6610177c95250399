' Stand-in for Microsoft Excel, which these machines lack: a worksheet, its cells, page setup,
' page breaks and shapes, kept in memory.

''' <summary>A worksheet. Cells are kept only where something was written to them.</summary>
<Serializable>
Public Class Worksheet
    Friend Const MaxRow As Integer = 1048576, MaxCol As Integer = 16384
    Friend Const RowHeight As Double = 15, ColumnWidth As Double = 48

    <NonSerialized> Friend Book As Workbook
    Friend SheetName As String
    Friend Grid As New Dictionary(Of Long, Cell)
    Friend RowHeights As New Dictionary(Of Integer, Double)
    Friend Setup As New PageSetup
    Friend HBreaks As New List(Of Integer), VBreaks As New List(Of Integer)
    Friend ShapeList As New List(Of Shape)
    Friend ShapeCount As Integer
    Friend Merged As New List(Of Integer())
    Friend ScrollRow As Integer = 1, ScrollColumn As Integer = 1
    Friend Selected As Integer() = {1, 1, 1, 1}

    Friend Function Named(name As String) As Boolean
        Return String.Equals(SheetName, name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A name that another sheet of the workbook has throws.</summary>
    Public Property Name As String
        Get
            Return SheetName
        End Get
        Set(value As String)
            If Book.List.Exists(Function(s) s IsNot Me AndAlso s.Named(value)) Then
                Throw New ArgumentException("Another sheet is already named " + value + ".")
            End If
            SheetName = value
        End Set
    End Property

    ''' <summary>Makes this the active sheet of the active workbook.</summary>
    Public Sub [Select]()
        Book.Active = Me
        Book.Activate()
    End Sub

    ''' <summary>
    ''' Copies the sheet after the given one, in that sheet's workbook and under a new name, or
    ''' without one into a new workbook. The copy becomes the active sheet.
    ''' </summary>
    Public Sub Copy(Optional After As Worksheet = Nothing)
        Dim twin = Store.Clone(Me)
        If After Is Nothing Then
            Dim book As New Workbook
            book.List.Add(twin)
            Me.Book.App.Workbooks.Attach(book)
        Else
            Dim n = 2
            Do While After.Book.List.Exists(Function(s) s.Named(SheetName + " (" + CStr(n) + ")"))
                n += 1
            Loop
            twin.SheetName = SheetName + " (" + CStr(n) + ")"
            twin.Book = After.Book
            After.Book.List.Insert(After.Book.List.IndexOf(After) + 1, twin)
        End If
        twin.Select()
    End Sub

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 1, 1, MaxRow, MaxCol)
        End Get
    End Property

    ''' <summary>The box spanning both ranges.</summary>
    Public Function Range(cell1 As Range, cell2 As Range) As Range
        Return New Range(Me, Math.Min(cell1.R1, cell2.R1), Math.Min(cell1.C1, cell2.C1),
                         Math.Max(cell1.R2, cell2.R2), Math.Max(cell1.C2, cell2.C2))
    End Function

    Public Function Rows(row As Integer) As Range
        Return New Range(Me, row, 1, row, MaxCol)
    End Function

    Public Function Columns(col As Integer) As Range
        Return New Range(Me, 1, col, MaxRow, col)
    End Function

    ''' <summary>The box around the cells with a value or a format; A1 on an empty sheet.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Dim used = Grid.Where(Function(kv) kv.Value.Used).Select(Function(kv) kv.Key).ToList()
            If used.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
            Return New Range(Me, CInt(used.Min(Function(k) k \ Cell.RowKey)), CInt(used.Min(Function(k) k Mod Cell.RowKey)),
                             CInt(used.Max(Function(k) k \ Cell.RowKey)), CInt(used.Max(Function(k) k Mod Cell.RowKey)))
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return Setup
        End Get
    End Property

    Public ReadOnly Property HPageBreaks As PageBreaks
        Get
            Return New PageBreaks(HBreaks, True)
        End Get
    End Property

    Public ReadOnly Property VPageBreaks As PageBreaks
        Get
            Return New PageBreaks(VBreaks, False)
        End Get
    End Property

    Public ReadOnly Property QueryTables As QueryTables
        Get
            Return New QueryTables
        End Get
    End Property

    Public ReadOnly Property Pictures As Pictures
        Get
            Return New Pictures(Me)
        End Get
    End Property

    Public ReadOnly Property OLEObjects As OLEObjects
        Get
            Return New OLEObjects(Me)
        End Get
    End Property

    Public ReadOnly Property Shapes As Shapes
        Get
            Return New Shapes(Me)
        End Get
    End Property

    ''' <summary>Reaches no printer: the job is recorded in the application's PrintJobs.</summary>
    Public Sub PrintOut(Optional Copies As Integer = 1, Optional Collate As Boolean = True, Optional ActivePrinter As String = Nothing)
        Book.App.PrintJobs.Add((SheetName, Copies, Collate, If(ActivePrinter, Book.App.ActivePrinter)))
    End Sub

    ''' <summary>The cell at row, col, created when it is not kept yet.</summary>
    Friend Function CellAt(row As Integer, col As Integer) As Cell
        Dim found = Peek(row, col)
        If found Is Nothing Then
            found = New Cell
            Grid.Add(row * Cell.RowKey + col, found)
        End If
        Return found
    End Function

    Friend Function Peek(row As Integer, col As Integer) As Cell
        Dim found As Cell = Nothing
        Grid.TryGetValue(row * Cell.RowKey + col, found)
        Return found
    End Function

    Friend ReadOnly Property Selection As Range
        Get
            Return New Range(Me, Selected(0), Selected(1), Selected(2), Selected(3))
        End Get
    End Property

    ''' <summary>Points from the sheet's top to the top of the row.</summary>
    Friend Function TopOf(row As Integer) As Double
        Return (row - 1) * RowHeight + RowHeights.Where(Function(kv) kv.Key < row).Sum(Function(kv) kv.Value - RowHeight)
    End Function
End Class

''' <summary>Headers, footers and the first page number of a sheet.</summary>
<Serializable>
Public Class PageSetup
    Public Property LeftHeader As String
    Public Property CenterHeader As String
    Public Property RightHeader As String
    Public Property LeftFooter As String
    Public Property CenterFooter As String
    Public Property RightFooter As String
    Public Property FirstPageNumber As Integer
End Class

''' <summary>A sheet's horizontal breaks (rows they stand above) or vertical ones (columns they stand left of).</summary>
Public Class PageBreaks
    Private ReadOnly Breaks As List(Of Integer), Horizontal As Boolean

    Friend Sub New(breaks As List(Of Integer), horizontal As Boolean)
        Me.Breaks = breaks
        Me.Horizontal = horizontal
    End Sub

    Public Sub Add(Before As Range)
        Breaks.Add(If(Horizontal, Before.R1, Before.C1))
    End Sub
End Class
