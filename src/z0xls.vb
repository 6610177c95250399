' Drives a separate Excel instance through COM interop so the program can build, fill, format,
' print and save workbooks from code. A caller first runs sInit to start the instance, then passes
' the same z0xlsInfo to every other method together with a workbook object that sCreateFile,
' sOpenFile or sCopyPageNewFile returns through a ByRef argument, and finishes with sTerm. Sheets
' are addressed by name and cells by 1-based row and column numbers. Each method catches its own
' errors, logs them through ErrAction, and reports success as a Boolean that stays False when any
' step fails. Many methods set the caller's ByRef workbook variable to Nothing before returning,
' while the sXlsOut variants leave it set so the caller can keep using it.
Imports Microsoft.Office.Interop

Public Class z0xls
    ''' <summary>
    ''' Builds one log line of the form "ERROR,&lt;function name&gt;,&lt;Err.Description&gt;", so
    ''' for a failed open it logs "ERROR,sOpenFile," followed by the error text; every method's
    ''' error path ends here.
    ''' </summary>
    Private Sub ErrAction(ByRef rPobjApp As Object, ByVal vPstrFuncName As String)
        Dim strMsg As String
        strMsg = "ERROR," + vPstrFuncName + "," + Err.Description
        z0logger.debug(strMsg)
    End Sub

    ''' <summary>
    ''' Starts a new Excel instance and stores it in rPclsApp.objApp, which every other method
    ''' reads, so this must run first; it returns False if the instance cannot be created.
    ''' </summary>
    Public Function sInit(ByRef rPclsApp As z0xlsInfo) As Boolean
        On Error GoTo L1

        rPclsApp.objApp = New Excel.ApplicationClass

        ' Alerts are turned off so later SaveAs, Close and sheet operations do not stop on dialogs
        ' that nobody can answer while the window is hidden.
        rPclsApp.objApp.AlertBeforeOverwriting = False
        rPclsApp.objApp.DisplayAlerts = False
        ' Screen updates stay off for speed until sShow turns them back on.
        rPclsApp.objApp.ScreenUpdating = False

        sInit = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sInit")
        GoTo L0
    End Function

    ''' <summary>
    ''' Mode 1 sets the reference style to 1; any other value, including 0 or negative numbers,
    ''' selects the other style constant.
    ''' </summary>
    Public Function sReferenceStyle(ByRef rPclsApp As z0xlsInfo, ByVal vPintMode As Short) As Boolean
        On Error GoTo L1

        If vPintMode = 1 Then
            rPclsApp.objApp.ReferenceStyle = 1
        Else
            rPclsApp.objApp.ReferenceStyle = -4150
        End If

        sReferenceStyle = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sReferenceStyle")
        GoTo L0
    End Function

    ''' <summary>
    ''' Pass vPblnQuit as False to drop this object's reference while leaving the Excel process
    ''' running; with the default True the application is quit first.
    ''' </summary>
    Public Sub sTerm(ByRef rPclsApp As z0xlsInfo, _
                                Optional ByVal vPblnQuit As Boolean = True)
        On Error GoTo L1

        ' Calling this twice is harmless: after the first call objApp is Nothing and the block is
        ' skipped.
        If rPclsApp.objApp Is Nothing = False Then
            If vPblnQuit Then
                rPclsApp.objApp.Quit()
            End If
            rPclsApp.objApp = Nothing
        End If
L0:
        Exit Sub
L1:
        Call ErrAction(rPclsApp.objApp, "sTerm")
        GoTo L0
    End Sub

    ''' <summary>
    ''' Reverses the hidden, non-updating state set by sInit so the user can see and use the
    ''' workbook.
    ''' </summary>
    Public Function sShow(ByRef rPclsApp As z0xlsInfo) As Boolean
        On Error GoTo L1

        rPclsApp.objApp.ScreenUpdating = True
        rPclsApp.objApp.Visible = True

        sShow = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sShow")
        GoTo L0
    End Function


    ''' <summary>
    ''' Adds a new blank workbook and hands it back through rPobjFile; if Add fails the caller's
    ''' variable keeps its previous value.
    ''' </summary>
    Public Function sCreateFile(ByRef rPclsApp As z0xlsInfo, _
                                ByRef rPobjFile As Object) As Boolean
        On Error GoTo L1

        rPobjFile = rPclsApp.objApp.Workbooks.Add()

        sCreateFile = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCreateFile")
        GoTo L0
    End Function

    ''' <summary>
    ''' Opens the workbook at the given path and returns it through rPobjFile; on failure the
    ''' variable is left as it was and the result is False.
    ''' </summary>
    Public Function sOpenFile(ByRef rPclsApp As z0xlsInfo, _
                                ByRef rPobjFile As Object, _
                                ByVal vPstrFileName As String) As Boolean
        On Error GoTo L1
        rPobjFile = rPclsApp.objApp.Workbooks.Open(vPstrFileName)

        sOpenFile = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sOpenFile")
        GoTo L0

    End Function

    ''' <summary>
    ''' Resets the view of every sheet before saving and then clears the caller's workbook
    ''' reference, even when saving fails, so the caller must not use rPobjFile afterwards.
    ''' </summary>
    Public Function sSaveFile(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, _
                              ByVal vPstrFileName As String) As Boolean
        On Error GoTo L1
        Dim i As Short

        ' Walks the sheets from last to first so the first sheet is the one left selected; with
        ' three sheets the loop visits 3, 2, 1 and the file opens on sheet 1.
        For i = rPobjFile.Sheets.Count To 1 Step -1
            rPobjFile.Sheets(i).Select()
            ' Scrolling to row 1 and column 1 and selecting A1 makes each sheet open at its
            ' top-left corner when the saved file is viewed.
            rPclsApp.objApp.ActiveWindow.ScrollRow = 1
            rPclsApp.objApp.ActiveWindow.ScrollColumn = 1
            rPclsApp.objApp.ActiveSheet.Cells(1, 1).Select()
        Next i

        ' With alerts disabled by sInit, SaveAs overwrites an existing file at this path without
        ' asking.
        rPobjFile.SaveAs(vPstrFileName)

        sSaveFile = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSaveFile")
        GoTo L0
    End Function

    ''' <summary>
    ''' Same steps as sSaveFile, but the workbook reference is kept, so the caller can continue
    ''' working with it or close it through sCloseFile.
    ''' </summary>
    Public Function sXlsOutSaveFile(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, _
                              ByVal vPstrFileName As String) As Boolean
        On Error GoTo L1
        Dim i As Short

        For i = rPobjFile.Sheets.Count To 1 Step -1
            rPobjFile.Sheets(i).Select()
            rPclsApp.objApp.ActiveWindow.ScrollRow = 1
            rPclsApp.objApp.ActiveWindow.ScrollColumn = 1
            rPclsApp.objApp.ActiveSheet.Cells(1, 1).Select()
        Next i

        rPobjFile.SaveAs(vPstrFileName)

        sXlsOutSaveFile = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sXlsOutSaveFile")
        GoTo L0
    End Function

    ''' <summary>
    ''' Logs the current printer name, then prints every sheet in order, one collated copy each, and
    ''' clears the caller's workbook reference on both success and failure.
    ''' </summary>
    Public Function sPrintFile(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object) As Boolean
        On Error GoTo L1
        Dim i As Integer

        z0logger.debug(rPclsApp.objApp.ActivePrinter)

        For i = 1 To rPobjFile.Sheets.Count
            ' A failure on one sheet jumps to the error path, so sheets after it are not printed
            ' and the result is False.
            rPobjFile.Sheets(i).PrintOut(Copies:=1, Collate:=True)
        Next

        sPrintFile = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sPrintFile")
        GoTo L0
    End Function

    ''' <summary>
    ''' Same as sPrintFile, but each sheet is sent to the named printer; the logged name is the
    ''' printer that was active before printing.
    ''' </summary>
    Public Function sPrintFileWithPrinterId(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, ByVal sPrinterName As String) As Boolean
        On Error GoTo L1
        Dim i As Integer

        z0logger.debug(rPclsApp.objApp.ActivePrinter)

        For i = 1 To rPobjFile.Sheets.Count
            rPobjFile.Sheets(i).PrintOut(Copies:=1, Collate:=True, ActivePrinter:=sPrinterName)
        Next

        sPrintFileWithPrinterId = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sPrintFileWithPrinterId")
        GoTo L0
    End Function


    ''' <summary>
    ''' Closes the workbook if one is held and always leaves the caller's variable as Nothing, even
    ''' when Close raises an error.
    ''' </summary>
    Public Sub sCloseFile(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object)
        On Error GoTo L1
        If rPobjFile Is Nothing = False Then
            ' With alerts turned off in sInit, Close does not stop to ask about unsaved changes.
            rPobjFile.Close()
            rPobjFile = Nothing
        End If

L0:
        rPobjFile = Nothing
        Exit Sub
L1:
        Call ErrAction(rPclsApp.objApp, "sCloseFile")
        GoTo L0
    End Sub

    ''' <summary>
    ''' Copies a sheet from one workbook so it lands directly after the sheet named vPstrPrepageDst
    ''' in the destination, renames the copy, and then clears both workbook references.
    ''' </summary>
    Public Function sCopyPage(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFileDst As Object, _
                              ByVal vPstrPageDst As String, _
                              ByVal vPstrPrepageDst As String, _
                              ByRef rPobjFileSrc As Object, _
                              ByVal vPstrPageSrc As String) As Boolean
        On Error GoTo L1

        ' Operates on whatever sheet is active in the application at call time, before the copy
        ' changes it.
        rPclsApp.objApp.ActiveSheet.Cells(1, 1).Select()

        ' Excel makes the newly copied sheet the active one, which is why the next line can rename
        ' it through ActiveSheet; nothing may run between the two steps that changes the active
        ' sheet.
        rPobjFileSrc.Sheets(vPstrPageSrc).Copy(After:=rPobjFileDst.Sheets(vPstrPrepageDst))
        ' Renaming fails if another sheet in the destination already has this name, and the method
        ' then returns False with the copy left under its default name.
        rPclsApp.objApp.ActiveSheet.Name = vPstrPageDst

        sCopyPage = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "CmdNewPage")
        GoTo L0
    End Function


    ''' <summary>
    ''' Copying a sheet with no position creates a new workbook holding only that sheet; the new
    ''' workbook becomes active, is returned through rPobjFileDst, and its sheet is renamed; only
    ''' the source reference is cleared.
    ''' </summary>
    Public Function sCopyPageNewFile(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFileDst As Object, _
                              ByVal vPstrPageDst As String, _
                              ByRef rPobjFileSrc As Object, _
                              ByVal vPstrPageSrc As String) As Boolean
        On Error GoTo L1

        rPobjFileSrc.Sheets(vPstrPageSrc).Copy()
        rPobjFileDst = rPclsApp.objApp.ActiveWorkbook
        rPclsApp.objApp.ActiveSheet.Name = vPstrPageDst

        sCopyPageNewFile = True
