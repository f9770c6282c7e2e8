Public Class OtherJobsTests
    Implements IDisposable
    Private ReadOnly h As New Harness()
    Private Const Branch = Harness.Branch, Head = Harness.Head

    Public Sub Dispose() Implements IDisposable.Dispose
        h.Dispose()
    End Sub

    <Fact>
    Public Sub MatchMarksRowsFoundOnBothSides()
        For Each db In {Branch, Head}
            Harness.Exec(db, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 7, 'ali', 0), (1, 2, 8, 'sara', 0)")
            Harness.Exec(db, "INSERT INTO stor (idprogramitems, idbranch, idstor, fstor, fexported) VALUES (1, 2, 1, 'main', 0), (1, 2, 2, 'back', 0)")
        Next
        Harness.Exec(Head, "INSERT INTO person (idprogramitems, idbranch, idperson, fperson, fglobal) VALUES (1, 2, 9, 'only here', 0)")
        Dim form = h.Start()
        Harness.Click(form.btnupdatepersonglobal)
        Assert.Equal("تمت عملية " & form.btnupdatepersonglobal.Text, form.txtmsgrecv.Text)
        Assert.Equal("7,8", Harness.Ids(Head, "person", "idperson", "fglobal=1"))
        Assert.Equal("7,8", Harness.Ids(Branch, "person", "idperson", "fglobal=1"))
        Assert.Equal("1,2", Harness.Ids(Head, "stor", "idstor", "fexported=1"))
        Assert.Equal("1,2", Harness.Ids(Branch, "stor", "idstor", "fexported=1"))
    End Sub

    <Fact>
    Public Sub LastInvoiceShowsTheNewestOfThisBranchOnTheHeadOffice()
        Dim form = h.Start()
        form.txtmsgsend.Text = "before"
        Harness.Click(form.btnlastinvoinserver)
        Assert.Equal("before", form.txtmsgsend.Text)
        Harness.Exec(Head, "INSERT INTO invo_s (idprogramitems, idbranch, idno_s, fdate) VALUES (1, 2, 1, @a), (1, 2, 2, @b), (1, 3, 9, @c)",
                     "@a", New DateTime(2026, 11, 1), "@b", New DateTime(2026, 12, 1), "@c", New DateTime(2026, 12, 9))
        Harness.Click(form.btnlastinvoinserver)
        Assert.Equal(form.btnlastinvoinserver.Text & " 2 " & CStr(New DateTime(2026, 12, 1)), form.txtmsgsend.Text)
    End Sub

    <Fact>
    Public Sub DropTheSentFlagColumnsFromTheHeadOffice()
        Dim form = h.Start()
        Assert.False(form.btndelexportedfldinsanf.Visible)
        Harness.DoubleClick(form.lblnumupdatedversion)
        Assert.True(form.btndelexportedfldinsanf.Visible)
        Harness.Click(form.btndelexportedfldinsanf)
        Assert.Equal("تمت عملية " & form.btndelexportedfldinsanf.Text, form.txtmsgrecv.Text)
        Assert.Equal(0L, Harness.Scalar(Head, "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=@db AND column_name='fexported2'", "@db", Head))
        form.txtmsgrecv.Text = ""
        Harness.Click(form.btndelexportedfldinsanf)
        Assert.Equal("تمت عملية " & form.btndelexportedfldinsanf.Text, form.txtmsgrecv.Text)
    End Sub

    <Fact>
    Public Sub DeletePersonsKeepsEachSideItsOwn()
        For Each db In {Branch, Head}
            Harness.Exec(db, "INSERT INTO person (idprogramitems, idbranch, idperson) VALUES (1, 2, 1), (1, 2, 2), (1, 3, 1)")
            Harness.Exec(db, "INSERT INTO persondb (idprogramitems, idbranch, idperson) VALUES (1, 2, 1), (1, 3, 1)")
        Next
        Dim form = h.Start()
        Harness.Click(form.btndelperson)
        Assert.Equal("تمت عملية " & form.btndelperson.Text, form.txtmsgrecv.Text)
        Assert.Equal("2", Harness.Scalar(Branch, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM person"))
        Assert.Equal("2", Harness.Scalar(Branch, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM persondb"))
        Assert.Equal("3", Harness.Scalar(Head, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM person"))
        Assert.Equal("3", Harness.Scalar(Head, "SELECT GROUP_CONCAT(DISTINCT idbranch) FROM persondb"))
    End Sub

    <Fact>
    Public Sub ABranchDatabaseWithAnIdentityItemIdIsRefused()
        Harness.Exec(Branch, "ALTER TABLE main MODIFY idname int NOT NULL AUTO_INCREMENT")
        Try
            Dim form = h.Start()
            Const refusal = "استخدم قاعدة بيانات الفرع وضع منفصل"
            Harness.Click(form.btnsend)
            Assert.Equal(refusal, form.txtmsgsend.Text)
            For Each button In {form.btnrecv, form.btnupdatepersonglobal, form.btnlastinvoinserver, form.btndelexportedfldinsanf}
                form.txtmsgrecv.Text = ""
                Harness.Click(button)
                Assert.Equal(refusal, form.txtmsgrecv.Text)
            Next
            Harness.Click(form.btnrecvconfig)
            Assert.Equal(refusal, form.txtmsg.Text)
        Finally
            Harness.Exec(Branch, "ALTER TABLE main MODIFY idname int NOT NULL")
        End Try
    End Sub
End Class
