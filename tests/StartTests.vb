Public Class StartTests
    Implements IDisposable
    Private ReadOnly h As New Harness()

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    <Fact>
    Public Sub UnreachableServerShowsTheErrorInTheReceiveBox()
        h.WriteSetting("importexport", "127.0.0.2" & vbLf & Harness.Head & vbLf)
        Dim form = h.Start()
        Assert.Equal({"2", "1", "1"}, {form.idbranch.Text, form.idprogramitems.Text, form.iduser.Text})
        Assert.Equal("خطأ فى الاتصال بالسيرفر", form.txtmsgrecv.Text)
    End Sub

    <Fact>
    Public Sub StartLinksBothWaysAndPreparesTheHeadOffice()
        For Each id In {1, 2, 61, 67, 103}
            Harness.Exec(Harness.Head, "INSERT INTO kind (idkind, fkind) VALUES (@id, 'k')", "@id", id)
        Next
        Dim form = h.Start()
        Assert.Equal("", form.txtmsgrecv.Text & form.txtmsgsend.Text)
        Assert.Equal("1,61,103", Harness.Ids(Harness.Head, "kind", "idkind", "fexported2=1"))
        Assert.Equal(8L, Harness.Scalar(Harness.Head, "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=@db AND column_name='fexported2'", "@db", Harness.Head))
        Using connection As New Data.SqlClient.SqlConnection("server=127.0.0.1;User ID=sa;Password=x")
            connection.Open()
            Dim names As New List(Of String)
            Using reader = New Data.SqlClient.SqlCommand("select name from sys.servers order by name", connection).ExecuteReader()
                While reader.Read() : names.Add(reader.GetString(0)) : End While
            End Using
            Assert.Equal({"linkedbtnrecv", "linkedbtnsend"}, names)
        End Using
    End Sub

    <Fact>
    Public Sub AutoReceiveRebuildsExtracodeFromTheRowsSentToThisBranch()
        h.WriteSetting("optautosendtoserver", "a" & vbLf & "0" & vbLf & "b" & vbLf & "0" & vbLf & "c" & vbLf & "1" & vbLf)
        Harness.Exec(Harness.Branch, "INSERT INTO extracode (id, fcodeunit) VALUES (9, 'old')")
        Harness.Exec(Harness.Head, "ALTER TABLE extracode ADD COLUMN IF NOT EXISTS fexported2 bit NULL")
        Harness.Exec(Harness.Head, "INSERT INTO extracode (id, fcodeunit, fexported2) VALUES (1, 'a', 1), (2, 'b', 0), (3, 'c', 1)")
        h.Start()
        Assert.Equal("1,3", Harness.Ids(Harness.Branch, "extracode", "id"))
    End Sub
End Class
