' Uses ksp as a caller would: writes the values given after the file name into Sheet1 from A1
' rightwards, saves the workbook to that file, opens it again and prints what it reads back.
' Usage: example.exe <file> <value>...
Module Program
    Function Main(args As String()) As Integer
        Dim xls As New ksp.z0xls
        Dim app As New ksp.z0xlsInfo
        Dim book As Object = Nothing
        Dim values = args.Skip(1).ToArray()

        If Not xls.sInit(app) OrElse Not xls.sCreateFile(app, book) OrElse
           Not xls.sXlsOutSetValues(app, book, "Sheet1", 1, 1, values) OrElse
           Not xls.sSaveFile(app, book, args(0)) OrElse Not xls.sOpenFile(app, book, args(0)) Then
            Console.WriteLine("failed; see ksp.log")
            Return 1
        End If

        For col = 1 To values.Length
            Console.WriteLine("cell 1," & col & ": " & xls.sGetValue(app, book, "Sheet1", 1, col))
        Next
        ' sGetLineCount lets go of the workbook it is given, so it gets a copy of the reference.
        Dim copy = book
        Console.WriteLine("used rows: " & xls.sGetLineCount(app, copy, "Sheet1"))

        xls.sCloseFile(app, book)
        xls.sTerm(app)
        Return 0
    End Function
End Module
