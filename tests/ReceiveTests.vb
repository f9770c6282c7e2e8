''' <summary>
''' Exercises the receive button, which copies head-office rows into the branch database and sets
''' fexported2 to 1 on each head-office row it has handled. Each test seeds one or both databases
''' with Exec, starts the form, clicks or ticks its controls, then reads rows back with Ids and
''' Scalar. A run that finishes without error leaves the receive message box holding the button's
''' own caption, and most tests check for that. The tests cover the item tables, receiving on the
''' timer, option boxes that decide whether existing rows are overwritten, recovery after a
''' duplicate key, the store and transfer tables, and a transfer copy that fails.
''' </summary>
Public Class ReceiveTests
    Inherits Harness

    ''' <summary>
    ''' xUnit builds a fresh instance for every test, so this runs before each one. IF NOT EXISTS
    ''' keeps the ALTER from failing once the head-office table already has the fexported2 flag that
    ''' receive reads and writes.
    ''' </summary>
    Public Sub New()
        For Each table In {"kind", "main", "maincolor", "mainsize", "mainfarz", "maindet", "mainunits", "extracode"}
            Exec(Head, "ALTER TABLE " & table & " ADD COLUMN IF NOT EXISTS fexported2 bit NULL")
        Next
    End Sub

    <Fact>
    Public Sub ReceiveBringsTheNewItemRowsOnceAndMarksThem()
        Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks'), (11, 'food')")
        Exec(Head, "INSERT INTO main (idname, idkind, fname) VALUES (100, 10, 'tea'), (101, 11, 'rice')")
        Dim form = Start()
        Click(form.btnrecv)
        ' An error would replace the caption with its own text, so equality with the caption is
        ' the sign of a clean run.
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("10,11", Ids(Branch, "kind", "idkind"))
        Assert.Equal("100,101", Ids(Branch, "main", "idname"))
        ' Both kinds and both items are now flagged on the head office, which is what keeps them
        ' from being copied again.
        Assert.Equal("10,11", Ids(Head, "kind", "idkind", "fexported2=1"))
        Assert.Equal("100,101", Ids(Head, "main", "idname", "fexported2=1"))
        ' A second click must also finish cleanly and leave only rows 100 and 101 on the branch,
        ' so flagged rows are not copied twice.
        Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("100,101", Ids(Branch, "main", "idname"))
    End Sub

    <Fact>
    Public Sub AutoReceiveRunsOnTheTimerAndStopsWhenUnticked()
        Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks')")
        Dim form = Start()
        ' Shortened so the timer fires well inside the wait below.
        form.Timerrecv.Interval = 100
        Tick(form.chkautorcv, True)
        WaitUntil(Function() form.txtmsgrecv.Text = form.btnrecv.Text, 20)
        Assert.Equal("10", Ids(Branch, "kind", "idkind"))
        ' Clearing the box through Tick must switch the timer off again.
        Tick(form.chkautorcv, False)
        Assert.False(form.Timerrecv.Enabled)
    End Sub

    <Fact>
    Public Sub UpdatesOfNamesAndOptionsFollowTheirBoxes()
        ' Both databases get the same ids but different text ("old" on the branch, "new" on the
        ' head office), so the text the branch ends with shows whether receive overwrote that row.
        For Each db In {Branch, Head}
            Dim word = If(db = Branch, "old", "new")
            Exec(db, "INSERT INTO kind (idkind, fkind) VALUES (10, @w)", "@w", word)
            Exec(db, "INSERT INTO main (idname, idkind, fname) VALUES (100, 10, @w)", "@w", word)
            Exec(db, "INSERT INTO maindet (iddet, idfarz, fmodel) VALUES (5, 1, @w)", "@w", word)
            Exec(db, "INSERT INTO mainunits (id, iddet, funit) VALUES (1, 5, @w)", "@w", word)
        Next
        ' Every head row is flagged, so nothing is inserted and only the update path can change
        ' branch rows.
        Exec(Head, "UPDATE kind, main, maindet, mainunits SET kind.fexported2=1, main.fexported2=1, maindet.fexported2=1, mainunits.fexported2=1")
        ' The branch's own extracode rows 1 and 2 must not survive: after receive the branch holds
        ' only head row 7.
        Exec(Branch, "INSERT INTO extracode (id, fcodeunit) VALUES (1, 'kept'), (2, 'gone')")
        Exec(Head, "INSERT INTO extracode (id, iddet, fcodeunit, fexported2) VALUES (7, 5, 'kept', 1)")
        Dim form = Start()
        Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        ' kind and mainunits are rewritten on every receive, while main and maindet keep their
        ' branch text until their option boxes are ticked.
        Assert.Equal({"new", "old", "old", "new"}, {Scalar(Branch, "SELECT fkind FROM kind"), Scalar(Branch, "SELECT fname FROM main"),
                                                    Scalar(Branch, "SELECT fmodel FROM maindet"), Scalar(Branch, "SELECT funit FROM mainunits")})
        Assert.Equal("7", Ids(Branch, "extracode", "id"))
        ' With both boxes ticked, a second receive overwrites main and maindet as well.
        form.chkrecvupdatemain.Checked = True
        form.chkrecvmaindet.Checked = True
        Click(form.btnrecv)
        Assert.Equal({"new", "new"}, {Scalar(Branch, "SELECT fname FROM main"), Scalar(Branch, "SELECT fmodel FROM maindet")})
    End Sub

    <Fact>
    Public Sub RowsTheBranchHasAlreadyAreMarkedSoTheNextClickCompletes()
        ' Head-office kinds 20, 21 and 22 are unflagged, but the branch already holds 20, so the
        ' first insert meets a duplicate key.
        Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (20, 'a'), (21, 'b'), (22, 'c')")
        Exec(Branch, "INSERT INTO kind (idkind, fkind) VALUES (20, 'a')")
        Dim form = Start()
        Click(form.btnrecv)
        ' The message starts with the fixed prefix and ends with the server's duplicate-key text.
        Assert.StartsWith(" لصيانة ومطابقة القاعدة كرر النقر", form.txtmsgrecv.Text)
        Assert.Contains("Cannot insert duplicate key in object 'dbo.kind'", form.txtmsgrecv.Text)
        ' Only 20, the row the branch already has, is flagged, so the next click skips it and
        ' inserts just 21 and 22.
        Assert.Equal("20", Ids(Head, "kind", "idkind", "fexported2=1"))
        Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("20,21,22", Ids(Branch, "kind", "idkind"))
    End Sub

    <Fact>
    Public Sub ReceiveBringsGroupsStoresEntriesAndOtherBranchesTransfers()
        Exec(Head, "INSERT INTO costgroup (idcostgroup, fcostgrouparb) VALUES (1, 'rent')")
        ' Store rows for branch 2 (this branch) and branch 3. The branch already has its own store
        ' 1 as "old", which receive should overwrite because chkupdaterecv is ticked.
        Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'new'), (1, 3, 1, 'theirs')")
        Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old')")
        Exec(Head, "INSERT INTO accked (idprogramitems, idbranch, idaccked) VALUES (1, 2, 5)")
        ' Transfer invoices exist for both branches on both sides: head 6 (branch 3) and 8 (branch
        ' 2), branch 5 (branch 3) and 7 (branch 2).
        Exec(Head, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 6), (1, 2, 8)")
        Exec(Head, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 60, 6)")
        Exec(Branch, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 5), (1, 2, 7)")
        Exec(Branch, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 50, 5)")
        Dim form = Start()
        form.chkupdaterecv.Checked = True
        Click(form.btnrecv)
        Assert.Equal(form.btnrecv.Text, form.txtmsgrecv.Text)
        Assert.Equal("1", Ids(Branch, "costgroup", "idcostgroup"))
        Assert.Equal("2,3", Ids(Branch, "stor", "idbranch"))
        Assert.Equal("new", Scalar(Branch, "SELECT fstor FROM stor WHERE idbranch=2"))
        Assert.Equal("5", Ids(Branch, "accked", "idaccked"))
        ' Branch 3's transfers are replaced (5 becomes 6), while this branch's own transfer 7
        ' stays and head's 8 is not brought.
        Assert.Equal("6", Ids(Branch, "invo_transstorbranch", "idno_s", "idbranch=3"))
        Assert.Equal("7", Ids(Branch, "invo_transstorbranch", "idno_s", "idbranch=2"))
        Assert.Equal("60", Ids(Branch, "transstorbranch", "idtransstorbranch"))
    End Sub

    <Fact>
    Public Sub AFailedTransferReceiveIsShownAndKeepsTheOldTransfers()
        Exec(Head, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 6)")
        Exec(Head, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 60, 6)")
        Exec(Branch, "INSERT INTO invo_transstorbranch (idprogramitems, idbranch, idno_s) VALUES (1, 3, 5)")
        Exec(Branch, "INSERT INTO transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s) VALUES (1, 3, 60, 6)")
        Dim form = Start()
        Click(form.btnrecv)
        ' The error reaches the receive box behind the "sub recv" prefix.
        Assert.Contains("sub recv Violation of PRIMARY KEY constraint 'PK_transstorbranch'", form.txtmsgrecv.Text)
        ' After the failure the branch still has transfer invoice 5.
        Assert.Equal("5", Ids(Branch, "invo_transstorbranch", "idno_s"))
    End Sub
End Class
