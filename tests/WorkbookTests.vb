''' <summary>The application and its workbooks.</summary>
Public Class WorkbookTests
    Inherits Session

    ''' <summary>
    ''' Each test gets its own instance, so each gets a fresh file name in the temp folder.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ksp-test-" + Guid.NewGuid().ToString("N") + ".xml")

    <Fact>
    Public Sub StartsQuietShowsPicksStyleAndEnds()
        ' After sInit, alerts, overwrite prompts and screen updating are all off.
        Assert.False(Excel.DisplayAlerts Or Excel.AlertBeforeOverwriting Or Excel.ScreenUpdating)
        ' Style 2 selects R1C1 (-4150) and style 1 selects A1.
        Assert.True(xls.sReferenceStyle(app, 2))
        Assert.Equal(-4150, Excel.ReferenceStyle)
        Assert.True(xls.sReferenceStyle(app, 1))
        Assert.Equal(1, Excel.ReferenceStyle)
        Assert.True(xls.sShow(app))
        Assert.True(Excel.Visible And Excel.ScreenUpdating)

        ' Letting go leaves the application and its workbook open; quitting closes them.
        Dim running = Excel
        ' False lets go of the application without quitting, so its workbook stays open. It is
        ' reattached afterwards so it can be quit for real.
        xls.sTerm(app, False)
        Assert.Null(app.objApp)
        Assert.Single(running.Workbooks.Items)
        app.objApp = running
        xls.sTerm(app)
        Assert.Null(app.objApp)
        Assert.Empty(running.Workbooks.Items)
    End Sub

    <Fact>
    Public Sub CreatesAWorkbookWithOneSheet()
        Assert.Same(Excel.ActiveWorkbook, Book)
        Assert.Equal(1, Book.Sheets.Count)
        Assert.Equal("Sheet1", Book.Sheets(1).Name)
    End Sub

    <Fact>
    Public Sub SavesOnTheFirstSheetAtA1AndOpensAgain()
        ' The second sheet is left with E5 selected and scrolled to row 40, so the test can check
        ' that saving resets the view.
        Book.Sheets(1).Copy(After:=Book.Sheets(1))
        Book.Sheets(2).Cells(5, 5).Select()
        Excel.ActiveWindow.ScrollRow = 40
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1 (2)", 2, 3, "kept"))

        Dim saved = Book
        ' The XlsOut save keeps the reference, while sSaveFile lets go of it.
        Assert.True(xls.sXlsOutSaveFile(app, saved, path))
        Assert.NotNull(saved)
        Assert.True(xls.sSaveFile(app, saved, path))
        Assert.Null(saved)
        xls.sCloseFile(app, Book)

        Dim opened As Object = Nothing
        Assert.True(xls.sOpenFile(app, opened, path))
        ' The reopened file opens on its first sheet, with each sheet back at A1 and scroll row 1.
        Assert.Equal("Sheet1", Excel.ActiveSheet.Name)
        For Each sheet As Excel.Worksheet In {opened.Sheets(1), opened.Sheets(2)}
            Assert.Equal({1, 1, 1, 1}, sheet.Selected)
            Assert.Equal(1, sheet.ScrollRow)
        Next
        Assert.Equal("kept", xls.sGetValue(app, opened, "Sheet1 (2)", 2, 3))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub OpeningAMissingFileFailsAndLogs()
        Dim opened As Object = Nothing
        Assert.False(xls.sOpenFile(app, opened, path))
        ' On failure, the out argument stays Nothing.
        Assert.Null(opened)
        Assert.StartsWith("ERROR,sOpenFile,", LastLogLine())
    End Sub

    <Fact>
    Public Sub ClosesAWorkbookOnce()
        Dim closing = Book
        xls.sCloseFile(app, closing)
        Assert.Null(closing)
        Assert.Empty(Excel.Workbooks.Items)
        Assert.Null(Excel.ActiveWorkbook)
        ' A second close, with a reference that is already Nothing, must simply do nothing.
        xls.sCloseFile(app, closing)
    End Sub

    <Fact>
    Public Sub PrintsEverySheetOnTheActiveOrANamedPrinter()
        Book.Sheets(1).Copy(After:=Book.Sheets(1))
        Assert.True(xls.sPrintFile(app, Book))
        ' Each call prints every sheet once: first on the active printer, then on the named one.
        Assert.True(xls.sPrintFileWithPrinterId(app, Book, "Office"))
        Assert.Equal({("Sheet1", 1, True, "Stand-in Printer"), ("Sheet1 (2)", 1, True, "Stand-in Printer"),
                      ("Sheet1", 1, True, "Office"), ("Sheet1 (2)", 1, True, "Office")}, Excel.PrintJobs)
        ' The last log line is the active printer's name.
        Assert.Equal("Stand-in Printer", LastLogLine())
    End Sub

    <Fact>
    Public Sub AFailingCallReturnsFalseAndLogsItsLine()
        Assert.False(xls.sSetValue(app, Book, "Missing", 1, 1, "x"))
        ' Log lines take the form ERROR, the routine name, then the message.
        Assert.Equal("ERROR,sSetValue,No sheet is named Missing.", LastLogLine())
    End Sub

    <Fact>
    Public Sub HandsOutANewDataAccessObjectEachTime()
        ' The factory builds a new object on every call instead of sharing one.
        Assert.NotSame(z1daoFactory.getDao(), z1daoFactory.getDao())
        Assert.IsType(Of z0dbResultset)(z1daoFactory.getDbResultset())
    End Sub
End Class
