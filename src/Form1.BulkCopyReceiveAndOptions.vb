' Copies rows from a remote SQL Server table into the same-named local table, then marks the
' copied rows as exported on the remote side. It also keeps the send and receive timer intervals
' and saves option settings. BulkCopyrecv reads the min and max of an id column, copies that id
' range with SqlBulkCopy, and then flags the same range. On a duplicate-key failure it passes the
' table name to ment, which resynchronises that table through the linked server.
' createxportbranchremot and updateexportbranchfirsrowkind prepare the per-branch flag columns
' that these statements use. All of them share the connection strings and the globals Gidbranch,
' Gidprogramitems and mdbimportexport.
Imports System.IO
Imports System.Data.SqlClient


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps the receive interval at 60 seconds or more and converts it to milliseconds. For
    ''' example, "45" or "abc" becomes 60 and an Interval of 60000, while "120" gives 120000.
    ''' </summary>
    Private Sub txtinterevalrecv_LostFocus(sender As Object, e As EventArgs) Handles txtinterevalrecv.LostFocus
        If IsNumeric(txtinterevalrecv.Text) Then
            If CInt(txtinterevalrecv.Text) < 60 Then
                txtinterevalrecv.Text = 60
            End If
            Timerrecv.Interval = CInt(txtinterevalrecv.Text) * 1000
        Else
            txtinterevalrecv.Text = 60
            Timerrecv.Interval = CInt(txtinterevalrecv.Text) * 1000
        End If
    End Sub
    ''' <summary>
    ''' Applies the same 60-second floor and millisecond conversion to the send timer.
    ''' </summary>
    Private Sub txtinterevalsend_LostFocus(sender As Object, e As EventArgs) Handles txtinterevalsend.LostFocus
        If IsNumeric(txtinterevalsend.Text) Then
            If CInt(txtinterevalsend.Text) < 60 Then
                txtinterevalsend.Text = 60
            End If
            Timersend.Interval = CInt(txtinterevalsend.Text) * 1000
        Else
            txtinterevalsend.Text = 60
            Timersend.Interval = CInt(txtinterevalsend.Text) * 1000
        End If

    End Sub
    ''' <summary>
    ''' Pins the form to the top-left corner of the screen once it is first displayed.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Me.Top = 0
        Me.Left = 0
    End Sub
    ''' <summary>
    ''' CHECKPOINT writes dirty pages to disk first, so DROPCLEANBUFFERS can then empty the buffer
    ''' pool. FREEPROCCACHE clears cached plans on the localserver instance.
    ''' </summary>
    Sub clearcachmem()
        Using cn As SqlConnection = New SqlConnection(localserver)
            Dim sql As String = ""

            sql &= " CHECKPOINT;
DBCC DROPCLEANBUFFERS;
DBCC FREEPROCCACHE; "

            cn.Open()
            Dim command As SqlCommand = New SqlCommand(sql, cn)
            command.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' mflds is a comma-separated column list, optionally prefixed with "mtab.". mleftjoin is SQL
    ''' text placed after the table name, midfld is the id column, mdbf is the table that holds the
    ''' flag column mfldexport, and an empty mfldexport turns off both filtering and flagging.
    ''' </summary>
    Private Sub BulkCopyrecv(mdbf As String, mtab As String, mflds As String, mfldexport As String, mfldnew As String, mleftjoin As String, midfld As String)
        Try
            Dim midfldmax As Int64 = 0
            Dim midfldmin As Int64 = 0
            ' Spaces and CRLFs are removed so the list later splits into exact column names for
            ' the bulk-copy mappings.
            mflds = mflds.Replace(" ", "")
            mflds = mflds.Replace(vbCrLf, "")
            Using cn As SqlConnection = New SqlConnection(remotecomp)
                ' The @ tokens are plain text placeholders swapped in by Replace, not SQL
                ' parameters. @idprogramitems and @idbranch are replaced after @leftjoin so that
                ' tokens inside the join text are also filled.
                Dim sqlrange = "SELECT max(@midfld) as maxid,min(@midfld) as minid FROM @mtab @leftjoin "
                ' Only these options limit the range to unflagged rows (flag NULL or 0); otherwise
                ' the range covers every joined row.
                If optinsertrecv.Checked Or chkusebulkrecv.Checked Then
                    If Not mfldexport = "" Then
                        sqlrange &= " where @mdbf." & mfldexport & " is null or @mdbf." & mfldexport & "=0 "
                    End If
                End If
                sqlrange = sqlrange.Replace("@midfld", midfld)
                sqlrange = sqlrange.Replace("@mdbf", mdbf)
                sqlrange = sqlrange.Replace("@mtab", mtab)
                sqlrange = sqlrange.Replace("@leftjoin", mleftjoin)
                sqlrange = sqlrange.Replace("@idprogramitems", Gidprogramitems)
                sqlrange = sqlrange.Replace("@idbranch", Gidbranch)
                ' OPTION(RECOMPILE) is appended last so it follows any WHERE clause.
                sqlrange &= " OPTION(RECOMPILE)"
                Dim commandrange As SqlCommand = New SqlCommand(sqlrange, cn)
                commandrange.CommandTimeout = 300
                ' The default timeout is 300 seconds; a numeric value in the timeout box overrides
                ' it.
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    commandrange.CommandTimeout = CInt(txttimeoutsendrecv.Text)
                End If
                cn.Open()
                Dim readerrange As SqlDataReader = commandrange.ExecuteReader()
                ' MIN/MAX always return one row, but both values are NULL when nothing matches, so
                ' the variables stay at 0.
                If readerrange.HasRows Then
                    readerrange.Read()
                    If Not IsDBNull(readerrange.Item("minid")) Then
                        midfldmin = CLng(readerrange.Item("minid"))
                    End If
                    If Not IsDBNull(readerrange.Item("maxid")) Then
                        midfldmax = CLng(readerrange.Item("maxid"))
                    End If
                End If
            End Using
            Dim mfromlimitfldid As String = ""

            ' A zero min or max skips both the copy and the flagging. For example, min 101 and max
            ' 250 produce "where mdbf.midfld>=101 and mdbf.midfld<=250".
            If midfldmax <> 0 And midfldmin <> 0 Then

                ' This range is fixed by the earlier read, and the same text is reused for the
                ' flag update, so only ids inside it get flagged. Unlike the range query, it does
                ' not exclude rows that are already flagged.
                mfromlimitfldid = " where @mdbf.@midfld>=" & midfldmin & " and @mdbf.@midfld<=" & midfldmax


                Using cn As SqlConnection = New SqlConnection(remotecomp)
                    Dim sql = "SELECT " & mflds & " FROM @mtab @leftjoin " & mfromlimitfldid

                    sql = sql.Replace("@midfld", midfld)
                    sql = sql.Replace("@mdbf", mdbf)
                    sql = sql.Replace("@mtab", mtab)
                    sql = sql.Replace("@leftjoin", mleftjoin)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    sql &= " OPTION(RECOMPILE)"

                    Dim command As SqlCommand = New SqlCommand(sql, cn)
                    command.CommandTimeout = 300
                    If IsNumeric(txttimeoutsendrecv.Text) Then
                        command.CommandTimeout = CInt(txttimeoutsendrecv.Text)
                    End If
                    cn.Open()
                    ' The remote reader streams straight into SqlBulkCopy, so the remote
                    ' connection stays open until WriteToServer finishes.
                    Using reader As SqlDataReader = command.ExecuteReader()
                        Using connectiondest = New SqlConnection(localcomp)
                            Using bc = New SqlBulkCopy(connectiondest)
                                bc.BatchSize = 10000
                                bc.NotifyAfter = 5000
                                ' The bulk write gets the same timeout as the read command,
                                ' because both run over the same stream of rows.
                                bc.BulkCopyTimeout = command.CommandTimeout
                                ' The destination is assumed to be a local table with the same
                                ' name as the remote source table.
                                bc.DestinationTableName = mtab

                                ' Table prefixes are removed so each mapping uses bare names. For
                                ' example, "main.idname,main.name" becomes "idname,name", and each
                                ' is mapped to the same-named destination column.
                                mflds = mflds.Replace(mtab & ".", "")

                                Dim arrF() As String = mflds.Split(New String() {","}, System.StringSplitOptions.None)

                                For i = 0 To arrF.Length - 1
                                    bc.ColumnMappings.Add(arrF(i), arrF(i))
                                Next

                                connectiondest.Open()
                                bc.WriteToServer(reader)
                            End Using
                        End Using
                    End Using
                End Using
                ' Flagging runs only after WriteToServer returns. If the copy throws, control
                ' jumps to the catch block and the rows stay unflagged for the next run.
                If Not mfldexport = "" Then
                Using cn As SqlConnection = New SqlConnection(remotecomp)
                    cn.Open()
                    ' Sets the flag to 1 on mdbf rows reached through the same table, join and id
                    ' range that were copied.
                    Dim sql = "update @mdbf set @mdbf." & mfldexport & "=1 FROM @mtab @leftjoin  " & mfromlimitfldid
                    sql = sql.Replace("@midfld", midfld)
                    sql = sql.Replace("@mdbf", mdbf)
                    sql = sql.Replace("@mtab", mtab)
                    sql = sql.Replace("@leftjoin", mleftjoin)

                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    sql &= " 
            OPTION(RECOMPILE)"
                    Dim command = New SqlCommand(sql, cn)
                    command.ExecuteNonQuery()
                End Using
                End If
            End If

        Catch ex As Exception
            ' Errors are appended to the receive log. A "duplicate key" message means local rows
            ' already exist, so ment is called to reconcile that table.
            txtmsgrecv.Text &= " " & ex.Message & " " & ex.Source
            If InStr(ex.Message, "duplicate key") > 0 Then
                ment(mtab)

            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reconciles one table after a duplicate-key error. extracode is wiped and reloaded from the
    ''' remote copy. For the listed catalog tables, a remote row is flagged as exported when a local
    ''' row shares its key, so the next range query skips it.
    ''' </summary>
    Sub ment(mtab As String)
        Try
            Using connectiondest = New SqlConnection(localcomp)
            connectiondest.Open()
            ' The timeout here is fixed at 300 seconds; the timeout box is not consulted.
            Dim mcommand = connectiondest.CreateCommand
            mcommand.CommandTimeout = 300
            mcommand.Connection = connectiondest
            Dim sql As String = ""

            ' Reloads only remote rows already flagged 1 for this branch. IDENTITY_INSERT lets the
            ' local ids match the remote ones.
            If mtab = "extracode" Then
                sql = " Delete from extracode ; "

                sql &= " 
                SET IDENTITY_INSERT extracode ON
                ;
                INSERT INTO extracode (id
                ,iddet
                ,idunit
                ,idextracode
                ,fcodeunit
                ,fusefortaxapi
                ) 
                      SELECT
                	  id
                ,iddet
                ,idunit
                ,idextracode
                ,fcodeunit
                ,fusefortaxapi
                      FROM @mdffrom.dbo.extracode fromextracode
                	  where fromextracode.fexported@idbranch=1
                ;
                       SET IDENTITY_INSERT extracode OFF "
                ' When this global is set, the id values are inserted without toggling
                ' IDENTITY_INSERT.
                If GchkremoveIDENTITY_INSERT Then
                    sql = sql.Replace("SET IDENTITY_INSERT extracode ON", "")
                    sql = sql.Replace("SET IDENTITY_INSERT extracode OFF", "")
                End If
            End If


            ' The UPDATE targets the remote table via @mdffrom and joins it to the local table by
            ' key; @tab becomes the table name and the prefixes form the aliases, for example
            ' "frommain" and "tomain".
            If mtab = "kind" Or mtab = "main" Or mtab = "maincolor" Or mtab = "mainsize" Or mtab = "mainfarz" Or mtab = "mainunits" Or mtab = "maindet" Then
                sql = "UPDATE @mdffrom.dbo.@tab 
 SET 
  fexported@idbranch=1
 From @tab from@tab
 inner JOIN @mdffrom.dbo.@tab to@tab ON to@tab.idkind=from@tab.idkind "
                If mtab = "main" Then
                    ' Replace changes both occurrences of idkind in the join. For example,
                    ' maincolor joins on idcolor and mainunits on id.
                    sql = sql.Replace("idkind", "idname")
                End If
                If mtab = "maincolor" Then
                    sql = sql.Replace("idkind", "idcolor")
                End If
                If mtab = "mainsize" Then
                    sql = sql.Replace("idkind", "idsize")
                End If
                If mtab = "mainfarz" Then
                    sql = sql.Replace("idkind", "idfarz")
                End If
                If mtab = "mainunits" Then
                    sql = sql.Replace("idkind", "id")
                End If
                If mtab = "maindet" Then
                    sql = sql.Replace("idkind", "iddet")
                End If
            End If

            ' @mdffrom resolves to the linked server linkedbtnrecv plus the import/export
            ' database. Any table outside both lists leaves the command text empty.
            sql = sql.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
            sql = sql.Replace("@idbranch", Gidbranch)
            sql = sql.Replace("@tab", mtab)
            mcommand.CommandText = sql
            mcommand.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            ' Overwrites the log rather than appending, so it replaces the message that
            ' BulkCopyrecv just added.
            txtmsgrecv.Text = ex.Message

        End Try
    End Sub
    ''' <summary>
    ''' Adds a nullable bit column named fexported plus the branch id to each of eight tables in the
    ''' remote import/export database. It returns "ok" on success, or the error message otherwise.
    ''' </summary>
    Function createxportbranchremot() As String


        Try
            Using connectiondest = New SqlConnection(remotecomp)
            connectiondest.Open()
            Dim mcommand = connectiondest.CreateCommand
            mcommand.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                mcommand.CommandTimeout = CInt(txttimeoutsendrecv.Text)
            End If
            mcommand.Connection = connectiondest


            ' USE makes OBJECT_ID resolve the bare table names inside mdbimportexport. IF NOT
            ' EXISTS turns reruns into no-ops. With Gidbranch "3" the column is fexported3.
            mcommand.CommandText = "USE [" & mdbimportexport & "];   
IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('kind'))
ALTER TABLE kind ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('main'))
ALTER TABLE main ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('maincolor'))
ALTER TABLE maincolor ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('mainsize'))
ALTER TABLE mainsize ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('mainfarz'))
ALTER TABLE mainfarz ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('maindet'))
ALTER TABLE maindet ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('mainunits'))
ALTER TABLE mainunits ADD [fexported@idbranch] BIT NULL;

IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name='fexported@idbranch' AND Object_ID=OBJECT_ID('extracode'))
ALTER TABLE extracode ADD [fexported@idbranch] BIT NULL;


"
            mcommand.CommandText = mcommand.CommandText.Replace("@idbranch", Gidbranch)

            mcommand.ExecuteNonQuery()
            End Using
            Return "ok"
        Catch ex As Exception
            ' An error saying a column name is specified more than once is treated as success,
            ' because it means the column already exists.
            If InStr(ex.Message, "specified more than once") > 0 Then
                'alerdy created
                Return "ok"
            End If
            txtmsgrecv.Text = ex.Message
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Marks a fixed set of kind rows as already exported for this branch on the remote database.
    ''' Any error is swallowed silently.
    ''' </summary>
    Sub updateexportbranchfirsrowkind()

        Try
            Using connectiondest = New SqlConnection(remotecomp)
            connectiondest.Open()
            Dim mcommand = connectiondest.CreateCommand
            mcommand.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                mcommand.CommandTimeout = CInt(txttimeoutsendrecv.Text)
            End If
            mcommand.Connection = connectiondest


            ' AND binds tighter than OR, so the rows matched are idkind 1, 61 through 66, 68
            ' through 74, and 103.
            mcommand.CommandText = "USE [" & mdbimportexport & "];   
update kind set [fexported@idbranch]=1 where idkind=1 or idkind>=61 and idkind<=66 or idkind>=68 and idkind<=74 or idkind=103 "

            mcommand.CommandText = mcommand.CommandText.Replace("@idbranch", Gidbranch)

            mcommand.ExecuteNonQuery()
            End Using

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Writes 14 pairs of lines: each control's caption followed by its value. Checkboxes and
    ''' option buttons save "1" or "0". Non-numeric intervals save "300" and a non-numeric timeout
    ''' saves "120". The order of the pairs is the layout of the optautosendtoserver file in
    ''' Gcurdir.
    ''' </summary>
    Private Sub cmdsaveopt_Click(sender As Object, e As EventArgs) Handles cmdsaveopt.Click
        Try
            Dim str As New System.Text.StringBuilder
            str.AppendLine(chkrecvmaindet.Text)
            If chkrecvmaindet.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            str.AppendLine(chkrecvupdatemain.Text)
            If chkrecvupdatemain.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If
            str.AppendLine(chkautorcv.Text)
            If chkautorcv.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            str.AppendLine(chkautosend.Text)
            If chkautosend.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            str.AppendLine(optallrecv.Text)
            If optallrecv.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If
            str.AppendLine(optallsend.Text)
            If optallsend.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            str.AppendLine(lblinterevalrecv.Text)
            If IsNumeric(txtinterevalrecv.Text) Then
                str.AppendLine(txtinterevalrecv.Text)
            Else
                str.AppendLine("300")
            End If

            str.AppendLine(lbltimeoutsendrecv.Text)
            If IsNumeric(txttimeoutsendrecv.Text) Then
                str.AppendLine(txttimeoutsendrecv.Text)
            Else
                str.AppendLine("120")
            End If

            str.AppendLine(chkusebulkrecv.Text)
            If chkusebulkrecv.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If
            str.AppendLine(chkupdaterecv.Text)
            If chkupdaterecv.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If
            str.AppendLine(chkupdatesend.Text)
            If chkupdatesend.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            str.AppendLine(chksenddatebranch.Text)
            If chksenddatebranch.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If
            str.AppendLine(lblinterevalsend.Text)
            If IsNumeric(txtinterevalsend.Text) Then
                str.AppendLine(txtinterevalsend.Text)
            Else
                str.AppendLine("300")
            End If
            str.AppendLine(chksaleonly.Text)
            If chksaleonly.Checked = True Then
                str.AppendLine("1")
            Else
                str.AppendLine("0")
            End If

            If str.Length = 0 Then
                MsgBox("optautosendtoserver error")
                Exit Sub
            End If
            ''save

            File.WriteAllText(Gcurdir & "\optautosendtoserver", str.ToString)
            ' The button's own caption is shown as the confirmation message.
            MsgBox(cmdsaveopt.Text)
        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.Source)
        End Try
    End Sub

    Private Sub lblnumupdatedversion_Click(sender As Object, e As EventArgs) Handles lblnumupdatedversion.Click

    End Sub

    ''' <summary>
    ''' Double-clicking the label shows or hides btndelexportedfldinsanf.
    ''' </summary>
    Private Sub lblnumupdatedversion_DoubleClick(sender As Object, e As EventArgs) Handles lblnumupdatedversion.DoubleClick
        btndelexportedfldinsanf.Visible = Not btndelexportedfldinsanf.Visible
    End Sub
End Class
