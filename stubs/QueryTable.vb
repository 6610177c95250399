' Stand-in for Microsoft Excel, which these machines lack: a query table that loads a delimited
' text file into a sheet.

Public Class QueryTables
    ''' <summary>Connection is "TEXT;" followed by the file's path; Destination is the first cell.</summary>
    Public Function Add(Connection As String, Destination As Range) As QueryTable
        Return New QueryTable With {.Connection = Connection, .Destination = Destination}
    End Function
End Class

''' <summary>Keeps the settings it is given; Refresh reads the text file for real.</summary>
Public Class QueryTable
    Friend Connection As String, Destination As Range

    Public Property Name As String
    Public Property FieldNames As Boolean
    Public Property RowNumbers As Boolean
    Public Property FillAdjacentFormulas As Boolean
    Public Property PreserveFormatting As Boolean
    Public Property RefreshOnFileOpen As Boolean
    Public Property RefreshStyle As Integer
    Public Property SavePassword As Boolean
    Public Property SaveData As Boolean
    Public Property AdjustColumnWidth As Boolean
    Public Property RefreshPeriod As Integer
    Public Property TextFilePromptOnRefresh As Boolean
    ''' <summary>A code page (932 is Shift_JIS), or 1 to 3 for a platform's own encoding.</summary>
    Public Property TextFilePlatform As Integer
    Public Property TextFileStartRow As Integer = 1
    Public Property TextFileParseType As Integer
    ''' <summary>1 for double quotes.</summary>
    Public Property TextFileTextQualifier As Integer
    Public Property TextFileConsecutiveDelimiter As Boolean
    Public Property TextFileTabDelimiter As Boolean
    Public Property TextFileSemicolonDelimiter As Boolean
    Public Property TextFileCommaDelimiter As Boolean
    Public Property TextFileSpaceDelimiter As Boolean

    ''' <summary>
    ''' Reads the file from TextFileStartRow on, splits each line on the delimiters that are on and
    ''' writes the fields into the cells from Destination on, over what they held.
    ''' </summary>
    Public Sub Refresh(Optional BackgroundQuery As Boolean = True)
        Dim encoding = If(TextFilePlatform > 3, Text.Encoding.GetEncoding(TextFilePlatform), Text.Encoding.Default)
        Using parser As New FileIO.TextFieldParser(Connection.Substring("TEXT;".Length), encoding)
            parser.Delimiters = {If(TextFileTabDelimiter, vbTab, Nothing), If(TextFileSemicolonDelimiter, ";", Nothing),
                                 If(TextFileCommaDelimiter, ",", Nothing), If(TextFileSpaceDelimiter, " ", Nothing)} _
                                .Where(Function(d) d IsNot Nothing).ToArray()
            parser.HasFieldsEnclosedInQuotes = TextFileTextQualifier = 1
            For skip = 2 To TextFileStartRow
                parser.ReadLine()
            Next
            Dim row = Destination.R1
            Do Until parser.EndOfData
                Dim fields = parser.ReadFields()
                For i = 0 To fields.Length - 1
                    Destination.Sheet.CellAt(row, Destination.C1 + i).Assign(fields(i))
                Next
                row += 1
            Loop
        End Using
    End Sub
End Class
