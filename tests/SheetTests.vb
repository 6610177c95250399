''' <summary>Sheets, pages, imports and shapes.</summary>
Public Class SheetTests
    Inherits Session

    Private Function Sheet(page As String) As Excel.Worksheet
        Return Book.Sheets(page)
    End Function

    ''' <summary>
    ''' Bytes are written only when given, so TempFile() with no bytes returns a path to a file that
    ''' does not exist.
    ''' </summary>
    Private Shared Function TempFile(Optional bytes As Byte() = Nothing) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "ksp-test-" + Guid.NewGuid().ToString("N"))
        If bytes IsNot Nothing Then File.WriteAllBytes(path, bytes)
        Return path
    End Function

    <Fact>
    Public Sub CopiesASheetAfterAnotherOrIntoANewWorkbook()
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 1, 1, "source"))
        Dim other As Object = Nothing
        ' A second workbook is created so the sheet can be copied across workbooks.
        Assert.True(xls.sCreateFile(app, other))
        Dim target = other
        ' sCopyPage lets go of the target reference it is given: target ends up Nothing, so the
        ' workbook is read back through other.
        Assert.True(xls.sCopyPage(app, target, "Copied", "Sheet1", Book, "Sheet1"))
        Assert.Null(target)
        ' The copy is placed after the existing "Sheet1" and renamed "Copied".
        Assert.Equal({"Sheet1", "Copied"}, {other.Sheets(1).Name, other.Sheets(2).Name})
        Assert.Equal("source", other.Sheets("Copied").Cells(1, 1).Value)
        other.Sheets("Copied").Cells(1, 1).Value = "copy"
        ' Changing the copy leaves the source cell alone, so the two sheets are separate.
        Assert.Equal("source", Cell("Sheet1", 1, 1).Value)

        Dim alone As Object = Nothing
        ' The copied sheet becomes the only sheet of a new workbook, and that workbook is made
        ' active.
        Assert.True(xls.sCopyPageNewFile(app, alone, "Alone", Book, "Sheet1"))
        Assert.Same(Excel.ActiveWorkbook, alone)
        Assert.Equal(1, alone.Sheets.Count)
        Assert.Equal("source", alone.Sheets("Alone").Cells(1, 1).Value)
    End Sub

    <Fact>
    Public Sub ACopyFromAMissingSheetOrToATakenNameFails()
        ' A missing source sheet fails, and the log line carries CmdNewPage rather than the name
        ' of the routine called.
        Assert.False(xls.sCopyPage(app, Book, "Copied", "Sheet1", Book, "Missing"))
        Assert.StartsWith("ERROR,CmdNewPage,", LastLogLine())
        ' Nothing is passed for the by-reference workbook, so this failure needs no target at all.
        Assert.False(xls.sCopyPageNewFile(app, Nothing, "Alone", Book, "Missing"))
        ' The copy is made before the rename fails, so it stays under its own name.
        Assert.False(xls.sCopyPage(app, Book, "Sheet1", "Sheet1", Book, "Sheet1"))
        ' The copy keeps the name Excel gave it.
        Assert.Equal("Sheet1 (2)", Book.Sheets(2).Name)
    End Sub

    <Fact>
    Public Sub RenamesASheetButNotToATakenName()
        ' Book is a read-only property, so sPageName gets a copy of the reference and letting it
        ' go does not lose the workbook.
        Assert.True(xls.sPageName(app, Book, "First", "Sheet1"))
        Dim kept = Book
        ' Unlike sPageName, the XlsOut form keeps the reference it is given.
        Assert.True(xls.sXlsOutPageName(app, kept, "Front", "First"))
        Assert.NotNull(kept)
        Assert.Equal("Front", Book.Sheets(1).Name)

        Book.Sheets(1).Copy(After:=Book.Sheets(1))
        ' "Front" is already taken, so the rename fails, is logged, and the sheet keeps its name.
        Assert.False(xls.sXlsOutPageName(app, Book, "Front", "Front (2)"))
        Assert.StartsWith("ERROR,sXlsOutPageName,", LastLogLine())
        Assert.Equal("Front (2)", Book.Sheets(2).Name)
    End Sub

    <Fact>
    Public Sub ImportsAShiftJisCommaSeparatedFile()
        ' The data has a quoted comma ("a,b") and doubled quotes inside a quoted field, to check
        ' that CSV quoting is undone.
        Dim csv = """name"",""note""" + vbCrLf + """山田"",""a,b""" + vbCrLf + "1,""say """"hi"""""""
        ' Code page 932 is Shift-JIS, so the kanji test the decoding.
        Dim path = TempFile(System.Text.Encoding.GetEncoding(932).GetBytes(csv))
        ' This cell lies inside the import area and must be overwritten by the imported `say
        ' "hi"`.
        Assert.True(xls.sXlsOutSetValue(app, Book, "Sheet1", 4, 3, "overwritten"))
        Assert.True(xls.sImport(app, Book, "Sheet1", 2, 2, path))
        Assert.Equal({"name", "note", "山田", "a,b", "1", "say ""hi"""},
                     {xls.sGetValue(app, Book, "Sheet1", 2, 2), xls.sGetValue(app, Book, "Sheet1", 2, 3),
                      xls.sGetValue(app, Book, "Sheet1", 3, 2), xls.sGetValue(app, Book, "Sheet1", 3, 3),
                      xls.sGetValue(app, Book, "Sheet1", 4, 2), xls.sGetValue(app, Book, "Sheet1", 4, 3)})
        File.Delete(path)

        ' Once the file is deleted, the import fails and writes an "ERROR,sImport," line.
        Assert.False(xls.sImport(app, Book, "Sheet1", 1, 1, path))
        Assert.StartsWith("ERROR,sImport,", LastLogLine())
    End Sub

    <Fact>
    Public Sub SetsHeadersFootersAndTheFirstPageNumber()
        For pos = 1 To 4
            Assert.True(xls.sSetHeader(app, Book, "Sheet1", pos, "h" + CStr(pos)))
            Assert.True(xls.sSetFooter(app, Book, "Sheet1", pos, "f" + CStr(pos)))
        Next
        Assert.True(xls.sSetFirstPageNumber(app, Book, "Sheet1", 7))
        ' Positions 1, 2 and 3 map to the left, centre and right parts of the header and footer.
        With Sheet("Sheet1").PageSetup
            Assert.Equal({"h1", "h2", "h3", "f1", "f2", "f3"},
                         {.LeftHeader, .CenterHeader, .RightHeader, .LeftFooter, .CenterFooter, .RightFooter})
            Assert.Equal(7, .FirstPageNumber)
        End With
    End Sub

    <Fact>
    Public Sub BreaksPagesLeftOfAColumnAndAboveARow()
        Assert.True(xls.sVPageBreak(app, Book, "Sheet1", 3))
        Assert.True(xls.sHPageBreak(app, Book, "Sheet1", 5))
        ' Each call adds one break: left of column 3 and above row 5.
        Assert.Equal({3}, Sheet("Sheet1").VBreaks)
        Assert.Equal({5}, Sheet("Sheet1").HBreaks)
    End Sub

    <Fact>
    Public Sub PlacesPicturesAndLinkedObjectsAndDeletesThem()
        Dim image = TempFile({1, 2, 3})
        ' The size is taken as given, 100 by 50. The top is the row's top plus the offset: row 2
        ' starts at 15, and 15 + 4 = 19.
        Assert.True(xls.sAddImage(app, Book, "Sheet1", 2, 3, 5, 4, 100, 50, image))
        ' A path with no file behind it makes the picture call fail.
        Assert.False(xls.sAddImage(app, Book, "Sheet1", 2, 3, 5, 4, 100, 50, TempFile()))
        Assert.True(xls.sAddOleObject(app, Book, "Sheet1", 3, 1, 1, 2, 0, 0, image))
        Dim shapes = Sheet("Sheet1").ShapeList
        ' Shape names share one counter across pictures and objects, which gives "Picture 1" then
        ' "Object 2".
        Assert.Equal({"Picture 1", "Object 2"}, shapes.Select(Function(s) s.ShapeName))
        Dim picture = DirectCast(shapes(0), Excel.Picture)
        Assert.Equal({101.0, 19.0, 100.0, 50.0}, {picture.Left, picture.Top, picture.Width, picture.Height})
        Dim linked = DirectCast(shapes(1), Excel.OLEObject)
        ' Row 3 starts at 30 with 15-point rows, so an offset of 2 gives the top of 32.
        Assert.Equal({1.0, 32.0}, {linked.Left, linked.Top})
        Assert.Equal(0, linked.LineVisible)

        ' Showing a picture keeps it, so the shape count stays at 2.
        Assert.True(xls.sShowImage(app, Book, "Sheet1", "Picture 1", True))
        Assert.Equal(2, shapes.Count)
        ' Hiding deletes the picture, so a second hide finds nothing and returns False.
        Assert.True(xls.sShowImage(app, Book, "Sheet1", "Picture 1", False))
        Assert.False(xls.sShowImage(app, Book, "Sheet1", "Picture 1", False))
        Assert.Equal({"Object 2"}, shapes.Select(Function(s) s.ShapeName))

        ' A linked file that stays locked fails the call after a few tries; it does not wait forever.
        Using File.Open(image, FileMode.Open, FileAccess.Read, FileShare.None)
            ' The call runs on another task while the file is locked with FileShare.None. The wait
            ' proves that it gives up within 30 seconds, and the result shows that it failed.
            Dim adding = Task.Run(Function() xls.sAddOleObject(app, Book, "Sheet1", 1, 1, 0, 0, 0, 0, image))
            Assert.True(adding.Wait(TimeSpan.FromSeconds(30)))
            Assert.False(adding.Result)
        End Using
        Assert.StartsWith("ERROR,sAddOleObject,", LastLogLine())
        File.Delete(image)
    End Sub
End Class