L0:
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "CmdNewPage")
        GoTo L0
    End Function

    ''' <summary>
    ''' Renames the sheet found by its old name; the result is False if no sheet has that name or
    ''' the new name is not allowed; the caller's workbook reference is cleared afterwards.
    ''' </summary>
    Public Function sPageName(ByRef rPclsApp As z0xlsInfo, _
                               ByRef rPobjFile As Object, _
                               ByVal vPstrNewPage As String, _
                               ByVal vPstrOldPage As String) As Boolean
        On Error GoTo L1
        Dim objDat As Object

        objDat = rPobjFile.Sheets(vPstrOldPage)
        objDat.Name = vPstrNewPage

        sPageName = True
L0:
        objDat = Nothing
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sPageName")
        GoTo L0
    End Function

    ''' <summary>
    ''' Same rename as sPageName, but the caller keeps the workbook reference.
    ''' </summary>
    Public Function sXlsOutPageName(ByRef rPclsApp As z0xlsInfo, _
                               ByRef rPobjFile As Object, _
                               ByVal vPstrNewPage As String, _
                               ByVal vPstrOldPage As String) As Boolean
        On Error GoTo L1
        Dim objDat As Object

        objDat = rPobjFile.Sheets(vPstrOldPage)
        objDat.Name = vPstrNewPage

        sXlsOutPageName = True
L0:
        objDat = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sXlsOutPageName")
        GoTo L0
    End Function

    ''' <summary>
    ''' Loads a comma-separated text file into the named sheet through a query table anchored at the
    ''' given cell, then clears the caller's workbook reference.
    ''' </summary>
    Public Function sImport(ByRef rPclsApp As z0xlsInfo, _
                            ByRef rPobjFile As Object, _
                            ByVal vPstrPage As String, _
                            ByVal vPlngStartRow As Integer, _
                            ByVal vPlngStartCol As Integer, _
                            ByVal vPstrFileName As String) As Boolean
        On Error GoTo L1
        Dim objSht As Object

        objSht = rPobjFile.Sheets(vPstrPage)
        ' The "TEXT;" prefix in the connection string makes the query table read a text file at
        ' the path that follows.
        With objSht.QueryTables.Add(Connection:="TEXT;" + vPstrFileName, Destination:=objSht.Cells(vPlngStartRow, vPlngStartCol))
            ' The query table takes the sheet's name, so importing twice into one sheet adds a
            ' second table with the same name.
            .Name = objSht.Name
            .FieldNames = True
            .RowNumbers = False
            .FillAdjacentFormulas = False
            .PreserveFormatting = True
            .RefreshOnFileOpen = False
            .RefreshStyle = 0
            .SavePassword = False
            .SaveData = True
            .AdjustColumnWidth = False
            .RefreshPeriod = 0
            .TextFilePromptOnRefresh = False
            ' The text-file platform is chosen from the Excel version: 10 or higher gets one code
            ' page value and older versions get the other.
            If rPclsApp.objApp.Version >= 10 Then
                .TextFilePlatform = 932
            Else
                .TextFilePlatform = 2
            End If
            .TextFileStartRow = 1
            ' Only the comma delimiter is switched on, so a line such as a,b,c fills three
            ' adjacent cells starting at the anchor cell.
            .TextFileParseType = 1
            .TextFileTextQualifier = 1
            .TextFileConsecutiveDelimiter = False
            .TextFileTabDelimiter = False
            .TextFileSemicolonDelimiter = False
            .TextFileCommaDelimiter = True
            .TextFileSpaceDelimiter = False
            ' BackgroundQuery False makes the import finish before the method returns, so cells
            ' read right after this call already hold the data.
            .Refresh(BackgroundQuery:=False)
        End With

        sImport = True
L0:
        objSht = Nothing
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sImport")
        GoTo L0
    End Function

    ''' <summary>
    ''' Copies a rectangular cell range from one sheet and pastes it onto a range of another sheet
    ''' through PasteSpecial with the given constants, then clears both workbook references.
    ''' </summary>
    Public Function sCopyFormat(ByRef rPclsApp As z0xlsInfo, _
                     ByRef rPobjFileDst As Object, _
                     ByVal vPstrPageDst As String, _
                     ByVal vPlngDstStartRow As Integer, _
                     ByVal vPlngDstStartCol As Integer, _
                     ByVal vPlngDstEndRow As Integer, _
                     ByVal vPlngDstEndCol As Integer, _
                     ByRef rPobjFileSrc As Object, _
                     ByVal vPstrPageSrc As String, _
                     ByVal vPlngSrcStartRow As Integer, _
                     ByVal vPlngSrcStartCol As Integer, _
                     ByVal vPlngSrcEndRow As Integer, _
                     ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo L1
        Dim objSrcSht As Object, objDstSht As Object

        objSrcSht = rPobjFileSrc.Sheets(vPstrPageSrc)
        ' Range is built from the two corner cells, so start 2,3 and end 5,4 covers rows 2 to 5 in
        ' columns 3 and 4.
        objSrcSht.Range(objSrcSht.Cells(vPlngSrcStartRow, vPlngSrcStartCol), _
                        objSrcSht.Cells(vPlngSrcEndRow, vPlngSrcEndCol)).Copy()

        objDstSht = rPobjFileDst.Sheets(vPstrPageDst)
        ' The paste uses the clipboard filled by the Copy call above, so another clipboard copy
        ' between the two steps would paste the wrong data.
        objDstSht.Range(objDstSht.Cells(vPlngDstStartRow, vPlngDstStartCol), _
                        objDstSht.Cells(vPlngDstEndRow, vPlngDstEndCol)).PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        ' Clearing CutCopyMode ends the pending copy so the source range is no longer marked for
        ' pasting.
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormat = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormat")
        GoTo L0
    End Function

    ''' <summary>
    ''' Does the same work as sCopyFormat but through Activate, Select and Selection, so it changes
    ''' the active workbook, sheet and selection that the user sees.
    ''' </summary>
    Public Function sCopyFormat_OLD(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFileDst As Object, _
                             ByVal vPstrPageDst As String, _
                             ByVal vPlngDstStartRow As Integer, _
                             ByVal vPlngDstStartCol As Integer, _
                             ByVal vPlngDstEndRow As Integer, _
                             ByVal vPlngDstEndCol As Integer, _
                             ByRef rPobjFileSrc As Object, _
                             ByVal vPstrPageSrc As String, _
                             ByVal vPlngSrcStartRow As Integer, _
                             ByVal vPlngSrcStartCol As Integer, _
                             ByVal vPlngSrcEndRow As Integer, _
                             ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo L1

        ' The workbook and sheet must be active before Select can work on them, which is why
        ' Activate and the sheet Select come before the range Select.
        rPobjFileSrc.Activate()
        With rPobjFileSrc.Sheets(vPstrPageSrc)
            .Select()
            .Range(.Cells(vPlngSrcStartRow, vPlngSrcStartCol), _
                   .Cells(vPlngSrcEndRow, vPlngSrcEndCol)).Select()
        End With

        ' Copies whatever the application's Selection is, which the With block has just set to the
        ' source range.
        rPclsApp.objApp.Selection.Copy()

        rPobjFileDst.Activate()
        With rPobjFileDst.Sheets(vPstrPageDst)
            .Select()
            .Range(.Cells(vPlngDstStartRow, vPlngDstStartCol), _
                   .Cells(vPlngDstEndRow, vPlngDstEndCol)).Select()
        End With

        rPclsApp.objApp.Selection.PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormat_OLD = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormat_OLD")
        GoTo L0
    End Function

    ''' <summary>
    ''' Copies whole rows vPlngSrcStartRow to vPlngSrcEndRow and pastes onto rows vPlngDstStartRow
    ''' to vPlngDstEndRow of the destination with the same PasteSpecial constants, then clears both
    ''' references.
    ''' </summary>
    Public Function sCopyFormatRow(ByRef rPclsApp As z0xlsInfo, _
                       ByRef rPobjFileDst As Object, _
                       ByVal vPstrPageDst As String, _
                       ByVal vPlngDstStartRow As Integer, _
                       ByVal vPlngDstEndRow As Integer, _
                       ByRef rPobjFileSrc As Object, _
                       ByVal vPstrPageSrc As String, _
                       ByVal vPlngSrcStartRow As Integer, _
                       ByVal vPlngSrcEndRow As Integer) As Boolean
        On Error GoTo L1
        Dim objSrcSht, objDstSht As Object

        objSrcSht = rPobjFileSrc.Sheets(vPstrPageSrc)
        objSrcSht.Range(objSrcSht.Rows(vPlngSrcStartRow), _
                        objSrcSht.Rows(vPlngSrcEndRow)).Copy()

        objDstSht = rPobjFileDst.Sheets(vPstrPageDst)
        objDstSht.Range(objDstSht.Rows(vPlngDstStartRow), _
                        objDstSht.Rows(vPlngDstEndRow)).PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormatRow = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormatRow")
        GoTo L0
    End Function

    ''' <summary>
    ''' Selection-based form of sCopyFormatRow; it activates and selects the source and destination
    ''' in turn, so the active workbook and selection change.
    ''' </summary>
    Public Function sCopyFormatRow_OLD(ByRef rPclsApp As z0xlsInfo, _
                       ByRef rPobjFileDst As Object, _
                       ByVal vPstrPageDst As String, _
                       ByVal vPlngDstStartRow As Integer, _
                       ByVal vPlngDstEndRow As Integer, _
                       ByRef rPobjFileSrc As Object, _
                       ByVal vPstrPageSrc As String, _
                       ByVal vPlngSrcStartRow As Integer, _
                       ByVal vPlngSrcEndRow As Integer) As Boolean
        On Error GoTo L1

        rPobjFileSrc.Activate()
        With rPobjFileSrc.Sheets(vPstrPageSrc)
            .Select()
            .Range(.Rows(vPlngSrcStartRow), _
                   .Rows(vPlngSrcEndRow)).Select()
        End With
        rPclsApp.objApp.Selection.Copy()

        rPobjFileDst.Activate()
        With rPobjFileDst.Sheets(vPstrPageDst)
            .Select()
            .Range(.Rows(vPlngDstStartRow), _
                   .Rows(vPlngDstEndRow)).Select()
        End With
        rPclsApp.objApp.Selection.PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormatRow_OLD = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormatRow_OLD")
        GoTo L0
    End Function

    ''' <summary>
    ''' Same as sCopyFormatRow but spans whole columns, given by 1-based column numbers.
    ''' </summary>
    Public Function sCopyFormatCol(ByRef rPclsApp As z0xlsInfo, _
                       ByRef rPobjFileDst As Object, _
                       ByVal vPstrPageDst As String, _
                       ByVal vPlngDstStartCol As Integer, _
                       ByVal vPlngDstEndCol As Integer, _
                       ByRef rPobjFileSrc As Object, _
                       ByVal vPstrPageSrc As String, _
                       ByVal vPlngSrcStartCol As Integer, _
                       ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo L1
        Dim objSrcSht, objDstSht As Object

        objSrcSht = rPobjFileSrc.Sheets(vPstrPageSrc)
        objSrcSht.Range(objSrcSht.Columns(vPlngSrcStartCol), _
                        objSrcSht.Columns(vPlngSrcEndCol)).Copy()

        objDstSht = rPobjFileDst.Sheets(vPstrPageDst)
        objDstSht.Range(objDstSht.Columns(vPlngDstStartCol), _
                        objDstSht.Columns(vPlngDstEndCol)).PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormatCol = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormatCol")
        GoTo L0
    End Function

    ''' <summary>
    ''' Selection-based form of sCopyFormatCol, with the same effect on the active workbook and
    ''' selection as the other selection-based copies.
    ''' </summary>
    Public Function sCopyFormatCol_OLD(ByRef rPclsApp As z0xlsInfo, _
                       ByRef rPobjFileDst As Object, _
                       ByVal vPstrPageDst As String, _
                       ByVal vPlngDstStartCol As Integer, _
                       ByVal vPlngDstEndCol As Integer, _
                       ByRef rPobjFileSrc As Object, _
                       ByVal vPstrPageSrc As String, _
                       ByVal vPlngSrcStartCol As Integer, _
                       ByVal vPlngSrcEndCol As Integer) As Boolean
        On Error GoTo L1

        rPobjFileSrc.Activate()
        With rPobjFileSrc.Sheets(vPstrPageSrc)
            .Select()
            .Range(.Columns(vPlngSrcStartCol), _
                   .Columns(vPlngSrcEndCol)).Select()
        End With
        rPclsApp.objApp.Selection.Copy()

        rPobjFileDst.Activate()
        With rPobjFileDst.Sheets(vPstrPageDst)
            .Select()
            .Range(.Columns(vPlngDstStartCol), _
                   .Columns(vPlngDstEndCol)).Select()
        End With
        rPclsApp.objApp.Selection.PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)
        rPclsApp.objApp.CutCopyMode = False

        sCopyFormatCol_OLD = True
L0:
        rPobjFileDst = Nothing
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sCopyFormatCol_OLD")
        GoTo L0
    End Function

    ''' <summary>
    ''' Writes the string to one cell and clears the caller's workbook reference; Excel may still
    ''' read a numeric-looking string as a number.
    ''' </summary>
    Public Function sSetValue(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByVal vPstrValue As String) As Boolean
        On Error GoTo L1

        rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol).Value = vPstrValue

        sSetValue = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetValue")
        GoTo L0
    End Function

    ''' <summary>
    ''' Sets a cell's fill from an "R,G,B" string, so "255,200,0" becomes RGB(255,200,0); an empty
    ''' string leaves the cell alone and returns True.
    ''' </summary>
    Public Function sSetBgcolor(ByRef rPclsApp As z0xlsInfo, _
                            ByRef rPobjFile As Object, _
                            ByVal vPstrPage As String, _
                            ByVal vPlngPosRow As Integer, _
                            ByVal vPlngPosCol As Integer, _
                            ByVal vPstrValue As String) As Boolean
        On Error GoTo L1
        Dim WC() As String

        If vPstrValue <> "" Then
            WC = vPstrValue.Split(","c)
            ' Fewer than three parts or a non-number part raises an error, which ends on the error
            ' path and returns False.
            rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol).interior.Color = RGB(Integer.Parse(WC(0)), Integer.Parse(WC(1)), Integer.Parse(WC(2)))
        End If

        sSetBgcolor = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetBgcolor")
        GoTo L0

    End Function

    ''' <summary>
    ''' Same write as sSetValue, but the workbook reference is kept for further calls.
    ''' </summary>
    Public Function sXlsOutSetValue(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByVal vPstrValue As String) As Boolean
        On Error GoTo L1

        rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol).Value = vPstrValue

        sXlsOutSetValue = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sXlsOutSetValue")
        GoTo L0
    End Function

    ''' <summary>
    ''' Writes the array across one row starting at vPlngPosCol, so three values at column 2 fill
    ''' columns 2, 3 and 4; an empty array writes nothing.
    ''' </summary>
    Public Function sXlsOutSetValues(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByRef vPstrValue() As String) As Boolean
        On Error GoTo L1
        Dim i As Integer

        For i = 0 To UBound(vPstrValue, 1)
            ' The text format "@" is set before the value, so entries such as "007" keep their
            ' leading zeros instead of becoming numbers.
            rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol + i).NumberFormatLocal = "@"
            rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol + i).Value = vPstrValue(i)
        Next

        sXlsOutSetValues = True
