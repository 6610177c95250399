' Stand-in for Microsoft Excel, which these machines lack: a workbook and its sheets, kept in
' memory and saved as the stand-in's own XML.

''' <summary>A workbook: its sheets in order and the active one.</summary>
<Serializable>
Public Class Workbook
    <NonSerialized> Friend App As ApplicationClass
    Friend List As New List(Of Worksheet)
    Friend Active As Worksheet

    Public ReadOnly Property Sheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    ''' <summary>Writes the whole workbook, overwriting the file.</summary>
    Public Sub SaveAs(fileName As String)
        Using stream = File.Create(fileName)
            Store.Write(Me, stream)
        End Using
    End Sub

    Public Sub Close()
        App.Workbooks.Items.Remove(Me)
        If App.Book Is Me Then App.Book = App.Workbooks.Items.LastOrDefault()
    End Sub

    Public Sub Activate()
        App.Book = Me
    End Sub
End Class

''' <summary>The sheets of a workbook, by 1-based index or by name.</summary>
Public Class Sheets
    Private ReadOnly Book As Workbook

    Friend Sub New(book As Workbook)
        Me.Book = book
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Book.List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Object) As Worksheet
        Get
            If TypeOf index IsNot String Then Return Book.List(CInt(index) - 1)
            Dim sheet = Book.List.Find(Function(s) s.Named(index))
            If sheet Is Nothing Then Throw New ArgumentException("No sheet is named " + index + ".")
            Return sheet
        End Get
    End Property
End Class
