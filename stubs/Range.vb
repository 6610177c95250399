' Stand-in for Microsoft Excel, which these machines lack: ranges of cells and what can be set
' on them. Formulas are kept as text and never evaluated.

''' <summary>A cell, a box of cells, whole rows or whole columns of a sheet.</summary>
Public Class Range
    Friend ReadOnly Sheet As Worksheet, R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer

    Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
        Me.Sheet = sheet
        Me.R1 = r1
        Me.C1 = c1
        Me.R2 = r2
        Me.C2 = c2
    End Sub

    Friend Function Holds(row As Long, col As Long) As Boolean
        Return row >= R1 AndAlso row <= R2 AndAlso col >= C1 AndAlso col <= C2
    End Function

    Friend Iterator Function AllCells() As IEnumerable(Of Cell)
        For row = R1 To R2
            For col = C1 To C2
                Yield Sheet.CellAt(row, col)
            Next
        Next
    End Function

    ''' <summary>The cell at row, col counted from this range's top-left cell.</summary>
    Default Public ReadOnly Property Item(row As Integer, col As Integer) As Range
        Get
            Return New Range(Sheet, R1 + row - 1, C1 + col - 1, R1 + row - 1, C1 + col - 1)
        End Get
    End Property

    ''' <summary>Text that reads as a number is kept as one, unless the cell's format is text ("@").</summary>
    Public Property Value As Object
        Get
            Return Sheet.Peek(R1, C1)?.Value
        End Get
        Set(value As Object)
            For Each cell In AllCells()
                cell.Assign(value)
            Next
        End Set
    End Property

    Public Property FormulaR1C1 As String
        Get
            Return Sheet.Peek(R1, C1)?.Formula
        End Get
        Set(value As String)
            For Each cell In AllCells()
                cell.Formula = value
            Next
        End Set
    End Property

    Public Property NumberFormatLocal As String
        Get
            Return If(Sheet.Peek(R1, C1)?.NumberFormat, Cell.General)
        End Get
        Set(value As String)
            For Each cell In AllCells()
                cell.NumberFormat = value
            Next
        End Set
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Me)
        End Get
    End Property

    ''' <summary>7 left, 8 top, 9 bottom, 10 right, 11 inside vertical, 12 inside horizontal.</summary>
    Public Function Borders(index As Integer) As Border
        Return New Border(Me, index)
    End Function

    ''' <summary>Setting True records the merged area and keeps only its upper-left value.</summary>
    Public Property MergeCells As Boolean
        Get
            Return Sheet.Merged.Exists(Function(box) box.SequenceEqual({R1, C1, R2, C2}))
        End Get
        Set(value As Boolean)
            If Not value Then Return
            For Each cell In AllCells().Skip(1)
                cell.Value = Nothing
            Next
            Sheet.Merged.Add({R1, C1, R2, C2})
        End Set
    End Property

    Public Function Characters(Start As Integer, Length As Integer) As Characters
        Return New Characters(Sheet.CellAt(R1, C1), Start, Length)
    End Function

    ''' <summary>Makes the sheet active and this range its selection.</summary>
    Public Sub [Select]()
        Sheet.Select()
        Sheet.Selected = {R1, C1, R2, C2}
    End Sub

    Public Sub Copy()
        Sheet.Book.App.Clipboard = Me
    End Sub

    ''' <summary>
    ''' Pastes the copied range's formats (Paste -4122): each cell takes the interior colour,
    ''' borders and number format of the source cell at the same offset from the top-left.
    ''' </summary>
    Public Sub PasteSpecial(Optional Paste As Integer = -4104, Optional Operation As Integer = -4142,
                            Optional SkipBlanks As Boolean = False, Optional Transpose As Boolean = False)
        If Paste <> -4122 Then Throw New NotSupportedException("Only formats (-4122) are pasted.")
        Dim source = Sheet.Book.App.Clipboard
        If source Is Nothing Then Throw New InvalidOperationException("Nothing was copied.")
        Dim formats = (From kv In source.Sheet.Grid
                       Let row = CInt(kv.Key \ Cell.RowKey), col = CInt(kv.Key Mod Cell.RowKey)
                       Where source.Holds(row, col) AndAlso Holds(row - source.R1 + R1, col - source.C1 + C1)
                       Select Row = row - source.R1 + R1, Col = col - source.C1 + C1, Format = kv.Value.FormatCopy()).ToList()
        For Each kv In Sheet.Grid.Where(Function(c) Holds(c.Key \ Cell.RowKey, c.Key Mod Cell.RowKey))
            kv.Value.TakeFormat(New Cell)
        Next
        For Each f In formats
            Sheet.CellAt(f.Row, f.Col).TakeFormat(f.Format)
        Next
    End Sub

    Public ReadOnly Property EntireRow As Range
        Get
            Return New Range(Sheet, R1, 1, R2, Worksheet.MaxCol)
        End Get
    End Property

    ''' <summary>Each row's height becomes the standard height times the most lines in any of its cells.</summary>
    Public Sub AutoFit()
        For Each row In Sheet.RowHeights.Keys.Where(Function(r) r >= R1 AndAlso r <= R2).ToList()
            Sheet.RowHeights.Remove(row)
        Next
        For Each line In Sheet.Grid.Where(Function(c) c.Key \ Cell.RowKey >= R1 AndAlso c.Key \ Cell.RowKey <= R2 AndAlso c.Value.Value IsNot Nothing) _
                                   .GroupBy(Function(c) CInt(c.Key \ Cell.RowKey))
            Dim lines = line.Max(Function(c) CStr(c.Value.Value).Split(ChrW(10)).Length)
            If lines > 1 Then Sheet.RowHeights(line.Key) = Worksheet.RowHeight * lines
        Next
    End Sub

    ''' <summary>The numbers of the range's rows.</summary>
    Public ReadOnly Property Rows As List(Of Integer)
        Get
            Return Enumerable.Range(R1, R2 - R1 + 1).ToList()
        End Get
    End Property

    ''' <summary>Points from the sheet's left edge.</summary>
    Public ReadOnly Property Left As Double
        Get
            Return (C1 - 1) * Worksheet.ColumnWidth
        End Get
    End Property

    ''' <summary>Points from the sheet's top edge.</summary>
    Public ReadOnly Property Top As Double
        Get
            Return Sheet.TopOf(R1)
        End Get
    End Property
