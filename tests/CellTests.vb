''' <summary>Cells and their formats.</summary>
Public Class CellTests
    Inherits Session

    <Fact>
    Public Sub WritesValuesTextFormulasAndColours()
        ' "007" typed into a general cell turns into the number 7; the assertions below check this
        ' against "1.5" and the two values sent through sXlsOutSetValues.
        Assert.True(xls.sSetValue(app, Book, "Sheet1", 1, 1, "007"))
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 1, 2, "1.5"))
        ' The values fill one row from the start cell, so "007" lands in (2,2) and "1-2" in (2,3);
        ' the text format keeps both as written.
        Assert.True(xls.sXlsOutSetValues(app, Book, "Sheet1", 2, 2, {"007", "1-2"}))
        Assert.True(xls.sSetFormula(app, Book, "Sheet1", 3, 1, "=SUM(R1C1:R2C1)"))
        ' The colour is "R,G,B". Excel stores it as R + G*256 + B*65536: 0 + 128*256 + 255*65536 =
        ' 16744448, the value checked below.
        Assert.True(xls.sSetBgcolor(app, Book, "Sheet1", 4, 1, "0,128,255"))

        ' Typed text that reads as a number becomes one; text written with the text format stays.
        Assert.Equal(7.0, Cell("Sheet1", 1, 1).Value)
        Assert.Equal(1.5, Cell("Sheet1", 1, 2).Value)
        Assert.Equal("007", Cell("Sheet1", 2, 2).Value)
        Assert.Equal("1-2", Cell("Sheet1", 2, 3).Value)
        Assert.Equal("@", Cell("Sheet1", 2, 3).NumberFormatLocal)
        Assert.Equal("=SUM(R1C1:R2C1)", Cell("Sheet1", 3, 1).FormulaR1C1)
        Assert.Equal(16744448, Cell("Sheet1", 4, 1).Interior.Color)
    End Sub

    <Fact>
    Public Sub AColourNeedsThreeNumbersAndAnEmptyOneChangesNothing()
        ' An empty colour string still returns True and leaves the cell white (&HFFFFFF).
        Assert.True(xls.sSetBgcolor(app, Book, "Sheet1", 1, 1, ""))
        Assert.Equal(&HFFFFFF, Cell("Sheet1", 1, 1).Interior.Color)
        ' Two numbers are not enough, so the call returns False and writes an
        ' "ERROR,sSetBgcolor,..." line to the log.
        Assert.False(xls.sSetBgcolor(app, Book, "Sheet1", 1, 1, "1,2"))
        Assert.StartsWith("ERROR,sSetBgcolor,", LastLogLine())
    End Sub

    <Fact>
    Public Sub ReadsACellAndCountsTheUsedRows()
        ' An empty cell reads back as Nothing, not as an empty string.
        Assert.Null(xls.sGetValue(app, Book, "Sheet1", 3, 2))
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 3, 2, "top"))
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 10, 1, "42"))
        Assert.Equal("top", xls.sGetValue(app, Book, "Sheet1", 3, 2))
        ' The number 42 comes back as the string "42".
        Assert.Equal("42", xls.sGetValue(app, Book, "Sheet1", 10, 1))
        ' Rows 3 to 10 are used: the count starts at the first used row.
        Assert.Equal(8, xls.sGetLineCount(app, Book, "Sheet1"))
        ' A missing sheet makes sGetLineCount throw instead of returning a failure value.
        Assert.Throws(Of ArgumentException)(Function() xls.sGetLineCount(app, Book, "Missing"))
    End Sub

    <Fact>
    Public Sub DrawsTheBordersTheMaskMarks()
        ' top, left, bottom, right, inside horizontal, inside vertical
        Assert.True(xls.sSetBorder(app, Book, "Sheet1", 1, 1, 2, 2, "100010", 1, 2, 3))
        Dim topLeft = Cell("Sheet1", 1, 1)
        ' Border index 8 is the top edge. The three trailing arguments (1, 2, 3) become its line
        ' style, weight and colour index.
        Assert.Equal({1, 2, 3}, {topLeft.Borders(8).LineStyle, topLeft.Borders(8).Weight, topLeft.Borders(8).ColorIndex})
        ' Index 9 is the bottom edge of (1,1). It is drawn because the fifth mask digit marks
        ' inside horizontal lines, which run between rows 1 and 2.
        Assert.Equal(1, topLeft.Borders(9).LineStyle)
        Assert.Equal(0, topLeft.Borders(7).LineStyle)
        Assert.Equal(0, topLeft.Borders(10).LineStyle)
        ' The bottom edge of the box is not marked, so row 2 gets no bottom border.
        Assert.Equal(0, Cell("Sheet1", 2, 1).Borders(9).LineStyle)

        ' A four-digit mask covers only top, left, bottom and right. This one adds the outer left
        ' (7) and right (10) edges with style 4, while inside vertical lines stay off.
        Assert.True(xls.sSetBorder(app, Book, "Sheet1", 1, 1, 2, 2, "0101", 4, 2, 1))
        Assert.Equal(4, topLeft.Borders(7).LineStyle)
        Assert.Equal(4, Cell("Sheet1", 1, 2).Borders(10).LineStyle)
        Assert.Equal(0, topLeft.Borders(10).LineStyle)
    End Sub

    <Fact>
    Public Sub CopiesFormatsOfABoxOfRowsAndOfColumns()
        Dim source = Book.Sheets(1)
        source.Cells(1, 1).Interior.Color = 255
        source.Cells(2, 2).NumberFormatLocal = "0.00"
        source.Cells(2, 2).Borders(9).LineStyle = 1
        source.Cells(2, 2).Value = "value"
        ' The copy gives a target sheet, "Sheet1 (2)", that starts with the same formats, plus a
        ' green fill at (1,5) that no copy below should touch.
        Book.Sheets(1).Copy(After:=Book.Sheets(1))
        Dim target = Book.Sheets(2)
        target.Cells(1, 5).Interior.Color = 65280

        ' Both the current and the _OLD routine must act the same. The box rows 1-2, columns 1-2
        ' goes onto rows 5-6, columns 4-5.
        For Each copy In {Function(b As Object) xls.sCopyFormat(app, b, "Sheet1 (2)", 5, 4, 6, 5, Book, "Sheet1", 1, 1, 2, 2),
                          Function(b As Object) xls.sCopyFormat_OLD(app, b, "Sheet1 (2)", 5, 4, 6, 5, Book, "Sheet1", 1, 1, 2, 2)}
            Assert.True(copy(Book))
            Assert.Equal(255, target.Cells(5, 4).Interior.Color)
            Assert.Equal("0.00", target.Cells(6, 5).NumberFormatLocal)
            Assert.Equal(1, target.Cells(6, 5).Borders(9).LineStyle)
            ' Only formats move: the source's "value" text is not copied.
            Assert.Null(target.Cells(6, 5).Value)
            ' After the copy the clipboard copy mode is off again.
            Assert.False(Excel.CutCopyMode)
            ' The fill is reset so that the next routine in the loop has to set it again.
            target.Cells(5, 4).Interior.Color = 0
        Next

        ' Whole rows 1-2 onto rows 4-5: what row 4 held before is replaced.
        For Each copy In {Function(b As Object) xls.sCopyFormatRow(app, b, "Sheet1 (2)", 4, 5, Book, "Sheet1", 1, 2),
                          Function(b As Object) xls.sCopyFormatRow_OLD(app, b, "Sheet1 (2)", 4, 5, Book, "Sheet1", 1, 2)}
            ' Row 4 gets a green cell before each copy, so the test can prove that the whole row
            ' is replaced.
            target.Cells(4, 3).Interior.Color = 65280
            Assert.True(copy(Book))
            Assert.Equal(255, target.Cells(4, 1).Interior.Color)
            Assert.Equal("0.00", target.Cells(5, 2).NumberFormatLocal)
            ' Source row 1 has no fill in column 3, so the green cell becomes white.
            Assert.Equal(&HFFFFFF, target.Cells(4, 3).Interior.Color)
        Next

        ' Columns 1-2 go onto columns 7-8. The green cell at (3,7) must come out white, because
        ' source (3,1) has no fill.
        For Each copy In {Function(b As Object) xls.sCopyFormatCol(app, b, "Sheet1 (2)", 7, 8, Book, "Sheet1", 1, 2),
                          Function(b As Object) xls.sCopyFormatCol_OLD(app, b, "Sheet1 (2)", 7, 8, Book, "Sheet1", 1, 2)}
            target.Cells(3, 7).Interior.Color = 65280
            Assert.True(copy(Book))
            Assert.Equal(255, target.Cells(1, 7).Interior.Color)
            Assert.Equal(1, target.Cells(2, 8).Borders(9).LineStyle)
            Assert.Equal(&HFFFFFF, target.Cells(3, 7).Interior.Color)
        Next
    End Sub

    <Fact>
    Public Sub FitsRowsToTheirLinesAndMergesABox()
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 2, 1, "one" + vbLf + "two" + vbLf + "three"))
        ' Row 2 holds three lines, so fitting makes it 45 points high: row 2 still starts at 15,
        ' and row 3 starts at 15 + 45 = 60.
        Assert.True(xls.sSetCellsFit(app, Book, "Sheet1"))
        Assert.Equal(15.0, Cell("Sheet1", 2, 1).Top)
        Assert.Equal(60.0, Cell("Sheet1", 3, 1).Top)

        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 2, 3, "kept"))
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 3, 6, "dropped"))
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 3, 7, "outside"))
        ' The last two arguments are a row count and a column count. Two rows and four columns
        ' from (2,3) merge the box up to (3,6).
        Assert.True(xls.sMergeCells(app, Book, "Sheet1", 2, 3, 2, 4))
        Dim sheet = Book.Sheets(1)
        Assert.True(sheet.Range(sheet.Cells(2, 3), sheet.Cells(3, 6)).MergeCells)
        Assert.Equal("kept", Cell("Sheet1", 2, 3).Value)
        ' The merge keeps only the top-left value, so "dropped" is cleared, while (3,7) lies
        ' outside the box and keeps its value.
        Assert.Null(Cell("Sheet1", 3, 6).Value)
        Assert.Equal("outside", Cell("Sheet1", 3, 7).Value)
    End Sub

    <Fact>
    Public Sub RaisesTheCharactersAtTheGivenPositions()
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 1, 1, "m2 cm3"))
        ' An empty position list raises nothing.
        Assert.True(xls.sSuperFont(app, Book, "Sheet1", 1, 1, ""))
        Assert.False(Cell("Sheet1", 1, 1).Characters(1, 6).Font.Superscript)
        ' "2:6" raises the 2nd and 6th characters of "m2 cm3", the two exponents.
        Assert.True(xls.sSuperFont(app, Book, "Sheet1", 1, 1, "2:6"))
        Dim raised = Enumerable.Range(1, 6).Select(Function(i) CBool(Cell("Sheet1", 1, 1).Characters(i, 1).Font.Superscript))
        Assert.Equal({False, True, False, False, False, True}, raised)
    End Sub
End Class
