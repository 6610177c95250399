''' <summary>
''' The program's log: each message is appended, unchanged, as one line of ksp.log in the folder
''' the program runs from.
''' </summary>
Module z0logger
    Private Const LOG_FILE As String = "ksp.log"

    Public Sub debug(ByVal vPstrMessage As String)
        File.AppendAllText(LOG_FILE, vPstrMessage + Environment.NewLine)
    End Sub
End Module
