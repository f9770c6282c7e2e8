Public Class SendTests
    Implements IDisposable
    Private ReadOnly h As New Harness()
    Private Const Branch = Harness.Branch, Head = Harness.Head

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    ''' <summary>Branch 2's own rows: two stores, a person, an invoice with two lines.</summary>
    Private Shared Sub BranchRows()
        Harness.Menus(Branch, "mnudefstor", "mnusadr")
        Harness.Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor, fexported) VALUES (1, 2, 1, 'main', 0), (1, 2, 2, 'back', 0)")
        Harness.Exec(Branch, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 7, 'ali', 0)")
        Harness.Exec(Branch, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s, fdate, fnew, fexported) VALUES (1, 2, 1, @d, 1, 0)", "@d", New DateTime(2026, 12, 1))
        Harness.Exec(Branch, "INSERT INTO sadr (idprogramitems, idbranch, idsadr, idno_s, fquntity, fexported) VALUES (1, 2, 1, 1, 2, 0), (1, 2, 2, 1, 5, 0)")
    End Sub

    <Fact>
    Public Sub SendCopiesTheUnsentRowsOnceAndMarksThem()
        BranchRows()
        Dim form = h.Start()
        Harness.Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("1,2", Harness.Ids(Head, "stor", "idstor"))
        Assert.Equal("7", Harness.Ids(Head, "person", "idperson"))
        Assert.Equal("1", Harness.Ids(Head, "invo_s", "idno_s"))
        Assert.Equal("1,2", Harness.Ids(Head, "sadr", "idsadr", "idno_s=1"))
        Assert.Equal("1,2", Harness.Ids(Branch, "stor", "idstor", "fexported=1"))
        Assert.Equal("1,2", Harness.Ids(Branch, "sadr", "idsadr", "fexported=1"))
        Assert.Equal("7", Harness.Ids(Branch, "person", "idperson", "fglobal=1"))
        Harness.Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal(2L, Harness.Scalar(Head, "SELECT COUNT(*) FROM sadr"))
        Assert.Equal(2L, Harness.Scalar(Head, "SELECT COUNT(*) FROM stor"))
    End Sub

    <Fact>
    Public Sub SaleOnlySendsPersonsAndSalesAlone()
        BranchRows()
        Dim form = h.Start()
        form.chksaleonly.Checked = True
        Harness.Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("7", Harness.Ids(Head, "person", "idperson"))
        Assert.Equal("1,2", Harness.Ids(Head, "sadr", "idsadr"))
        Assert.Equal("", Harness.Ids(Head, "stor", "idstor"))
    End Sub

    <Fact>
    Public Sub SendAllFirstClearsTheBranchRowsOnTheHeadOffice()
        BranchRows()
        Harness.Exec(Branch, "UPDATE invo_s SET fexported=1")
        Harness.Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s) VALUES (1, 2, 99), (1, 3, 99)")
        Harness.Exec(Head, "INSERT INTO sadr (idprogramitems, idbranch, idsadr, idno_s) VALUES (1, 2, 50, 99)")
        Dim form = h.Start()
        form.optallsend.Checked = True
        Harness.Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("1", Harness.Ids(Head, "invo_s", "idno_s", "idbranch=2"))
        Assert.Equal("99", Harness.Ids(Head, "invo_s", "idno_s", "idbranch=3"))
        Assert.Equal("1,2", Harness.Ids(Head, "sadr", "idsadr"))
    End Sub

    <Fact>
    Public Sub AFailedCopyShowsTheErrorAndLeavesItsRowsUnsent()
        BranchRows()
        Harness.Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s) VALUES (1, 2, 1)")
        Dim form = h.Start()
        Harness.Click(form.btnsend)
        Assert.Contains("Violation of PRIMARY KEY constraint", form.txtmsgsend.Text)
        Assert.Equal("", Harness.Ids(Branch, "invo_s", "idno_s", "fexported=1"))
        Assert.Equal("", Harness.Ids(Head, "sadr", "idsadr"))
    End Sub

    <Fact>
    Public Sub UpdateSendRewritesTheHeadOfficeRowsOfThisBranch()
        BranchRows()
        Harness.Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old'), (1, 3, 1, 'other')")
        Harness.Exec(Head, "INSERT INTO branch (id, idprogramitems, idbranch) VALUES (1, 1, 2)")
        Harness.Exec(Branch, "INSERT INTO branch (id, idprogramitems, idbranch, fdatefrom) VALUES (1, 1, 2, @d)", "@d", New DateTime(2026, 1, 1))
        Dim form = h.Start()
        form.chkupdatesend.Checked = True
        form.chksenddatebranch.Checked = True
        Harness.Click(form.btnsend)
        Assert.Equal("main", Harness.Scalar(Head, "SELECT fstor FROM stor WHERE idbranch=2 AND idstor=1"))
        Assert.Equal("other", Harness.Scalar(Head, "SELECT fstor FROM stor WHERE idbranch=3"))
        Assert.Equal(New DateTime(2026, 1, 1), Harness.Scalar(Head, "SELECT fdatefrom FROM branch"))
    End Sub

    <Fact>
    Public Sub AutoSendRunsOnTheTimerUntilUnticked()
        BranchRows()
        Dim form = h.Start()
        form.Timersend.Interval = 100
        Harness.Tick(form.chkautosend, True)
        Assert.True(form.Timersend.Enabled)
        Dim until = DateTime.Now.AddSeconds(20)
        While form.txtmsgsend.Text <> form.btnsend.Text AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        Assert.Equal("1", Harness.Ids(Head, "invo_s", "idno_s"))
        form.chkautosend.Checked = False
        until = DateTime.Now.AddSeconds(2)
        While DateTime.Now < until : Application.DoEvents() : End While
        Assert.False(form.Timersend.Enabled)
    End Sub
End Class
