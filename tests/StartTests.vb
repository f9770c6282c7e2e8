''' <summary>
''' Checks what starting the form does before any click: reading the connection settings, reporting
''' an unreachable server, flagging head-office kinds, adding the fexported2 columns, creating two
''' linked servers, and receiving extracode on start when the options file asks for it.
''' </summary>
Public Class StartTests
    Inherits Harness

    <Fact>
    Public Sub UnreachableServerShowsTheErrorInTheReceiveBox()
        ' The settings file names a server address that does not answer, plus the head database.
        WriteSetting("importexport", "127.0.0.2" & vbLf & Head & vbLf)
        Dim form = Start()
        ' The three ids are still filled in when the server cannot be reached.
        Assert.Equal({"2", "1", "1"}, {form.idbranch.Text, form.idprogramitems.Text, form.iduser.Text})
        Assert.Equal("خطأ فى الاتصال بالسيرفر", form.txtmsgrecv.Text)
    End Sub

    <Fact>
    Public Sub StartLinksBothWaysAndPreparesTheHeadOffice()
        ' Of these five kinds, starting flags 1, 61 and 103 and leaves 2 and 67 unflagged.
        For Each id In {1, 2, 61, 67, 103}
            Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (@id, 'k')", "@id", id)
        Next
        Dim form = Start()
        Assert.Equal("", form.txtmsgrecv.Text & form.txtmsgsend.Text)
        Assert.Equal("1,61,103", Ids(Head, "kind", "idkind", "fexported2=1"))
        ' Eight is the number of item tables that ReceiveTests alters.
        Assert.Equal(8L, Scalar(Head, "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=@db AND column_name='fexported2'", "@db", Head))
        ' Reads sys.servers to check that start registered exactly two linked servers, named after
        ' the receive and send buttons, both on the same data source.
        Using connection As New Data.SqlClient.SqlConnection("server=127.0.0.1;User ID=sa;Password=x")
            connection.Open()
            Dim names As New List(Of String)
            Using reader = New Data.SqlClient.SqlCommand("select name, data_source from sys.servers order by name", connection).ExecuteReader()
                While reader.Read() : names.Add(reader.GetString(0) & " " & reader.GetString(1)) : End While
            End Using
            Assert.Equal({"linkedbtnrecv 127.0.0.1\SQLMOHSEN", "linkedbtnsend 127.0.0.1\SQLMOHSEN"}, names)
        End Using
    End Sub

    <Fact>
    Public Sub AutoReceiveRebuildsExtracodeFromTheRowsSentToThisBranch()
        ' Three caption and value pairs; only the third is set to 1.
        WriteSetting("optautosendtoserver", "a" & vbLf & "0" & vbLf & "b" & vbLf & "0" & vbLf & "c" & vbLf & "1" & vbLf)
        Exec(Branch, "INSERT INTO extracode (id, fcodeunit) VALUES (9, 'old')")
        Exec(Head, "ALTER TABLE extracode ADD COLUMN IF NOT EXISTS fexported2 bit NULL")
        ' Head rows 1 and 3 are flagged and 2 is not, so the branch should end with 1 and 3 and
        ' lose its own row 9.
        Exec(Head, "INSERT INTO extracode (id, fcodeunit, fexported2) VALUES (1, 'a', 1), (2, 'b', 0), (3, 'c', 1)")
        Start()
        Assert.Equal("1,3", Ids(Branch, "extracode", "id"))
    End Sub
End Class
