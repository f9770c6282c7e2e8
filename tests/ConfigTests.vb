Public Class ConfigTests
    Implements IDisposable
    Private ReadOnly h As New Harness()
    Private Const Branch = Harness.Branch, Head = Harness.Head

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    <Fact>
    Public Sub BranchSetupAndUsersAreUpdatedAndCompletedFromTheHeadOffice()
        Harness.Exec(Head, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'new'), (3, 'third')")
        Harness.Exec(Branch, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'old')")
        Harness.Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'new'), (1, 2, 2, 'second')")
        Harness.Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old')")
        Harness.Exec(Head, "INSERT INTO sec (idprogramitems, idbranch, iduser, fuser) VALUES (1, 2, 1, 'boss'), (1, 2, 2, 'clerk')")
        Harness.Exec(Branch, "INSERT INTO sec (idprogramitems, idbranch, iduser, fuser) VALUES (1, 2, 1, 'old')")
        Harness.Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks')")
        Harness.Menus(Head, "mnukindperson")
        Harness.Menus(Branch, "mnudefstor")
        Harness.Exec(Branch, "INSERT INTO kindperson (idprogramitems, idbranch, idkindperson, fkindperson, fexported) VALUES (1, 2, 9, 'client', 0)")
        Dim form = h.Start()
        Harness.Click(form.btnrecvconfig)
        Assert.Equal(form.btnrecvconfig.Text, form.txtmsg.Text)
        Assert.Equal({"new", "third"}, Harness.Rows(Branch, "SELECT fbranch FROM branchmain ORDER BY idbranch").Select(Function(r) r(0)))
        Assert.Equal({"new", "second"}, Harness.Rows(Branch, "SELECT fstor FROM stor ORDER BY idstor").Select(Function(r) r(0)))
        Assert.Equal({"boss", "clerk"}, Harness.Rows(Branch, "SELECT fuser FROM sec ORDER BY iduser").Select(Function(r) r(0)))
        Assert.Equal("mnukindperson", Harness.Scalar(Branch, "SELECT GROUP_CONCAT(mnuname) FROM secmnu"))
        Assert.Equal("10", Harness.Ids(Branch, "kind", "idkind"))
        Harness.Click(form.btnsend)
        Assert.Equal("9", Harness.Ids(Head, "kindperson", "idkindperson"))
    End Sub

    <Fact>
    Public Sub NeitherPartTickedReceivesNothing()
        Harness.Exec(Head, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'new')")
        Dim form = h.Start()
        form.chkrcvdatebranch.Checked = False
        form.chk_recv_users.Checked = False
        Harness.Click(form.btnrecvconfig)
        Assert.Equal("", form.txtmsg.Text)
        Assert.Equal("", Harness.Ids(Branch, "branchmain", "idbranch"))
    End Sub
End Class
