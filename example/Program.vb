''' <summary>
''' Runs each SQL statement given after the connection string through one DataFetcher and prints
''' the rows (for a SELECT), the rows affected, or the error code and message.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Using df As New DataFetcher(args(0))
            If Not df.IsConnected Then
                Console.WriteLine("Error " & df.GetLastErrorValue & ": " & df.GetLastErrorMessage)
                Return
            End If
            For Each sql As String In args.Skip(1)
                Dim ret As Integer, err As String = ""
                Console.WriteLine("> " & sql)
                If sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Dim table As DataTable = df.ExecuteTable(sql, ret, err)
                    If table IsNot Nothing Then
                        For Each row As DataRow In table.Rows
                            Console.WriteLine(String.Join(" | ", row.ItemArray))
                        Next
                    End If
                Else
                    Dim affected As Integer = df.ExecuteQuery(sql, ret, err)
                    If df.GetLastErrorValue = 0 Then Console.WriteLine(affected & " row(s) affected")
                End If
                If df.GetLastErrorValue <> 0 Then Console.WriteLine("Error " & df.GetLastErrorValue & ": " & df.GetLastErrorMessage)
            Next
        End Using
    End Sub
End Module
