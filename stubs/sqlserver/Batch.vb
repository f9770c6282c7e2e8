' A stand-in for SQL Server: one batch of the program's T-SQL, split into its statements and
' run on MariaDB, each turned into MariaDB's SQL where the two differ (names, TOP, UPDATE and
' DELETE with FROM, the sys views, linked servers, TRY/CATCH), its results written as TDS.

''' <summary>An error as SQL Server reports it.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Level As Integer

    Public Sub New(number As Integer, level As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Level = level
    End Sub
End Class

Public Class Batch
    Private ReadOnly session As Session
    Private ReadOnly parameters As Dictionary(Of String, Object)
    Private target As String = ""

    Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "BEGIN", "END", "COMMIT", "ROLLBACK", "USE", "ALTER", "EXEC", "EXECUTE", "CHECKPOINT", "DBCC", "SET"}
    Private Shared ReadOnly SetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "IDENTITY_INSERT", "FMTONLY", "NOCOUNT", "XACT_ABORT", "ANSI_NULLS", "QUOTED_IDENTIFIER", "TRANSACTION", "ARITHABORT", "LOCK_TIMEOUT",
        "TEXTSIZE", "DATEFORMAT", "LANGUAGE", "IMPLICIT_TRANSACTIONS", "CONCAT_NULL_YIELDS_NULL", "ANSI_WARNINGS", "ANSI_PADDING", "DEADLOCK_PRIORITY", "ROWCOUNT"}

    Public Sub New(session As Session, parameters As Dictionary(Of String, Object))
        Me.session = session
        Me.parameters = parameters
    End Sub

    Public Shared Function TableName(name As String) As String
        Dim parts = name.Replace("[", "").Replace("]", "").Split("."c)
        Return parts(parts.Length - 1)
    End Function

    ''' <summary>Runs every statement; the first error outside TRY ends the batch. False when one did.</summary>
    Public Function Execute(sql As String, doneToken As Integer) As Boolean
        Dim statements = Split(sql)
        Dim i = 0
        Dim catchAt = -1, endCatchAt = -1
        Dim caught As SqlError = Nothing
        While i < statements.Count
            Dim s = statements(i)
            Dim words = Regex.Matches(s, "\w+")
            Dim first = words(0).Value.ToUpperInvariant()
            Dim second = If(words.Count > 1, words(1).Value.ToUpperInvariant(), "")
            Try
                If first = "BEGIN" AndAlso second = "TRY" Then
                    ' Only the first BEGIN CATCH and END CATCH from here on are taken, and one
                    ' pair is tracked at a time, so TRY blocks don't nest as they do in SQL
                    ' Server.
                    catchAt = statements.FindIndex(i, Function(x) Regex.IsMatch(x, "^\s*BEGIN\s+CATCH\b", RegexOptions.IgnoreCase))
                    endCatchAt = statements.FindIndex(i, Function(x) Regex.IsMatch(x, "^\s*END\s+CATCH\b", RegexOptions.IgnoreCase))
                ElseIf first = "END" AndAlso second = "TRY" Then
                    i = endCatchAt
                    catchAt = -1
                ElseIf first = "BEGIN" AndAlso second = "CATCH" OrElse first = "END" Then
                ElseIf first = "THROW" Then
                    ' THROW's arguments are not read: it raises again the error that the last
                    ' CATCH took, whereas SQL Server's THROW with a number, message and state
                    ' raises that new error.
                    Throw caught
                ElseIf first = "IF" Then
                    ' A false condition skips only the next statement, and ELSE is not handled;
                    ' SQL Server skips a whole BEGIN…END block and runs the ELSE branch.
                    If Not Condition(s.Substring(words(0).Index + 2)) Then i += 1
                Else
                    Run(s, doneToken)
                End If
            Catch ex As Exception
                Dim e = If(TypeOf ex Is SqlError, CType(ex, SqlError),
                           If(TypeOf ex Is MySqlException, Translate(CType(ex, MySqlException), target), New SqlError(50000, 16, ex.Message)))
                If catchAt >= 0 Then
                    caught = e
                    i = catchAt
                    catchAt = -1
                Else
                    ' SQL Server goes on with the rest of the batch after a statement-ending error
                    ' such as a duplicate key; here any such error stops it.
                    session.ErrorToken(e.Number, e.Level, e.Message)
                    session.Done(doneToken, 2, 0)
                    Return False
                End If
            End Try
            i += 1
        End While
        Return True
    End Function

    ''' <summary>The statements of a batch: comments dropped, cut at ';' and where a statement's first word begins at depth 0.</summary>
    Public Shared Function Split(sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim current As New StringBuilder()
        Dim depth = 0, cases = 0
        Dim firstWord = "", previous = "", sawSelect = False
        Dim i = 0
        While i < sql.Length
            Dim ch = sql(i)
            If ch = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
                current.Append(" "c)
                Continue While
            ElseIf ch = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim close = sql.IndexOf("*/", i + 2)
                i = If(close < 0, sql.Length, close + 2)
                current.Append(" "c)
                Continue While
            ElseIf ch = "'"c OrElse ch = "["c Then
                Dim closing = If(ch = "'"c, "'"c, "]"c)
                Dim j = i + 1
                Do While j < sql.Length
                    If sql(j) = closing Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = closing Then j += 2 : Continue Do
                        Exit Do
                    End If
                    j += 1
                Loop
                j = Math.Min(j, sql.Length - 1)
                current.Append(sql, i, j - i + 1)
                If ch = "["c Then previous = "]"
                i = j + 1
                Continue While
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf ch = ";"c AndAlso depth = 0 Then
                Cut(statements, current) : firstWord = "" : previous = "" : sawSelect = False
                i += 1
                Continue While
            ElseIf Char.IsLetter(ch) OrElse ch = "_"c Then
                Dim j = i
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c OrElse sql(j) = "#"c) : j += 1 : End While
                Dim word = sql.Substring(i, j - i).ToUpperInvariant()
                If i > 0 AndAlso (sql(i - 1) = "@"c OrElse sql(i - 1) = "."c) Then word = "." & word
                If depth = 0 Then
                    If word = "CASE" Then cases += 1
                    Dim starts = Starters.Contains(word) AndAlso firstWord <> ""
                    If word = "SET" Then starts = starts AndAlso SetOptions.Contains(Regex.Match(sql.Substring(j), "^\s*(\w+)").Groups(1).Value)
                    If word = "SELECT" Then starts = starts AndAlso Not (firstWord = "INSERT" AndAlso Not sawSelect) AndAlso previous <> "UNION" AndAlso previous <> "ALL" AndAlso previous <> "EXCEPT" AndAlso previous <> "INTERSECT"
                    If word = "END" AndAlso cases > 0 Then cases -= 1 : starts = False
                    If (word = "TRY" OrElse word = "CATCH" OrElse word = "TRANSACTION" OrElse word = "TRAN") AndAlso (previous = "BEGIN" OrElse previous = "END") Then starts = False
                    If starts Then Cut(statements, current) : firstWord = "" : sawSelect = False
                    If firstWord = "" Then firstWord = word
                    If word = "SELECT" Then sawSelect = True
                    previous = word
                End If
                current.Append(sql, i, j - i)
                i = j
                Continue While
            End If
            current.Append(ch)
            i += 1
        End While
        Cut(statements, current)
        Return statements
    End Function

    Private Shared Sub Cut(statements As List(Of String), current As StringBuilder)
        Dim s = current.ToString().Trim()
        If s <> "" Then statements.Add(s)
        current.Clear()
    End Sub

    ''' <summary>IF [NOT] EXISTS (…): true when the statement that follows is to run.</summary>
    Private Function Condition(text As String) As Boolean
        Using cmd = Command("SELECT " & Translate(text))
            Return Convert.ToInt64(cmd.ExecuteScalar()) <> 0
        End Using
    End Function

    Private Function Command(sql As String) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, session.Connection)
        For Each p In parameters
            cmd.Parameters.AddWithValue(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key), p.Value)
        Next
        Return cmd
    End Function

    Private Sub Run(s As String, doneToken As Integer)
        Dim first = Regex.Match(s, "^\w+").Value.ToUpperInvariant()
        Select Case first
            ' Every SET is dropped, variable assignments as well as options such as NOCOUNT or
            ' IDENTITY_INSERT that SQL Server applies; CHECKPOINT and DBCC do nothing either.
            Case "SET", "CHECKPOINT", "DBCC"
                Return
            Case "USE"
                Dim old = session.Database
                Dim name = TableName(s.Substring(3).Trim())
                Try
                    session.Connection.ChangeDatabase(name)
                Catch ex As MySqlException
                    Throw New SqlError(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                End Try
                session.Database = name
                session.DatabaseChanged(old)
                Return
            Case "EXEC", "EXECUTE"
                Procedure(s)
                session.Done(doneToken, 0, 0)
                Return
            ' Any BEGIN outside TRY and CATCH, a bare one included, starts a transaction, though
            ' SQL Server reads a bare BEGIN as a block; no transaction ENVCHANGE is sent as SQL
            ' Server sends one.
            Case "BEGIN" : s = "START TRANSACTION"
            Case "COMMIT" : s = "COMMIT"
            Case "ROLLBACK" : s = "ROLLBACK"
            Case Else
                Dim into = Regex.Match(s, "^(?:INSERT\s+INTO|UPDATE|DELETE\s+(?:FROM\s+)?|ALTER\s+TABLE)\s*([\w.\[\]@]+)", RegexOptions.IgnoreCase)
                If into.Success Then target = TableName(into.Groups(1).Value)
                s = Translate(s)
        End Select
        Using cmd = Command(s)
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    Dim columns = Column.Describe(reader)
                    session.ColumnMetadata(columns)
                    Dim count = 0L
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        session.Row(columns, values)
                        count += 1
                    End While
                    session.Done(doneToken, &H10, count)
                Else
                    reader.Close()
                    session.Done(doneToken, &H10, Math.Max(0, reader.RecordsAffected))
                End If
            End Using
        End Using
    End Sub

    ''' <summary>sp_addlinkedserver, sp_addlinkedsrvlogin and sp_dropserver keep the list that sys.servers shows.</summary>
    Private Sub Procedure(s As String)
        Dim name = TableName(Regex.Match(s, "^\w+\s+([\w.\[\]]+)").Groups(1).Value).ToLowerInvariant()
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(s, "(@\w+)\s*=\s*(N?'((?:[^']|'')*)'|@\w+|NULL|\w+)", RegexOptions.IgnoreCase)
            Dim v = m.Groups(2).Value
            If m.Groups(3).Success Then
                args(m.Groups(1).Value) = m.Groups(3).Value.Replace("''", "'")
            ElseIf v.StartsWith("@") Then
                args(m.Groups(1).Value) = If(parameters.ContainsKey(v), parameters(v), parameters.GetValueOrDefault(v.Substring(1)))
            Else
                args(m.Groups(1).Value) = v
            End If
        Next
        Dim missing = Function(server As String) New SqlError(15015, 16, "The server '" & server & "' does not exist. Use sp_helpserver to show available servers.")
        ' Only these three procedures exist, over one in-memory list shared by every session, and
        ' sp_addlinkedsrvlogin stores no login; SQL Server runs any stored procedure.
        Select Case name
            Case "sp_addlinkedserver"
                Dim server = CStr(args("@server"))
                If LinkedServers.ContainsKey(server) Then Throw New SqlError(15028, 16, "The server '" & server & "' already exists.")
                LinkedServers(server) = Convert.ToString(args.GetValueOrDefault("@datasrc"))
            Case "sp_addlinkedsrvlogin"
                Dim server = CStr(args("@rmtsrvname"))
                If Not LinkedServers.ContainsKey(server) Then Throw missing(server)
            Case "sp_dropserver"
                Dim server = CStr(args("@server"))
                Dim removed As String = Nothing
                If Not LinkedServers.TryRemove(server, removed) Then Throw missing(server)
            Case Else
                Throw New SqlError(2812, 16, "Could not find stored procedure '" & name & "'.")
        End Select
    End Sub

    ''' <summary>One T-SQL statement (or condition) as MariaDB takes it.</summary>
    Public Function Translate(s As String) As String
        ' OBJECT_ID becomes a lowercase 'database.table' string even for a missing object, and
        ' sys.columns offers only name and that object_id; SQL Server returns an integer id, or
        ' NULL when the object is missing.
        s = Regex.Replace(s, "OBJECT_ID\s*\(\s*N?'([^']*)'\s*\)", Function(m) "'" & ObjectId(m.Groups(1).Value) & "'", RegexOptions.IgnoreCase)
        Dim literals As New List(Of String)
        s = Regex.Replace(s, "N?'(?:[^']|'')*'", Function(m)
                                                      literals.Add(m.Value)
                                                      Return ChrW(1) & (literals.Count - 1) & ChrW(1)
                                                  End Function)
        s = Regex.Replace(s, "OPTION\s*\(\s*RECOMPILE\s*\)", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\[([^\]]*)\]", "$1")
        s = Regex.Replace(s, "\b(\w+)\.(\w+)\.dbo\.(\w+)\b", Function(m)
                                                               If Not LinkedServers.ContainsKey(m.Groups(1).Value) Then
                                                                   Throw New SqlError(7202, 11, "Could not find server '" & m.Groups(1).Value & "' in sys.servers. Verify that the correct server name was specified. If necessary, execute the stored procedure sp_addlinkedserver to add the server to sys.servers.")
                                                               End If
                                                               ' The server part is dropped, so the query reads the
                                                               ' local MariaDB database of that name rather than
                                                               ' the remote server SQL Server would ask.
                                                               Return m.Groups(2).Value & "." & m.Groups(3).Value
                                                           End Function)
        s = Regex.Replace(s, "\b(\w+)\.dbo\.(\w+)\b", "$1.$2")
        s = Regex.Replace(s, "(?<![\w.])dbo\.(\w+)\b", "$1")
        ' Only server_id, name and data_source exist, with linked servers numbered from 1 in the
        ' dictionary's enumeration order and no row for the local server, which SQL Server lists
        ' with server_id 0.
        Dim servers As New StringBuilder("(SELECT 0 AS server_id, CAST('' AS CHAR(128)) AS name, CAST('' AS CHAR(4000)) AS data_source FROM DUAL WHERE 1=0")
        Dim n = 1
        For Each server In LinkedServers
            servers.Append(" UNION ALL SELECT " & n & ", '" & server.Key.Replace("'", "''") & "', '" & server.Value.Replace("\", "\\").Replace("'", "''") & "'")
            n += 1
        Next
        s = Regex.Replace(s, "\bsys\.servers\b", servers.ToString() & ") AS sys_servers", RegexOptions.IgnoreCase)
        Const columns = "(SELECT column_name AS name, LOWER(CONCAT(table_schema, '.', table_name)) AS object_id FROM information_schema.columns"
        s = Regex.Replace(s, "\bsys\.identity_columns\b", columns & " WHERE extra LIKE '%auto_increment%') AS sys_identity_columns", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\bsys\.columns\b", columns & ") AS sys_columns", RegexOptions.IgnoreCase)
        If Regex.IsMatch(s, "^\s*SELECT\b", RegexOptions.IgnoreCase) Then s = Top(s)
        If Regex.IsMatch(s, "^\s*UPDATE\b", RegexOptions.IgnoreCase) Then s = UpdateFrom(s)
        If Regex.IsMatch(s, "^\s*DELETE\b", RegexOptions.IgnoreCase) Then
            s = Regex.Replace(s, "^\s*DELETE\s+FROM\s+(\S+)\s+FROM\b", "DELETE $1 FROM", RegexOptions.IgnoreCase)
            If KeywordAt(s, "FROM", 0) < 0 Then s = Regex.Replace(s, "^\s*DELETE\s+", "DELETE FROM ", RegexOptions.IgnoreCase)
        End If
        Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(1), Function(m) literals(CInt(m.Groups(1).Value)))
    End Function

    Private Function ObjectId(name As String) As String
        Dim parts = name.Replace("[", "").Replace("]", "").Split("."c)
        Dim database = If(parts.Length >= 3 AndAlso parts(parts.Length - 3) <> "", parts(parts.Length - 3), session.Database)
        Return (database & "." & parts(parts.Length - 1)).ToLowerInvariant()
    End Function

    ''' <summary>Where a keyword stands at paren depth 0 from a position on, or -1.</summary>
    Public Shared Function KeywordAt(s As String, keyword As String, start As Integer) As Integer
        Dim depth = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If i >= start AndAlso depth = 0 AndAlso String.Compare(s, i, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
               (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c OrElse s(i - 1) = "."c)) AndAlso
               (i + keyword.Length >= s.Length OrElse Not (Char.IsLetterOrDigit(s(i + keyword.Length)) OrElse s(i + keyword.Length) = "_"c)) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>SELECT TOP n becomes LIMIT n, each UNION ALL branch in its own parentheses.</summary>
    Private Shared Function Top(s As String) As String
        Dim parts As New List(Of String)
        Dim start = 0
        Do
            Dim union = KeywordAt(s, "UNION", start)
            If union < 0 Then parts.Add(s.Substring(start)) : Exit Do
            parts.Add(s.Substring(start, union - start))
            Dim all = Regex.Match(s.Substring(union), "^UNION(\s+ALL)?\s*", RegexOptions.IgnoreCase)
            parts.Add(all.Value)
            start = union + all.Length
        Loop
        Dim changed = False
        For i = 0 To parts.Count - 1 Step 2
            Dim m = Regex.Match(parts(i), "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
            If m.Success Then
                parts(i) = "SELECT " & parts(i).Substring(m.Length) & " LIMIT " & m.Groups(1).Value
                changed = True
            End If
        Next
        If changed AndAlso parts.Count > 1 Then
            For i = 0 To parts.Count - 1 Step 2 : parts(i) = "(" & parts(i) & ")" : Next
        End If
        Return String.Concat(parts)
    End Function

    ''' <summary>
    ''' UPDATE t SET … FROM … WHERE …: the target is the FROM item of that alias or name, and a
    ''' target that is none of them is joined to them all; unqualified SET columns are the target's.
    ''' </summary>
    Private Function UpdateFrom(s As String) As String
        Dim setAt = KeywordAt(s, "SET", 0)
        Dim fromAt = KeywordAt(s, "FROM", setAt)
        If setAt < 0 OrElse fromAt < 0 Then Return s
        Dim whereAt = KeywordAt(s, "WHERE", fromAt)
        Dim name = s.Substring(6, setAt - 6).Trim()
        Dim assignments = s.Substring(setAt + 3, fromAt - setAt - 3)
        Dim source = s.Substring(fromAt + 4, If(whereAt < 0, s.Length, whereAt) - fromAt - 4).Trim()
        Dim where = If(whereAt < 0, "", " " & s.Substring(whereAt))
        Dim exposed As String = Nothing
        For Each m As Match In Regex.Matches(source, "(?:^|\bJOIN\s+)([\w.]+)(?:\s+(?:AS\s+)?(?!(?:ON|INNER|LEFT|RIGHT|FULL|CROSS|OUTER|JOIN|WHERE)\b)(\w+))?", RegexOptions.IgnoreCase)
            Dim itemAlias = m.Groups(2).Value
            If itemAlias <> "" AndAlso String.Equals(itemAlias, name, StringComparison.OrdinalIgnoreCase) OrElse
               exposed Is Nothing AndAlso Qualified(m.Groups(1).Value) = Qualified(name) Then
                exposed = If(itemAlias <> "", itemAlias, m.Groups(1).Value)
            End If
        Next
        If exposed Is Nothing Then
            exposed = name
            source = name & ", " & source
        End If
        Dim sets As New List(Of String)
        Dim start = 0, depth = 0
        For i = 0 To assignments.Length
            If i = assignments.Length OrElse assignments(i) = ","c AndAlso depth = 0 Then
                Dim one = assignments.Substring(start, i - start).Trim()
                If Regex.IsMatch(one, "^\w+\s*=") Then one = exposed & "." & one
                sets.Add(one)
                start = i + 1
            ElseIf assignments(i) = "("c Then
                depth += 1
            ElseIf assignments(i) = ")"c Then
                depth -= 1
            End If
        Next
        Return "UPDATE " & source & " SET " & String.Join(", ", sets) & where
    End Function

    Private Function Qualified(name As String) As String
        Return If(name.Contains("."), name, session.Database & "." & name).ToLowerInvariant()
    End Function

    ''' <summary>MariaDB's error as SQL Server words the ones the program reads.</summary>
    Public Shared Function Translate(ex As MySqlException, table As String) As SqlError
        Select Case ex.Number
            Case 1062
                Dim key = Regex.Match(ex.Message, "Duplicate entry '(.*)' for key").Groups(1).Value.Replace("-", ", ")
                ' Every duplicate is worded as a primary-key violation of a constraint named after
                ' the table; SQL Server names the real constraint and reports a duplicate in a
                ' unique index as error 2601.
                Return New SqlError(2627, 14, "Violation of PRIMARY KEY constraint 'PK_" & table & "'. Cannot insert duplicate key in object 'dbo." & table & "'. The duplicate key value is (" & key & ").")
            Case 1060
                Dim column = Regex.Match(ex.Message, "'(.*)'").Groups(1).Value
                Return New SqlError(2705, 16, "Column names in each table must be unique. Column name '" & column & "' in table '" & table & "' is specified more than once.")
            Case 1146
                Return New SqlError(208, 16, "Invalid object name '" & Regex.Match(ex.Message, "'(?:\w+\.)?([^']*)'").Groups(1).Value & "'.")
            Case 1054
                Return New SqlError(207, 16, "Invalid column name '" & Regex.Match(ex.Message, "'(.*?)'").Groups(1).Value & "'.")
            Case Else
                Return New SqlError(50000, 16, ex.Message)
        End Select
    End Function
End Class