L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sXlsOutSetValues")
        GoTo L0
    End Function


    ''' <summary>
    ''' The string is set as an R1C1 formula, so references are written relative to the cell, as in
    ''' "=R[-1]C+1" for the cell above plus one.
    ''' </summary>
    Public Function sSetFormula(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByVal vPstrValue As String) As Boolean
        On Error GoTo L1

        rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol).FormulaR1C1 = vPstrValue

        sSetFormula = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetFormula")
        GoTo L0
    End Function

    ''' <summary>
    ''' Applies one line style, weight and color index to selected borders of a range; vPstrLines
    ''' holds six flags, and a "1" at a position turns on the matching border in the order of the
    ''' case list below.
    ''' </summary>
    Public Function sSetBorder(ByRef rPclsApp As z0xlsInfo, _
                               ByRef rPobjFile As Object, _
                               ByVal vPstrPage As String, _
                               ByVal vPlngStartRow As Integer, _
                               ByVal vPlngStartCol As Integer, _
                               ByVal vPlngEndRow As Integer, _
                               ByVal vPlngEndCol As Integer, _
                               ByVal vPstrLines As String, _
                               ByVal vPlngLineStyle As Integer, _
                               ByVal vPlngWeight As Integer, _
                               ByVal vPlngColorIndex As Integer) As Boolean
        On Error GoTo L1
        Dim objDat As Object
        Dim i As Integer

        objDat = Nothing
        With rPobjFile.Sheets(vPstrPage)
            ' Mid returns an empty string past the end, so a short flag string such as "11" sets
            ' only the top and left edges; for "110100" the top, left and right edges are drawn.
            For i = 1 To 6
                With .Range(.Cells(vPlngStartRow, vPlngStartCol), .Cells(vPlngEndRow, vPlngEndCol))
                    If Mid(vPstrLines, i, 1) = "1" Then
                        Select Case i
                            Case 1
                                objDat = .Borders(8)  ' xlEdgeTop
                            Case 2
                                objDat = .Borders(7)  ' xlEdgeLeft
                            Case 3
                                objDat = .Borders(9)  ' xlEdgeBottom
                            Case 4
                                objDat = .Borders(10) ' xlEdgeRight
                            Case 5
                                objDat = .Borders(12) ' xlInsideHorizontal
                            Case 6
                                objDat = .Borders(11) ' xlInsideVertical
                        End Select
                        ' These three settings run only when a case above matched, and i is always
                        ' between 1 and 6, so objDat is set here.
                        objDat.LineStyle = vPlngLineStyle
                        objDat.Weight = vPlngWeight
                        objDat.ColorIndex = vPlngColorIndex
                    End If
                End With
            Next i
        End With

        sSetBorder = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetBorder")
        GoTo L0
    End Function

    ''' <summary>
    ''' Position 1, 2 or 3 sets the left, centre or right header; any other number changes nothing
    ''' and still returns True.
    ''' </summary>
    Public Function sSetHeader(ByRef rPclsApp As z0xlsInfo, _
                               ByRef rPobjFile As Object, _
                               ByVal vPstrPage As String, _
                               ByVal vPlngPos As Integer, _
                               ByVal vPstrValue As String) As Boolean
        On Error GoTo L1

        Select Case vPlngPos
            Case 1
                rPobjFile.Sheets(vPstrPage).PageSetup.LeftHeader = vPstrValue
            Case 2
                rPobjFile.Sheets(vPstrPage).PageSetup.CenterHeader = vPstrValue
            Case 3
                rPobjFile.Sheets(vPstrPage).PageSetup.RightHeader = vPstrValue
        End Select

        sSetHeader = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetHeader")
        GoTo L0
    End Function

    ''' <summary>
    ''' Same position rule as sSetHeader, applied to the footer.
    ''' </summary>
    Public Function sSetFooter(ByRef rPclsApp As z0xlsInfo, _
                           ByRef rPobjFile As Object, _
                           ByVal vPstrPage As String, _
                           ByVal vPlngPos As Integer, _
                           ByVal vPstrValue As String) As Boolean
        On Error GoTo L1

        Select Case vPlngPos
            Case 1
                rPobjFile.Sheets(vPstrPage).PageSetup.LeftFooter = vPstrValue
            Case 2
                rPobjFile.Sheets(vPstrPage).PageSetup.CenterFooter = vPstrValue
            Case 3
                rPobjFile.Sheets(vPstrPage).PageSetup.RightFooter = vPstrValue
        End Select

        sSetFooter = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetFooter")
        GoTo L0
    End Function

    ''' <summary>
    ''' Adds a page break before the given column, so column 5 starts a new printed page after
    ''' column 4.
    ''' </summary>
    Public Function sVPageBreak(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, _
                              ByVal vPstrPage As String, _
                              ByVal vPlngPosCol As Integer) As Boolean
        On Error GoTo L1

        With rPobjFile.Sheets(vPstrPage)
            .VPageBreaks.Add(Before:=.Cells(1, vPlngPosCol))
        End With

        sVPageBreak = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sVPageBreak")
        GoTo L0
    End Function

    ''' <summary>
    ''' Adds a page break before the given row, so row 40 starts a new printed page after row 39.
    ''' </summary>
    Public Function sHPageBreak(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, _
                              ByVal vPstrPage As String, _
                              ByVal vPlngPosRow As Integer) As Boolean
        On Error GoTo L1

        With rPobjFile.Sheets(vPstrPage)
            .HPageBreaks.Add(Before:=.Cells(vPlngPosRow, 1))
        End With

        sHPageBreak = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sHPageBreak")
        GoTo L0
    End Function

    ''' <summary>
    ''' Sets the number printed on the sheet's first page, so later pages continue counting from
    ''' this value.
    ''' </summary>
    Public Function sSetFirstPageNumber(ByRef rPclsApp As z0xlsInfo, _
                           ByRef rPobjFile As Object, _
                           ByVal vPstrPage As String, _
                           ByVal vPlngPageNo As Integer) As Boolean
        On Error GoTo L1


        rPobjFile.Sheets(vPstrPage).PageSetup.FirstPageNumber = vPlngPageNo

        sSetFirstPageNumber = True
L0:
        rPobjFile = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetFirstPageNumber")
        GoTo L0
    End Function

    ''' <summary>
    ''' Returns the row count of the used range, not the last row number, so a sheet used from row 3
    ''' to row 10 gives 8; there is no error handler, so failures reach the caller as exceptions.
    ''' </summary>
    Public Function sGetLineCount(ByRef rPclsApp As z0xlsInfo, _
                                  ByRef rPobjFile As Object, _
                                  ByVal vPstrPage As String) As Integer

        sGetLineCount = rPobjFile.Sheets(vPstrPage).UsedRange.Rows.Count

        rPobjFile = Nothing

    End Function

    ''' <summary>
    ''' Activates the workbook, selects every cell of the sheet and fits each row's height to its
    ''' contents, then clears the caller's workbook reference.
    ''' </summary>
    Public Function sSetCellsFit(ByRef rPclsApp As z0xlsInfo, _
                                  ByRef rPobjFileSrc As Object, _
                                  ByRef vPstrPage As String) As Boolean
        On Error GoTo L1

        rPobjFileSrc.Activate()
        With rPobjFileSrc.Sheets(vPstrPage)
            .Cells.Select()
            Call .Cells.EntireRow.AutoFit()
        End With
        sSetCellsFit = True
L0:
        rPobjFileSrc = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sSetCellsFit")
        GoTo L0
    End Function

    ''' <summary>
    ''' Returns the cell's value converted to a string; on error the result stays Nothing and the
    ''' workbook reference is kept.
    ''' </summary>
    Public Function sGetValue(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer) As String

        On Error GoTo L1

        sGetValue = rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol).Value

L0:
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sGetValue")
        GoTo L0
    End Function


    ''' <summary>
    ''' Merges a block given by its top-left cell and size, so start row 2, column 3 with size 2 by
    ''' 4 covers rows 2 to 3 and columns 3 to 6; the last cell is start plus size minus 1 in each
    ''' direction.
    ''' </summary>
    Public Function sMergeCells(ByRef rPclsApp As z0xlsInfo, _
                                ByRef rPobjFileDst As Object, _
                                ByVal vPstrPageDst As String, _
                                ByVal vPlngStartRow As Integer, _
                                ByVal vPlngStartCol As Integer, _
                                ByVal vPlngMergeRowSize As Integer, _
                                ByVal vPlngMergeColSize As Integer) As Boolean
        On Error GoTo L1

        ' Activates the workbook and selects the sheet before merging, so the active sheet changes
        ' as a side effect.
        rPobjFileDst.Activate()
        With rPobjFileDst.Sheets(vPstrPageDst)
            .Select()
            .Range(.Cells(vPlngStartRow, vPlngStartCol), _
                   .Cells(vPlngStartRow + vPlngMergeRowSize - 1, _
                          vPlngStartCol + vPlngMergeColSize - 1)).MergeCells = _
                              True
        End With

        sMergeCells = True