End Class

''' <summary>What a cell keeps: value, formula and format.</summary>
<Serializable>
Friend Class Cell
    Friend Const RowKey As Long = 65536, General As String = "General"

    Friend Value As Object
    Friend Formula As String
    Friend NumberFormat As String = General
    Friend Color As Integer?
    ''' <summary>Line style, weight and colour index of the left, top, bottom and right edges.</summary>
    Friend Edges(11) As Integer
    Friend Superscript As New List(Of Integer)

    Friend Sub Assign(given As Object)
        Dim number As Double
        If TypeOf given Is String AndAlso NumberFormat <> "@" AndAlso
           Double.TryParse(given, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
            given = number
        End If
        Value = given
    End Sub

    Friend ReadOnly Property Used As Boolean
        Get
            Return Value IsNot Nothing OrElse Formula IsNot Nothing OrElse NumberFormat <> General OrElse
                   Color.HasValue OrElse Edges.Any(Function(e) e <> 0)
        End Get
    End Property

    Friend Function FormatCopy() As Cell
        Return New Cell With {.NumberFormat = NumberFormat, .Color = Color, .Edges = CType(Edges.Clone(), Integer())}
    End Function

    Friend Sub TakeFormat(format As Cell)
        NumberFormat = format.NumberFormat
        Color = format.Color
        Edges = format.Edges
    End Sub
End Class

''' <summary>The background of a range.</summary>
Public Class Interior
    Private ReadOnly Box As Range

    Friend Sub New(box As Range)
        Me.Box = box
    End Sub

    ''' <summary>An RGB value, red in the lowest byte; white where none was set.</summary>
    Public Property Color As Integer
        Get
            Return If(Box.Sheet.Peek(Box.R1, Box.C1)?.Color, &HFFFFFF)
        End Get
        Set(value As Integer)
            For Each cell In Box.AllCells()
                cell.Color = value
            Next
        End Set
    End Property
End Class

''' <summary>
''' One border of a range. Each cell keeps its own four edges: an inside vertical border is the
''' right edge of every cell but the last column's, an inside horizontal one the bottom edge of
''' every cell but the last row's.
''' </summary>
Public Class Border
    Private ReadOnly Box As Range, Index As Integer

    Friend Sub New(box As Range, index As Integer)
        Me.Box = box
        Me.Index = index
    End Sub

    Private Iterator Function Slots(create As Boolean) As IEnumerable(Of (Cell As Cell, Slot As Integer))
        Dim edge = If(Index = 11, 10, If(Index = 12, 9, Index))
        For row = Box.R1 To Box.R2
            For col = Box.C1 To Box.C2
                If {col = Box.C1, row = Box.R1, row = Box.R2, col = Box.C2, col < Box.C2, row < Box.R2}(Index - 7) Then
                    Dim cell = If(create, Box.Sheet.CellAt(row, col), Box.Sheet.Peek(row, col))
                    If cell IsNot Nothing Then Yield (cell, (edge - 7) * 3)
                End If
            Next
        Next
    End Function

    Private Function Read(part As Integer) As Integer
        Return Slots(False).Select(Function(s) s.Cell.Edges(s.Slot + part)).FirstOrDefault()
    End Function

    Private Sub Write(part As Integer, value As Integer)
        For Each s In Slots(True)
            s.Cell.Edges(s.Slot + part) = value
        Next
    End Sub

    Public Property LineStyle As Integer
        Get
            Return Read(0)
        End Get
        Set(value As Integer)
            Write(0, value)
        End Set
    End Property

    Public Property Weight As Integer
        Get
            Return Read(1)
        End Get
        Set(value As Integer)
            Write(1, value)
        End Set
    End Property

    Public Property ColorIndex As Integer
        Get
            Return Read(2)
        End Get
        Set(value As Integer)
            Write(2, value)
        End Set
    End Property
End Class

''' <summary>Some characters of a cell's text; Font gives their font, which here is only Superscript.</summary>
Public Class Characters
    Private ReadOnly Owner As Cell, Start As Integer, Length As Integer

    Friend Sub New(owner As Cell, start As Integer, length As Integer)
        Me.Owner = owner
        Me.Start = start
        Me.Length = length
    End Sub

    Public ReadOnly Property Font As Characters
        Get
            Return Me
        End Get
    End Property

    Public Property Superscript As Boolean
        Get
            Return Enumerable.Range(Start, Length).All(Function(i) Owner.Superscript.Contains(i))
        End Get
        Set(value As Boolean)
            For Each i In Enumerable.Range(Start, Length)
                Owner.Superscript.Remove(i)
                If value Then Owner.Superscript.Add(i)
            Next
        End Set
    End Property
End Class
