''' <summary>
''' Tests the receive-configuration button against the branch and head office databases, whose rows
''' the harness deletes before each test. Each test seeds rows on one or both sides with Exec and
''' Menus, starts Form1, clicks, then reads the databases back. The cases are a full receive, where
''' head office rows replace and extend the branch's and branch-only rows survive, a users receive
''' that fails on the server, and a click with both parts unticked.
''' </summary>
Public Class ConfigTests
    Inherits Harness

    <Fact>
    Public Sub BranchSetupAndUsersAreUpdatedAndCompletedFromTheHeadOffice()
        Exec(Head, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'new'), (3, 'third')")
        Exec(Branch, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'old')")
        Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'new'), (1, 2, 2, 'second')")
        Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old')")
        Exec(Head, "INSERT INTO sec (idprogramitems, idbranch, iduser, fuser) VALUES (1, 2, 1, 'boss'), (1, 2, 2, 'clerk')")
        Exec(Branch, "INSERT INTO sec (idprogramitems, idbranch, iduser, fuser) VALUES (1, 2, 1, 'old')")
        Exec(Head, "INSERT INTO kind (idkind, fkind) VALUES (10, 'drinks')")
        Menus(Head, "mnukindperson")
        Menus(Branch, "mnudefstor")
        Exec(Branch, "INSERT INTO secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) VALUES (2, 2, 1, 'other program', 1), (1, 2, 9, 'local user', 1)")
        Exec(Branch, "INSERT INTO kindperson (idprogramitems, idbranch, idkindperson, fkindperson, fexported) VALUES (1, 2, 9, 'client', 0)")
        Dim form = Start()
        Click(form.btnrecvconfig)
        ' On success the message box shows the button's own text.
        Assert.Equal(form.btnrecvconfig.Text, form.txtmsg.Text)
        Assert.Equal({"new", "third"}, Rows(Branch, "SELECT fbranch FROM branchmain ORDER BY idbranch").Select(Function(r) r(0)))
        Assert.Equal({"new", "second"}, Rows(Branch, "SELECT fstor FROM stor ORDER BY idstor").Select(Function(r) r(0)))
        Assert.Equal({"boss", "clerk"}, Rows(Branch, "SELECT fuser FROM sec ORDER BY iduser").Select(Function(r) r(0)))
        Assert.Equal("local user,mnukindperson,other program", Scalar(Branch, "SELECT GROUP_CONCAT(mnuname ORDER BY mnuname) FROM secmnu"))
        Assert.Equal("10", Ids(Branch, "kind", "idkind"))
        Click(form.btnsend)
        Assert.Equal("9", Ids(Head, "kindperson", "idkindperson"))
    End Sub

    <Fact>
    Public Sub AFailedUsersReceiveLeavesTheBranchUsersAsTheyWere()
        Exec(Head, "INSERT INTO sec (idprogramitems, idbranch, iduser, fuser) VALUES (1, 2, 1, 'boss')")
        Menus(Head, "mnukindperson")
        Menus(Branch, "mnudefstor")
        ' Without this table the users part fails on the head office. Only rows are cleared
        ' between tests, so the finally block must rename it back.
        Exec(Head, "RENAME TABLE bankuser TO bankuser_away")
        Try
            Dim form = Start()
            ' Unticking the branch part leaves the users part as the only work.
            form.chkrcvdatebranch.Checked = False
            Click(form.btnrecvconfig)
            Assert.Contains("Invalid object name 'bankuser'", form.txtmsg.Text)
            ' The branch's menus still hold only their seeded row, so nothing of the failed
            ' receive was kept.
            Assert.Equal("mnudefstor", Scalar(Branch, "SELECT GROUP_CONCAT(mnuname) FROM secmnu"))
        Finally
            Exec(Head, "RENAME TABLE bankuser_away TO bankuser")
        End Try
    End Sub

    <Fact>
    Public Sub NeitherPartTickedReceivesNothing()
        Exec(Head, "INSERT INTO branchmain (idbranch, fbranch) VALUES (2, 'new')")
        Dim form = Start()
        form.chkrcvdatebranch.Checked = False
        form.chk_recv_users.Checked = False
        Click(form.btnrecvconfig)
        Assert.Equal("", form.txtmsg.Text)
        ' Branch rows stay empty although the head office has one ready.
        Assert.Equal("", Ids(Branch, "branchmain", "idbranch"))
    End Sub
End Class
