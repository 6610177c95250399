' The log file is shared, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A started spreadsheet application with one new workbook, as a caller of ksp holds them; ended
''' when the test ends.
''' </summary>
Public MustInherit Class Session
    Implements IDisposable

    Protected ReadOnly xls As New z0xls
    Protected ReadOnly app As New z0xlsInfo
    Private ReadOnly created As Object

    Protected Sub New()
        Assert.True(xls.sInit(app))
        Assert.True(xls.sCreateFile(app, created))
    End Sub

    ''' <summary>
    ''' The new workbook. Most calls let go of the workbook they are given; a read-only property
    ''' hands them a copy of the reference.
    ''' </summary>
    Protected ReadOnly Property Book As Object
        Get
            Return created
        End Get
    End Property

    Protected ReadOnly Property Excel As Excel.ApplicationClass
        Get
            Return app.objApp
        End Get
    End Property

    ''' <summary>A cell of the new workbook, read back from the stand-in.</summary>
    Protected Function Cell(page As String, row As Integer, col As Integer) As Object
        Return created.Sheets(page).Cells(row, col)
    End Function

    Protected Shared Function LastLogLine() As String
        Return File.ReadAllLines("ksp.log").Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        xls.sTerm(app)
    End Sub
End Class
