' Stand-in for the ACE OLE DB text driver (Provider=Microsoft.ACE.OLEDB.12.0), a Windows component
' that Mono lacks: System.Data.OleDb throws NotImplementedException there. Compiled into the
' program only off Windows, it reads "SELECT [TOP n] * FROM [file]" from the folder that Data
' Source names, as that folder's schema.ini describes the file. Only the members the CSV load calls.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend Folder As String
        Friend Kodowanie As Text.Encoding = Text.Encoding.Default

        Sub New(connectionString As String)
            Dim cs As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Folder = cs("Data Source")
            If cs("Extended Properties").ToString.Contains("CharacterSet=65001") Then Kodowanie = Text.Encoding.UTF8
        End Sub

        ' A folder of text files holds nothing open.
        Sub Open()
        End Sub

        Sub Close()
        End Sub

        Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend Sql As String
        Friend Connection As OleDbConnection

        Sub New(sql As String, connection As OleDbConnection)
            Me.Sql = sql
            Me.Connection = connection
        End Sub

        Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Command As OleDbCommand

        Sub New(command As OleDbCommand)
            Me.Command = command
        End Sub

        ''' <summary>
        ''' Adds the file's lines to the table as text columns named by schema.ini's Col1..ColN:
        ''' an empty field is DBNull, blank lines are skipped, TOP n keeps the first n lines.
        ''' </summary>
        Function Fill(dataTable As DataTable) As Integer
            Dim m = Text.RegularExpressions.Regex.Match(Command.Sql, "^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[([^\]]+)\]\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException(Command.Sql)
            Dim plik = m.Groups(3).Value

            ' The file's section of schema.ini.
            Dim ini As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim sekcja = False
            For Each l In IO.File.ReadAllLines(IO.Path.Combine(Command.Connection.Folder, "schema.ini"))
                If l.StartsWith("[") Then
                    sekcja = String.Equals(l.Trim, "[" & plik & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf sekcja AndAlso l.Contains("=") Then
                    ini(l.Substring(0, l.IndexOf("=")).Trim) = l.Substring(l.IndexOf("=") + 1).Trim
                End If
            Next
            Dim separator = Text.RegularExpressions.Regex.Match(ini("Format"), "^Delimited\((.)\)$").Groups(1).Value
            Dim kolumny As New List(Of DataColumn)
            While ini.ContainsKey("Col" & kolumny.Count + 1)
                Dim nazwa = ini("Col" & kolumny.Count + 1).Split(" "c)(0)
                kolumny.Add(If(dataTable.Columns(nazwa), dataTable.Columns.Add(nazwa, GetType(String))))
            End While

            Dim wiersze = IO.File.ReadAllLines(IO.Path.Combine(Command.Connection.Folder, plik), Command.Connection.Kodowanie).
                Skip(If(ini("ColNameHeader").ToUpper = "TRUE", 1, 0)).Where(Function(l) l.Trim <> "")
            If m.Groups(2).Success Then wiersze = wiersze.Take(CInt(m.Groups(2).Value))
            Dim przed = dataTable.Rows.Count
            For Each l In wiersze
                Dim pola = l.Split(separator)
                Dim dr = dataTable.NewRow
                For i = 0 To Math.Min(pola.Length, kolumny.Count) - 1
                    If pola(i) <> "" Then dr(kolumny(i)) = pola(i)
                Next
                dataTable.Rows.Add(dr)
            Next
            Return dataTable.Rows.Count - przed
        End Function

        Sub Dispose()
        End Sub
    End Class

End Namespace
