Public Class ReceiveTests
    Implements IDisposable
    Private ReadOnly h As New Harness()
    Private Const Branch = Harness.Branch, Head = Harness.Head

    Public Sub New()
        For Each table In {"kind", "main", "maincolor", "mainsize", "mainfarz", "maindet", "mainunits", "extracode"}
            Harness.Exec(Head, "ALTER TABLE " & table & " ADD COLUMN IF NOT EXISTS fexported2 bit NULL")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    <Fact>
    Public Sub ReceiveBringsTheNewItemRowsOnceAndMarksThem()
        Harness.Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks'), (11, 'food')")
        Harness.Exec(Head, "INSERT INTO main (idname, idkind, fname) VALUES (100, 10, 'tea'), (101, 11, 'rice')")
        Dim form = h.Start()
        Harness.Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("10,11", Harness.Ids(Branch, "kind", "idkind"))
        Assert.Equal("100,101", Harness.Ids(Branch, "main", "idname"))
        Assert.Equal("10,11", Harness.Ids(Head, "kind", "idkind", "fexported2=1"))
        Assert.Equal("100,101", Harness.Ids(Head, "main", "idname", "fexported2=1"))
        Harness.Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("100,101", Harness.Ids(Branch, "main", "idname"))
    End Sub

    <Fact>
    Public Sub AutoReceiveRunsOnTheTimerAndStopsWhenUnticked()
        Harness.Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks')")
        Dim form = h.Start()
        form.Timerrecv.Interval = 100
        Harness.Tick(form.chkautorcv, True)
        Dim until = DateTime.Now.AddSeconds(20)
        While form.txtmsgrecv.Text <> form.btnrecv.Text AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        Assert.Equal("10", Harness.Ids(Branch, "kind", "idkind"))
        Harness.Tick(form.chkautorcv, False)
        Assert.False(form.Timerrecv.Enabled)
    End Sub

    <Fact>
    Public Sub UpdatesOfNamesAndOptionsFollowTheirBoxes()
        For Each db In {Branch, Head}
            Dim word = If(db = Branch, "old", "new")
            Harness.Exec(db, "INSERT INTO kind (idkind, fkind) VALUES (10, @w)", "@w", word)
            Harness.Exec(db, "INSERT INTO main (idname, idkind, fname) VALUES (100, 10, @w)", "@w", word)
            Harness.Exec(db, "INSERT INTO maindet (iddet, idfarz, fmodel) VALUES (5, 1, @w)", "@w", word)
            Harness.Exec(db, "INSERT INTO mainunits (id, iddet, funit) VALUES (1, 5, @w)", "@w", word)
        Next
        Harness.Exec(Head, "UPDATE kind, main, maindet, mainunits SET kind.fexported2=1, main.fexported2=1, maindet.fexported2=1, mainunits.fexported2=1")
        Harness.Exec(Branch, "INSERT INTO extracode (id, fcodeunit) VALUES (1, 'kept'), (2, 'gone')")
        Harness.Exec(Head, "INSERT INTO extracode (id, iddet, fcodeunit, fexported2) VALUES (7, 5, 'kept', 1)")
        Dim form = h.Start()
        Harness.Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal({"new", "old", "old", "new"}, {Harness.Scalar(Branch, "SELECT fkind FROM kind"), Harness.Scalar(Branch, "SELECT fname FROM main"),
                                                    Harness.Scalar(Branch, "SELECT fmodel FROM maindet"), Harness.Scalar(Branch, "SELECT funit FROM mainunits")})
        Assert.Equal("7", Harness.Ids(Branch, "extracode", "id"))
        form.chkrecvupdatemain.Checked = True
        form.chkrecvmaindet.Checked = True
        Harness.Click(form.btnrecv)
        Assert.Equal({"new", "new"}, {Harness.Scalar(Branch, "SELECT fname FROM main"), Harness.Scalar(Branch, "SELECT fmodel FROM maindet")})
    End Sub

    <Fact>
    Public Sub RowsTheBranchHasAlreadyAreMarkedSoTheNextClickCompletes()
        Harness.Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (20, 'a'), (21, 'b'), (22, 'c')")
        Harness.Exec(Branch, "INSERT INTO kind (idkind, fkind) VALUES (20, 'a')")
        Dim form = h.Start()
        Harness.Click(form.btnrecv)
        Assert.StartsWith(" لصيانة ومطابقة القاعدة كرر النقر", form.txtmsgrecv.Text)
        Assert.Contains("Cannot insert duplicate key in object 'dbo.kind'", form.txtmsgrecv.Text)
        Assert.Equal("20", Harness.Ids(Head, "kind", "idkind", "fexported2=1"))
        Harness.Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("20,21,22", Harness.Ids(Branch, "kind", "idkind"))
    End Sub

    <Fact>
    Public Sub ReceiveBringsGroupsStoresEntriesAndOtherBranchesTransfers()
        Harness.Exec(Head, "INSERT INTO costgroup (idcostgroup, fcostgrouparb) VALUES (1, 'rent')")
        Harness.Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'new'), (1, 3, 1, 'theirs')")
        Harness.Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old')")
        Harness.Exec(Head, "INSERT INTO accked (idprogramitems, idbranch, idaccked) VALUES (1, 2, 5)")
        Harness.Exec(Head, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 6), (1, 2, 8)")
        Harness.Exec(Head, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 60, 6)")
        Harness.Exec(Branch, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 5), (1, 2, 7)")
        Harness.Exec(Branch, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 50, 5)")
        Dim form = h.Start()
        form.chkupdaterecv.Checked = True
        Harness.Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("1", Harness.Ids(Branch, "costgroup", "idcostgroup"))
        Assert.Equal("2,3", Harness.Ids(Branch, "stor", "idbranch"))
        Assert.Equal("new", Harness.Scalar(Branch, "SELECT fstor FROM stor WHERE idbranch=2"))
        Assert.Equal("5", Harness.Ids(Branch, "accked", "idaccked"))
        Assert.Equal("6", Harness.Ids(Branch, "invo_transstorbranch", "idno_s", "idbranch=3"))
        Assert.Equal("7", Harness.Ids(Branch, "invo_transstorbranch", "idno_s", "idbranch=2"))
        Assert.Equal("60", Harness.Ids(Branch, "transstorbranch", "idtransstorbranch"))
    End Sub
End Class
