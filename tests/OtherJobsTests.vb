''' <summary>
''' Tests the form's other jobs: marking rows found in both databases, showing this branch's newest
''' head office invoice, dropping the fexported2 columns, deleting persons per side, and refusing
''' every job when the branch database's main.idname is auto-increment. Each test seeds MariaDB
''' through the harness, clicks the button as a user would, then checks the message text and the
''' rows on both sides. Receive-side jobs report in txtmsgrecv, sending jobs in txtmsgsend and
''' configuration in txtmsg.
''' </summary>
Public Class OtherJobsTests
    Inherits Harness

    <Fact>
    Public Sub MatchMarksRowsFoundOnBothSides()
        ' Persons 7 and 8 and stores 1 and 2 exist on both sides; person 9 is head-only and person
        ' 10 and store 3 branch-only, so only the shared ids should get their flag set.
        For Each db In {Branch, Head}
            Exec(db, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 7, 'ali', 0), (1, 2, 8, 'sara', 0)")
            Exec(db, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor, fexported) VALUES (1, 2, 1, 'main', 0), (1, 2, 2, 'back', 0)")
        Next
        Exec(Head, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 9, 'only here', 0)")
        Exec(Branch, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 10, 'only there', 0)")
        Exec(Branch, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor, fexported) VALUES (1, 2, 3, 'only there', 0)")
        Dim form = Start()
        Click(form.btnupdatepersonglobal)
        Assert.Equal("تمت عملية " & form.btnupdatepersonglobal.Text, form.txtmsgrecv.Text)
        Assert.Equal("7,8", Ids(Head, "person", "idperson", "fglobal=1"))
        Assert.Equal("7,8", Ids(Branch, "person", "idperson", "fglobal=1"))
        Assert.Equal("1,2", Ids(Head, "stor", "idstor", "fexported=1"))
        Assert.Equal("1,2", Ids(Branch, "stor", "idstor", "fexported=1"))
        ' A negative timeout reaches the command unchanged and the library's error text is
        ' expected in the message box.
        form.txttimeoutsendrecv.Text = "-1"
        Click(form.btnupdatepersonglobal)
        Assert.Contains("Invalid CommandTimeout value -1", form.txtmsgrecv.Text)
    End Sub

    <Fact>
    Public Sub LastInvoiceShowsTheNewestOfThisBranchOnTheHeadOffice()
        Dim form = Start()
        ' With no invoices on the head office the old message is cleared, not kept.
        form.txtmsgsend.Text = "before"
        Click(form.btnlastinvoinserver)
        Assert.Equal("", form.txtmsgsend.Text)
        ' Branch 3's row is newer than both branch 2 rows, so the expected answer, id 2, shows
        ' rows of other branches are ignored.
        Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s, fdate) VALUES (1, 2, 1, @a), (1, 2, 2, @b), (1, 3, 9, @c)",
                     "@a", New DateTime(2026, 11, 1), "@b", New DateTime(2026, 12, 1), "@c", New DateTime(2026, 12, 9))
        Click(form.btnlastinvoinserver)
        ' The expected date is formatted with CStr, so it follows the current culture just as the
        ' form's text does.
        Assert.Equal(form.btnlastinvoinserver.Text & " 2 " & CStr(New DateTime(2026, 12, 1)), form.txtmsgsend.Text)
    End Sub

    <Fact>
    Public Sub DropTheSentFlagColumnsFromTheHeadOffice()
        Dim form = Start()
        ' The button stays hidden until the version label is double-clicked.
        Assert.False(form.btndelexportedfldinsanf.Visible)
        DoubleClick(form.lblnumupdatedversion)
        Assert.True(form.btndelexportedfldinsanf.Visible)
        Click(form.btndelexportedfldinsanf)
        Assert.Equal("تمت عملية " & form.btndelexportedfldinsanf.Text, form.txtmsgrecv.Text)
        Assert.Equal(0L, Scalar(Head, "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=@db AND column_name='fexported2'", "@db", Head))
        ' A second run, with the columns already gone, must still report success.
        form.txtmsgrecv.Text = ""
        Click(form.btndelexportedfldinsanf)
        Assert.Equal("تمت عملية " & form.btndelexportedfldinsanf.Text, form.txtmsgrecv.Text)
    End Sub

    <Fact>
    Public Sub DeletePersonsKeepsEachSideItsOwn()
        For Each db In {Branch, Head}
            ' Both sides hold rows of branches 2 and 3. Afterwards the branch keeps only branch 2
            ' rows and the head office only branch 3 rows, in both person and persondb.
            Exec(db, "INSERT INTO person (idprogramitems, idbranch, idperson) VALUES (1, 2, 1), (1, 2, 2), (1, 3, 1)")
            Exec(db, "INSERT INTO persondb (idprogramitems, idbranch, idperson) VALUES (1, 2, 1), (1, 3, 1)")
        Next
        Dim form = Start()
        Click(form.btndelperson)
        Assert.Equal("تمت عملية " & form.btndelperson.Text, form.txtmsgrecv.Text)
        Assert.Equal("2", Scalar(Branch, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM person"))
        Assert.Equal("2", Scalar(Branch, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM persondb"))
        Assert.Equal("3", Scalar(Head, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM person"))
        Assert.Equal("3", Scalar(Head, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM persondb"))
    End Sub

    <Fact>
    Public Sub ABranchDatabaseWithAnIdentityItemIdIsRefused()
        ' An auto-increment idname marks the branch database as unusable for these jobs, and the
        ' finally block restores it since the harness only deletes rows.
        Exec(Branch, "ALTER TABLE main MODIFY idname int NOT NULL AUTO_INCREMENT")
        Try
            Dim form = Start()
            Const refusal = "استخدم قاعدة بيانات الفرع وضع منفصل"
            Click(form.btnsend)
            Assert.Equal(refusal, form.txtmsgsend.Text)
            For Each button In {form.btnrecv, form.btnupdatepersonglobal, form.btnlastinvoinserver, form.btndelexportedfldinsanf}
                ' Clearing first keeps a refusal left by the previous button from passing the
                ' check.
                form.txtmsgrecv.Text = ""
                Click(button)
                Assert.Equal(refusal, form.txtmsgrecv.Text)
            Next
            Click(form.btnrecvconfig)
            Assert.Equal(refusal, form.txtmsg.Text)
        Finally
            Exec(Branch, "ALTER TABLE main MODIFY idname int NOT NULL")
        End Try
    End Sub
End Class