L0:
        rPobjFileDst = Nothing
        Exit Function
L1:
        Call ErrAction(rPclsApp.objApp, "sMergeCells")
        GoTo L0
    End Function

    ''' <summary>
    ''' Inserts a picture file onto the sheet and places it relative to a cell, so a cell at left 48
    ''' with dbl_add_x 5 puts the picture at left 53, then sets its width and height in the same
    ''' units.
    ''' </summary>
    Public Function sAddImage(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByVal dbl_add_x As Double, _
                             ByVal dbl_add_y As Double, _
                             ByVal dbl_size_x As Double, _
                             ByVal dbl_size_y As Double, _
                             ByVal str_imageFilename As String) As Boolean
        Dim objSht, objPic As Object

        ' Uses Try rather than On Error, but still logs through ErrAction and returns False on any
        ' failure.
        Try

            objSht = rPobjFile.Sheets(vPstrPage)
            objPic = objSht.Pictures.Insert(str_imageFilename)
            With objPic
                .Left = objSht.Cells(vPlngPosRow, vPlngPosCol).Left + dbl_add_x

                .Top = objSht.Cells(vPlngPosRow, vPlngPosCol).Top + dbl_add_y

                .Width = dbl_size_x
                .Height = dbl_size_y
            End With

        Catch ex As System.Exception
            Call ErrAction(rPclsApp.objApp, "sAddImage")
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Adds the file as a linked OLE object, waits until it can be updated, then places it at the
    ''' cell's position plus the offsets and hides its outline.
    ''' </summary>
    Public Function sAddOleObject(ByRef rPclsApp As z0xlsInfo, _
                             ByRef rPobjFile As Object, _
                             ByVal vPstrPage As String, _
                             ByVal vPlngPosRow As Integer, _
                             ByVal vPlngPosCol As Integer, _
                             ByVal dbl_add_x As Double, _
                             ByVal dbl_add_y As Double, _
                             ByVal dbl_size_x As Double, _
                             ByVal dbl_size_y As Double, _
                             ByVal str_imageFilename As String) As Boolean

        Dim objSht, objOle As Object
        Dim inserted As Boolean = False
        Dim tries As Integer = 0

        Try
            objSht = rPobjFile.Sheets(vPstrPage)
            objOle = objSht.OLEObjects.Add(Filename:=str_imageFilename, Link:=True, DisplayAsIcon:=False)
            ' Update is tried up to ten times, 500 ms apart, so the call fails after about five
            ' seconds. DoEvents keeps the Windows Forms message loop running meanwhile,
            ' so UI events can re-enter the caller during the wait.
            While Not inserted
                Try
                    objOle.Update()
                    inserted = True
                Catch ex As System.Exception
                    tries += 1
                    ' The bare Throw passes the tenth failure to the outer Catch, which logs it
                    ' and returns False.
                    If tries = 10 Then Throw
                    System.Threading.Thread.Sleep(500)
                    Application.DoEvents()
                End Try
            End While

            With objOle
                .Left = objSht.Cells(vPlngPosRow, vPlngPosCol).Left + dbl_add_x
                .Top = objSht.Cells(vPlngPosRow, vPlngPosCol).Top + dbl_add_y

                ' Setting Line.Visible to 0 removes the border drawn around the object's shape.
                .ShapeRange.Line.Visible = 0

            End With
        Catch ex As System.Exception
            Call ErrAction(rPclsApp.objApp, "sAddOleObject")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only the hidden case acts: it deletes the named shape from the sheet, which cannot later be
    ''' shown again; passing True does nothing and returns True.
    ''' </summary>
    Public Function sShowImage(ByRef rPclsApp As z0xlsInfo, _
                              ByRef rPobjFile As Object, _
                              ByVal vPstrPage As String, _
                              ByVal vPstrImgId As String, _
                              ByVal blnVisible As Boolean) As Boolean
        Dim objSht As Object
        Try
            If Not blnVisible Then
                objSht = rPobjFile.Sheets(vPstrPage)
                objSht.Shapes(vPstrImgId).Delete()
            End If
        Catch ex As System.Exception
            Call ErrAction(rPclsApp.objApp, "sShowImage")
            Return False
        End Try
        Return True
    End Function


    ' Excel セル上の特定の文字を上付き文字とする
    ' vPstrIndexesには1からはじまる開始位置を指定する。複数ある場合はコロンでくぎる。（例）"3:6"
    Public Function sSuperFont(ByRef rPclsApp As z0xlsInfo, _
                          ByRef rPobjFile As Object, _
                          ByVal vPstrPage As String, _
                          ByVal vPlngPosRow As Integer, _
                          ByVal vPlngPosCol As Integer, _
                          ByVal vPstrIndexes As String) As Boolean
        ' Val turns each part into a start position, and each position gets a one-character run
        ' set to superscript; an empty string returns True without touching the cell.
        Try
            If String.IsNullOrEmpty(vPstrIndexes) Then
                Return True
            End If
            With rPobjFile.Sheets(vPstrPage).Cells(vPlngPosRow, vPlngPosCol)

                Dim ar As String() = vPstrIndexes.Split(":"c)
                For Each s As String In ar
                    ' Characters with Length 1 changes only that single character, leaving the
                    ' rest of the cell's text as it was.
                    With .Characters(Start:=Val(s), Length:=1).Font
                        .Superscript = True
                    End With
                Next

            End With

        Catch ex As System.Exception
            Call ErrAction(rPclsApp.objApp, "sSuperFont")
            Return False
        End Try
        Return True
    End Function
End Class
