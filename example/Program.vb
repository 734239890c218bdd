Imports ZenvaVex

' Prints the runs of a schedule file: Example.exe file [yyyy/MM/dd]
Module Program
    ''' <summary>
    ''' Without a second argument the reader's own default last date applies. With one, strArgs(1)
    ''' is passed as the last date, in the yyyy/MM/dd form the usage line shows.
    ''' </summary>
    Sub Main(ByVal strArgs() As String)
        Dim objReader As New clsCronReader()
        Dim dtbData As DataTable

        If strArgs.Length > 1 Then
            dtbData = objReader.gfnc_objDataTable(strArgs(0), strArgs(1))
        Else
            dtbData = objReader.gfnc_objDataTable(strArgs(0))
        End If

        ' Nothing marks a failed read. ErrorLog then holds the messages the reader gathered.
        If dtbData Is Nothing Then
            Console.WriteLine(objReader.ErrorLog)
            Return
        End If
        ' Each row prints as its values joined by spaces: date, time, command.
        For Each objRow As DataRow In dtbData.Rows
            Console.WriteLine(String.Join(" ", objRow.ItemArray))
        Next
    End Sub
End Module
