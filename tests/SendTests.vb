''' <summary>
''' Exercises the send button, which copies a branch's unsent rows to the head office and then marks
''' them on the branch: most tables through fexported, persons through fglobal. BranchRows seeds one
''' shared set of rows for branch 2. Each test starts the form, sets option boxes and clicks. A
''' clean run leaves the send message box holding the button's caption. The tests cover repeat
''' sends, the sale-only option, menu gating of sales, send-all clearing this branch's head-office
''' rows first, a failed copy, the update option and the timer.
''' </summary>
Public Class SendTests
    Inherits Harness

    ''' <summary>Branch 2's own rows: two stores, a person, an invoice with two lines.</summary>
    Private Shared Sub BranchRows()
        ' Registers both menus on the branch; SalesWaitForTheirOwnMenu later removes mnusadr to
        ' show that sales are sent only while their menu is present.
        Menus(Branch, "mnudefstor", "mnusadr")
        Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor, fexported) VALUES (1, 2, 1, 'main', 0), (1, 2, 2, 'back', 0)")
        Exec(Branch, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 7, 'ali', 0)")
        Exec(Branch, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s, fdate, fnew, fexported) VALUES (1, 2, 1, @d, 1, 0)", "@d", New DateTime(2026, 12, 1))
        ' Two sale lines, both belonging to invoice 1 above.
        Exec(Branch, "INSERT INTO sadr (idprogramitems, idbranch, idsadr, idno_s, fquntity, fexported) VALUES (1, 2, 1, 1, 2, 0), (1, 2, 2, 1, 5, 0)")
    End Sub

    <Fact>
    Public Sub SendCopiesTheUnsentRowsOnceAndMarksThem()
        BranchRows()
        Dim form = Start()
        Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("1,2", Ids(Head, "stor", "idstor"))
        Assert.Equal("7", Ids(Head, "person", "idperson"))
        Assert.Equal("1", Ids(Head, "invo_s", "idno_s"))
        Assert.Equal("1,2", Ids(Head, "sadr", "idsadr", "idno_s=1"))
        Assert.Equal("1,2", Ids(Branch, "stor", "idstor", "fexported=1"))
        Assert.Equal("1,2", Ids(Branch, "sadr", "idsadr", "fexported=1"))
        ' Persons are marked sent through fglobal rather than fexported.
        Assert.Equal("7", Ids(Branch, "person", "idperson", "fglobal=1"))
        ' The rows are now marked, so a second send adds nothing and both head counts stay at 2.
        Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal(2L, Scalar(Head, "SELECT COUNT(*) FROM sadr"))
        Assert.Equal(2L, Scalar(Head, "SELECT COUNT(*) FROM stor"))
    End Sub

    <Fact>
    Public Sub SaleOnlySendsPersonsAndSalesAlone()
        BranchRows()
        Dim form = Start()
        ' With sale only ticked, the person and the sale lines reach the head office but neither
        ' store does.
        form.chksaleonly.Checked = True
        Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("7", Ids(Head, "person", "idperson"))
        Assert.Equal("1,2", Ids(Head, "sadr", "idsadr"))
        Assert.Equal("", Ids(Head, "stor", "idstor"))
    End Sub

    <Fact>
    Public Sub SalesWaitForTheirOwnMenu()
        BranchRows()
        ' Stores still go without this menu row; invoices do not.
        Exec(Branch, "DELETE FROM secmnu WHERE mnuname='mnusadr'")
        Dim form = Start()
        Click(form.btnsend)
        Assert.Equal("1,2", Ids(Head, "stor", "idstor"))
        Assert.Equal("", Ids(Head, "invo_s", "idno_s"))
    End Sub

    <Fact>
    Public Sub SendAllFirstClearsTheBranchRowsOnTheHeadOffice()
        BranchRows()
        ' The invoice is marked sent already, yet send-all copies it again.
        Exec(Branch, "UPDATE invo_s SET fexported=1")
        Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s) VALUES (1, 2, 99), (1, 3, 99)")
        Exec(Head, "INSERT INTO sadr (idprogramitems, idbranch, idsadr, idno_s) VALUES (1, 2, 50, 99)")
        Exec(Head, "INSERT INTO editedinvo_s (idprogramitems, idbranch) VALUES (1, 2), (1, 3)")
        Dim form = Start()
        form.optallsend.Checked = True
        Click(form.btnsend)
        Assert.Equal(form.btnsend.Text, form.txtmsgsend.Text)
        Assert.Equal("1", Ids(Head, "invo_s", "idno_s", "idbranch=2"))
        Assert.Equal("99", Ids(Head, "invo_s", "idno_s", "idbranch=3"))
        Assert.Equal("3", Ids(Head, "editedinvo_s", "idbranch"))
        Assert.Equal("1,2", Ids(Head, "sadr", "idsadr"))
    End Sub

    <Fact>
    Public Sub AFailedCopyShowsTheErrorAndLeavesItsRowsUnsent()
        BranchRows()
        ' Invoice 1 of branch 2 already exists on the head office, so copying it breaks the
        ' primary key.
        Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s) VALUES (1, 2, 1)")
        Dim form = Start()
        Click(form.btnsend)
        Assert.Contains("Violation of PRIMARY KEY constraint", form.txtmsgsend.Text)
        ' The invoice stays unmarked, and its two sale lines do not reach the head office either.
        Assert.Equal("", Ids(Branch, "invo_s", "idno_s", "fexported=1"))
        Assert.Equal("", Ids(Head, "sadr", "idsadr"))
    End Sub

    <Fact>
    Public Sub UpdateSendRewritesTheHeadOfficeRowsOfThisBranch()
        BranchRows()
        ' Store 1 exists on the head office for branch 2 as "old" and for branch 3 as "other";
        ' only this branch's row should change.
        Exec(Head, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor) VALUES (1, 2, 1, 'old'), (1, 3, 1, 'other')")
        Exec(Head, "INSERT INTO branch (id, idprogramitems, idbranch) VALUES (1, 1, 2)")
        Exec(Branch, "INSERT INTO branch (id, idprogramitems, idbranch, fdatefrom) VALUES (1, 1, 2, @d)", "@d", New DateTime(2026, 1, 1))
        Dim form = Start()
        form.chkupdatesend.Checked = True
        ' Also sends the branch's fdatefrom, which the last assertion checks on the head office.
        form.chksenddatebranch.Checked = True
        Click(form.btnsend)
        Assert.Equal("main", Scalar(Head, "SELECT fstor FROM stor WHERE idbranch=2 AND idstor=1"))
        Assert.Equal("other", Scalar(Head, "SELECT fstor FROM stor WHERE idbranch=3"))
        Assert.Equal(New DateTime(2026, 1, 1), Scalar(Head, "SELECT fdatefrom FROM branch"))
    End Sub

    <Fact>
    Public Sub AutoSendRunsOnTheTimerUntilUnticked()
        BranchRows()
        Dim form = Start()
        form.Timersend.Interval = 100
        Tick(form.chkautosend, True)
        Assert.True(form.Timersend.Enabled)
        WaitUntil(Function() form.txtmsgsend.Text = form.btnsend.Text, 20)
        Assert.Equal("1", Ids(Head, "invo_s", "idno_s"))
        ' Here the box is cleared directly rather than through Tick; the timer must still end up
        ' disabled, and the wait gives it time to do so.
        form.chkautosend.Checked = False
        WaitUntil(Function() Not form.Timersend.Enabled, 2)
        Assert.False(form.Timersend.Enabled)
    End Sub
End Class
