' A stand-in for SQL Server: one client connection, read and answered in TDS 7.4 as
' System.Data.SqlClient needs it (PRELOGIN without encryption, LOGIN7, SQL batches, RPC
' sp_executesql, bulk loads), its statements run by Batch on the session's MariaDB connection.
Imports System.Net.Sockets
Imports System.Data.SqlTypes

Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private packetSize As Integer = 4096
    Private ReadOnly output As New MemoryStream()
    Private lastDone As Integer = -1
    Private loginDatabase As String = ""
    Friend Database As String = ""
    Friend Connection As MySqlConnection
    Private bulkTable As String = ""

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim message = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                If (status And &H18) <> 0 AndAlso Connection IsNot Nothing Then ResetConnection()
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(message)
                    Case 1 : SqlBatch(message)
                    Case 3 : Rpc(message)
                    Case 7 : BulkLoad(message)
                    Case 6 : Done(&HFD, &H20, 0)
                    Case Else : Done(&HFD, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            If Connection IsNot Nothing Then Connection.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim first = True
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim part = ReadExactly(length - 8)
            If part Is Nothing Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    Private Sub Flush()
        If lastDone >= 0 Then
            Dim bytes = output.GetBuffer()
            bytes(lastDone) = CByte(bytes(lastDone) And &HFE)
        End If
        Dim data = output.ToArray()
        output.SetLength(0)
        lastDone = -1
        Dim offset = 0, packetId = 1
        Do
            Dim size = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            ' The header bytes that carry the session id stay zero, where SQL Server fills in the
            ' connection's id.
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

#Region "writing tokens"
    Private Sub B(value As Integer)
        output.WriteByte(CByte(value And &HFF))
    End Sub

    Private Sub U16(value As Integer)
        B(value) : B(value >> 8)
    End Sub

    Private Sub Bytes(data As Byte())
        output.Write(data, 0, data.Length)
    End Sub

    Private Sub BVarchar(text As String)
        B(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub UsVarchar(text As String)
        U16(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF); MORE is cleared on the last one at Flush.</summary>
    Friend Sub Done(token As Integer, status As Integer, count As Long)
        B(token)
        lastDone = CInt(output.Position)
        ' The command value is the same for every statement, whereas SQL Server writes the kind of
        ' statement that ran.
        U16(status Or 1) : U16(&HC1) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : B(type) : BVarchar(newValue) : BVarchar(oldValue)
    End Sub

    Friend Sub ErrorToken(number As Integer, level As Integer, message As String)
        Dim server = "SQLSTANDIN"
        ' State and line number are always 1, the procedure name is empty and the server name is
        ' fixed; SQL Server reports the real state, the line in the batch and its own server name.
        B(&HAA) : U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4)
        Bytes(BitConverter.GetBytes(number)) : B(1) : B(level) : UsVarchar(message) : BVarchar(server) : B(0)
        Bytes(BitConverter.GetBytes(1))
    End Sub

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Friend Sub ColumnMetadata(columns As List(Of Column))
        B(&H81) : U16(columns.Count)
        For Each c In columns
            ' Every column goes out with the same flags, whatever its nullability or identity, and
            ' a decimal always with precision 38; SQL Server sends each column's own.
            Bytes(BitConverter.GetBytes(0)) : U16(9)
            Select Case c.Kind
                Case Kind.Int4 : B(&H26) : B(4)
                Case Kind.Int8, Kind.BitsAsNumber : B(&H26) : B(8)
                Case Kind.Bit : B(&H68) : B(1)
                Case Kind.Float : B(&H6D) : B(8)
                Case Kind.Decimal : B(&H6A) : B(17) : B(38) : B(c.Scale)
                Case Kind.DateTime : B(&H6F) : B(8)
                Case Kind.Binary : B(&HA5) : U16(8000)
                Case Else : B(&HE7) : U16(8000) : Bytes(Collation)
            End Select
            BVarchar(c.Name)
        Next
    End Sub

    Friend Sub Row(columns As List(Of Column), values As Object())
        B(&HD1)
        For i = 0 To columns.Count - 1
            Dim v = values(i)
            Dim c = columns(i)
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                If c.Kind = Kind.NVarchar OrElse c.Kind = Kind.Binary Then U16(&HFFFF) Else B(0)
                Continue For
            End If
            Select Case c.Kind
                Case Kind.Int4 : B(4) : Bytes(BitConverter.GetBytes(Convert.ToInt32(v)))
                Case Kind.Int8 : B(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v)))
                Case Kind.Bit : B(1) : B(If(Convert.ToUInt64(v) <> 0UL, 1, 0))
                Case Kind.BitsAsNumber
                    Dim raw = CType(v, Byte()), number = 0L
                    If raw.All(Function(x) x >= 48 AndAlso x <= 57) Then
                        number = Long.Parse(Encoding.ASCII.GetString(raw))
                    Else
                        For Each x In raw : number = (number << 8) Or x : Next
                    End If
                    B(8) : Bytes(BitConverter.GetBytes(number))
                Case Kind.Float : B(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                Case Kind.Decimal
                    Dim d = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Convert.ToDecimal(v)), 38, c.Scale)
                    B(17) : B(If(d.IsPositive, 1, 0))
                    For Each part In d.Data : Bytes(BitConverter.GetBytes(part)) : Next
                Case Kind.DateTime
                    Dim t = Convert.ToDateTime(v)
                    B(8) : Bytes(BitConverter.GetBytes((t.Date - New DateTime(1900, 1, 1)).Days))
                    Bytes(BitConverter.GetBytes(CInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
                Case Kind.Binary
                    Dim data = CType(v, Byte())
                    U16(data.Length) : Bytes(data)
                Case Else
                    Dim text = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                    ' Text longer than 4000 characters is cut, while SQL Server sends an
                    ' nvarchar(max) value whole.
                    If text.Length > 4000 Then text = text.Substring(0, 4000)
                    U16(text.Length * 2) : Bytes(Encoding.Unicode.GetBytes(text))
            End Select
        Next
    End Sub

    Friend Sub DatabaseChanged(oldName As String)
        EnvChange(1, Database, oldName)
    End Sub
#End Region

#Region "login"
    Private Sub Prelogin()
        Dim data As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                              15, 0, 7, &HD0, 0, 0, 2, 0, 0}
        Bytes(data)
    End Sub

    Private Sub Login(message As Byte())
        ' The login's user name and password are never read, so any login is accepted; SQL Server
        ' checks them and answers a wrong one with error 18456.
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(message, 8)))
        Dim offset = BitConverter.ToUInt16(message, 68), length = BitConverter.ToUInt16(message, 70)
        loginDatabase = Encoding.Unicode.GetString(message, offset, length * 2)
        Try
            Connection = New MySqlConnection(MariaDb)
            Connection.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@sql_mode, ',SIMULTANEOUS_ASSIGNMENT')", Connection)
                cmd.ExecuteNonQuery()
            End Using
            If loginDatabase <> "" Then Connection.ChangeDatabase(loginDatabase)
        Catch ex As MySqlException
            ErrorToken(4060, 11, "Cannot open database """ & loginDatabase & """ requested by the login. The login failed.")
            Done(&HFD, 2, 0)
            Return
        End Try
        Database = If(loginDatabase = "", "master", loginDatabase)
        EnvChange(1, Database, "master")
        B(&HE3) : U16(3 + Collation.Length) : B(7) : B(Collation.Length) : Bytes(Collation) : B(0)
        EnvChange(4, CStr(packetSize), "4096")
        Dim program = "Microsoft SQL Server"
        B(&HAD) : U16(1 + 4 + 1 + 2 * program.Length + 4) : B(1) : Bytes({&H74, 0, 0, 4}) : BVarchar(program)
        Bytes({15, 0, 7, &HD0})
        Done(&HFD, 0, 0)
    End Sub

    ''' <summary>A pooled connection's reset: back to the login's database, no transaction open.</summary>
    Private Sub ResetConnection()
        ' The reset only rolls back and returns to the login's database; SQL Server's reset also
        ' drops temporary tables and restores session settings.
        Using cmd As New MySqlCommand("ROLLBACK", Connection)
            cmd.ExecuteNonQuery()
        End Using
        If loginDatabase <> "" AndAlso Not String.Equals(Database, loginDatabase, StringComparison.OrdinalIgnoreCase) Then
            Connection.ChangeDatabase(loginDatabase)
            Database = loginDatabase
        End If
    End Sub
#End Region

#Region "requests"
    Private Shared Function SkipHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Sub SqlBatch(message As Byte())
        Dim start = SkipHeaders(message)
        Dim sql = Encoding.Unicode.GetString(message, start, message.Length - start)
        Dim probe = Regex.Match(sql, "^\s*select @@trancount; SET FMTONLY ON select \* from (.+?) SET FMTONLY OFF", RegexOptions.IgnoreCase)
        Dim insertBulk = Regex.Match(sql, "^\s*insert bulk (\S+)", RegexOptions.IgnoreCase)
        If probe.Success Then
            BulkProbe(Batch.TableName(probe.Groups(1).Value))
        ElseIf insertBulk.Success Then
            ' Only the table name is kept: the column list and options after it in insert bulk are
            ' not read, whereas SQL Server applies them.
            bulkTable = Batch.TableName(insertBulk.Groups(1).Value)
            Done(&HFD, 0, 0)
        Else
            Dim run As New Batch(Me, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            run.Execute(sql, &HFD)
        End If
        If lastDone < 0 Then Done(&HFD, 0, 0)
    End Sub

    Private Sub Rpc(message As Byte())
        Dim r As New Reader(message, SkipHeaders(message))
        Dim nameLength = r.U16()
        ' The procedure name or id is read and dropped: whatever is called, the first parameter is
        ' run as the batch, as sp_executesql would run it.
        If nameLength = &HFFFF Then r.U16() Else r.Chars(nameLength)
        r.U16()
        Dim values As New List(Of Object)
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.Position < message.Length
            Dim name = r.Chars(r.Byte1())
            r.Byte1()
            Dim type = r.TypeInfo()
            Dim value = r.Value(type)
            values.Add(value)
            If name <> "" Then parameters(name) = value
        End While
        Dim run As New Batch(Me, parameters)
        Dim failed = Not run.Execute(CStr(values(0)), &HFF)
        ' The return status is always 0 and no output parameter values are sent back, where SQL
        ' Server returns the procedure's status and a value for each OUTPUT parameter.
        B(&H79) : Bytes(BitConverter.GetBytes(0))
        Done(&HFE, If(failed, 2, 0), 0)
    End Sub

    Private Sub BulkProbe(table As String)
        Dim columns As List(Of Column)
        Try
            Using cmd As New MySqlCommand("SELECT * FROM " & table & " LIMIT 0", Connection)
                Using reader = cmd.ExecuteReader()
                    columns = Column.Describe(reader)
                End Using
            End Using
        Catch ex As MySqlException
            Dim e = Batch.Translate(ex, table)
            ErrorToken(e.Number, 16, e.Message)
            Done(&HFD, 2, 0)
            Return
        End Try
        Dim count As New List(Of Column) From {New Column With {.Name = "", .Kind = Kind.Int4}}
        ColumnMetadata(count) : Row(count, {0}) : Done(&HFD, &H10, 1)
        ColumnMetadata(columns) : Done(&HFD, &H10, 0)
        ' Each column is given the same collation, numbered from 1 in reader order, where SQL
        ' Server reports each column's own collation.
        Dim collations As New List(Of Column) From {
            New Column With {.Name = "colid", .Kind = Kind.Int4}, New Column With {.Name = "name", .Kind = Kind.NVarchar},
            New Column With {.Name = "tds_collation", .Kind = Kind.Binary}, New Column With {.Name = "collation", .Kind = Kind.NVarchar}}
        ColumnMetadata(collations)
        For i = 0 To columns.Count - 1
            Row(collations, {i + 1, columns(i).Name, Collation, "SQL_Latin1_General_CP1_CI_AS"})
        Next
        Done(&HFD, &H10, columns.Count)
    End Sub

    ''' <summary>The rows of a bulk load, inserted into the table that insert bulk named, all or none.</summary>
    Private Sub BulkLoad(message As Byte())
        Dim r As New Reader(message, 0)
        Dim names As New List(Of String), types As New List(Of TypeInfo), rows As New List(Of Object())
        Do While r.Position < message.Length
            Dim token = r.Byte1()
            If token = &H81 Then
                Dim count = r.U16()
                For i = 1 To count
                    r.Skip(6)
                    types.Add(r.TypeInfo())
                    names.Add(r.Chars(r.Byte1()))
                Next
            ElseIf token = &HD1 Then
                Dim values(types.Count - 1) As Object
                For i = 0 To types.Count - 1 : values(i) = r.Value(types(i)) : Next
                rows.Add(values)
            Else
                Exit Do
            End If
        Loop
        Dim transaction = Connection.BeginTransaction()
        Try
            For first = 0 To rows.Count - 1 Step 500
                Using cmd As New MySqlCommand() With {.Connection = Connection, .Transaction = transaction}
                    Dim sql As New StringBuilder("INSERT INTO " & bulkTable & " (" & String.Join(",", names) & ") VALUES ")
                    For i = first To Math.Min(first + 499, rows.Count - 1)
                        sql.Append(If(i > first, ",(", "("))
                        For j = 0 To names.Count - 1
                            sql.Append(If(j > 0, ",", "") & "@p" & i & "_" & j)
                            cmd.Parameters.AddWithValue("@p" & i & "_" & j, rows(i)(j))
                        Next
                        sql.Append(")")
                    Next
                    cmd.CommandText = sql.ToString()
                    cmd.ExecuteNonQuery()
                End Using
            Next
            transaction.Commit()
            Done(&HFD, &H10, rows.Count)
        Catch ex As MySqlException
            transaction.Rollback()
            Dim e = Batch.Translate(ex, bulkTable)
            ErrorToken(e.Number, e.Level, e.Message)
            Done(&HFD, 2, 0)
        End Try
    End Sub
#End Region
End Class

Public Enum Kind
    Int4
    Int8
    Bit
    Float
    [Decimal]
    DateTime
    NVarchar
    Binary
    ''' <summary>MariaDB gives a bit column beside a number (UNION) as VARBINARY, where SQL Server gives int.</summary>
    BitsAsNumber
End Enum

''' <summary>A result column as TDS describes it, taken from MariaDB's column type.</summary>
Public Class Column
    Public Name As String
    Public Kind As Kind
    Public Scale As Integer

    Public Shared Function Describe(reader As MySqlDataReader) As List(Of Column)
        Dim columns As New List(Of Column)
        Dim schema = reader.GetColumnSchema()
        For i = 0 To reader.FieldCount - 1
            Dim c As New Column With {.Name = reader.GetName(i), .Kind = Kind.NVarchar}
            Dim type = reader.GetFieldType(i)
            If reader.GetDataTypeName(i).ToUpperInvariant() = "BIT" OrElse type Is GetType(Boolean) Then
                c.Kind = Kind.Bit
            ElseIf type Is GetType(Integer) OrElse type Is GetType(Short) OrElse type Is GetType(Byte) OrElse type Is GetType(SByte) OrElse type Is GetType(UShort) Then
                c.Kind = Kind.Int4
            ElseIf type Is GetType(Long) OrElse type Is GetType(UInteger) OrElse type Is GetType(ULong) Then
                c.Kind = Kind.Int8
            ElseIf type Is GetType(Double) OrElse type Is GetType(Single) Then
                c.Kind = Kind.Float
            ElseIf type Is GetType(Decimal) Then
                c.Kind = Kind.Decimal
                c.Scale = If(schema(i).NumericScale, 0)
            ElseIf type Is GetType(DateTime) Then
                c.Kind = Kind.DateTime
            ElseIf type Is GetType(Byte()) AndAlso If(schema(i).ColumnSize, 9) <= 8 Then
                c.Kind = Kind.BitsAsNumber
            ElseIf type Is GetType(Byte()) Then
                c.Kind = Kind.Binary
            End If
            columns.Add(c)
        Next
        Return columns
    End Function
End Class

Public Class TypeInfo
    Public Type As Byte
    Public Length As Integer
    Public Scale As Integer
End Class

''' <summary>Reads TYPE_INFO and values of RPC parameters and bulk rows.</summary>
Public Class Reader
    Private ReadOnly data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), position As Integer)
        Me.data = data
        Me.Position = position
    End Sub

    Public Function Byte1() As Integer
        Position += 1
        Return data(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(data, Position - 2)
    End Function

    Public Sub Skip(count As Integer)
        Position += count
    End Sub

    Public Function Chars(count As Integer) As String
        Position += count * 2
        Return Encoding.Unicode.GetString(data, Position - count * 2, count * 2)
    End Function

    Private Function Take(count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(data, Position, part, 0, count)
        Position += count
        Return part
    End Function

    ''' <summary>The types that Session writes, as a bulk load sends them back, and nvarchar and ntext for RPC.</summary>
    Public Function TypeInfo() As TypeInfo
        Dim t As New TypeInfo With {.Type = CByte(Byte1())}
        Select Case t.Type
            Case &H26, &H68, &H6D, &H6F : t.Length = Byte1()
            Case &H6A, &H6C : t.Length = Byte1() : Byte1() : t.Scale = Byte1()
            Case &HE7 : t.Length = U16() : Skip(5)
            Case &HA5 : t.Length = U16()
            Case &H63 : Skip(4) : Skip(5)
        End Select
        Return t
    End Function

    Public Function Value(t As TypeInfo) As Object
        Select Case t.Type
            Case &H26, &H68, &H6D, &H6F, &H6A, &H6C
                Dim length = Byte1()
                If length = 0 Then Return DBNull.Value
                Dim raw = Take(length)
                Select Case t.Type
                    Case &H26 : Return If(length = 8, BitConverter.ToInt64(raw, 0), If(length = 4, BitConverter.ToInt32(raw, 0), If(length = 2, BitConverter.ToInt16(raw, 0), CInt(raw(0)))))
                    Case &H68 : Return raw(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
                    Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(raw, 4) / 0.3))
                End Select
                Dim magnitude(15) As Byte
                Array.Copy(raw, 1, magnitude, 0, length - 1)
                Return New SqlDecimal(38, CByte(t.Scale), raw(0) = 1, BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4),
                                      BitConverter.ToInt32(magnitude, 8), BitConverter.ToInt32(magnitude, 12)).Value
            Case Else
                Dim raw As Byte()
                If t.Type = &H63 Then
                    Dim length = BitConverter.ToInt32(Take(4), 0)
                    If length < 0 Then Return DBNull.Value
                    raw = Take(length)
                ElseIf t.Length = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(Take(8), 0)
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim all As New MemoryStream()
                    Do
                        Dim chunk = BitConverter.ToInt32(Take(4), 0)
                        If chunk = 0 Then Exit Do
                        all.Write(Take(chunk), 0, chunk)
                    Loop
                    raw = all.ToArray()
                Else
                    Dim length = U16()
                    If length = &HFFFF Then Return DBNull.Value
                    raw = Take(length)
                End If
                If t.Type = &HE7 OrElse t.Type = &H63 Then Return Encoding.Unicode.GetString(raw)
                Return raw
        End Select
    End Function
End Class
