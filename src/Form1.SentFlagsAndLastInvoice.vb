' Two button handlers run SQL against the database reached through the connection string
' remotecomp. Each first requires GchkremoveIDENTITY_INSERT to be True; otherwise it writes a
' fixed message to txtmsgrecv and returns. One handler drops the per-branch column
' fexported<branch> from eight tables where it exists. The other reads the newest invoice for the
' current branch and program and shows its number and date in txtmsgsend. Both use
' txttimeoutsendrecv as the command timeout when it is numeric, else 300 seconds, and show any
' exception's message and source.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub btndelexportedfldinsanf_Click(sender As Object, e As EventArgs) Handles btndelexportedfldinsanf.Click

        Try

            ' Exit Sub leaves the whole method, so the completion check after End Try never runs
            ' and the warning stays in the box.
            If GchkremoveIDENTITY_INSERT = False Then
                txtmsgrecv.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
                Exit Sub
            End If
            txtmsgrecv.Text = ""

            ' Using closes the connection even when ExecuteNonQuery throws.
            Using consvr = New SqlConnection(remotecomp)

                ' Each sys.columns check skips a table that lacks the column instead of failing on
                ' DROP COLUMN, so the batch can be run again after the columns are gone.
                Dim sql As String = "-- kind
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.kind') AND name = 'fexported@idbranch')
    ALTER TABLE kind DROP COLUMN fexported@idbranch;

-- main
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.main') AND name = 'fexported@idbranch')
    ALTER TABLE main DROP COLUMN fexported@idbranch;

-- maincolor
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.maincolor') AND name = 'fexported@idbranch')
    ALTER TABLE maincolor DROP COLUMN fexported@idbranch;

-- mainsize
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.mainsize') AND name = 'fexported@idbranch')
    ALTER TABLE mainsize DROP COLUMN fexported@idbranch;

-- mainfarz
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.mainfarz') AND name = 'fexported@idbranch')
    ALTER TABLE mainfarz DROP COLUMN fexported@idbranch;

-- mainunits
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.mainunits') AND name = 'fexported@idbranch')
    ALTER TABLE mainunits DROP COLUMN fexported@idbranch;

-- maindet
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.maindet') AND name = 'fexported@idbranch')
    ALTER TABLE maindet DROP COLUMN fexported@idbranch;

-- extracode
IF EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.extracode') AND name = 'fexported@idbranch')
    ALTER TABLE extracode DROP COLUMN fexported@idbranch;
"
                ' @idbranch is plain text in the column name rather than a SQL parameter, so
                ' branch 5 targets the column fexported5 in each table.
                sql = sql.Replace("@idbranch", Gidbranch)
                Dim cmd As New SqlCommand(sql, consvr)
                cmd.CommandTimeout = 300
                ' Text such as "600" gives a 600 second timeout, while empty or non-numeric text
                ' keeps 300.
                If IsNumeric(txttimeoutsendrecv.Text) Then cmd.CommandTimeout = txttimeoutsendrecv.Text
                consvr.Open()
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            ' Writing the error here makes the box non-empty, which suppresses the completion
            ' message below.
            txtmsgrecv.Text = ex.Message & " " & ex.Source
        End Try

        ' The box is cleared before the drop, so the completion message appears only when no
        ' error text was written.
        If txtmsgrecv.Text = "" Then txtmsgrecv.Text = "تمت عملية " & btndelexportedfldinsanf.Text

    End Sub

    Private Sub btnlastinvoinserver_Click(sender As Object, e As EventArgs) Handles btnlastinvoinserver.Click

        Try

            If GchkremoveIDENTITY_INSERT = False Then
                txtmsgrecv.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
                Exit Sub
            End If

            Using consvr = New SqlConnection(remotecomp)

                Dim sql As String = "
select top 1 idno_s,fdate from invo_s where idbranch=@idbranch and idprogramitems=@idprogramitems 
order by fdate desc
"
                ' The values become literals in the query text, so branch 5 produces idbranch=5.
                sql = sql.Replace("@idbranch", Gidbranch)
                sql = sql.Replace("@idprogramitems", Gidprogramitems)
                Dim cmd As New SqlCommand(sql, consvr)
                cmd.CommandTimeout = 300

                If IsNumeric(txttimeoutsendrecv.Text) Then cmd.CommandTimeout = txttimeoutsendrecv.Text

                Dim r As SqlDataReader
                consvr.Open()
                r = cmd.ExecuteReader()

                ' With no matching invoice, txtmsgsend is left empty.
                txtmsgsend.Text = ""
                ' TOP 1 with ORDER BY fdate DESC returns at most one row, the one with the latest
                ' date.
                If r.HasRows Then
                    r.Read()
                    txtmsgsend.Text = btnlastinvoinserver.Text & " " & r("idno_s") & " " & r("fdate")
                End If

            End Using

        Catch ex As Exception
            ' Unlike the other handler, errors here go to txtmsgsend and replace the text cleared
            ' above.
            txtmsgsend.Text = ex.Message & " " & ex.Source
        End Try

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose call, and Finally still runs the
            ' base Dispose if that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
