' Pushes master data and person rows from the local database to a remote database reached through
' a linked server. It also offers two buttons that clean up or flag person-related rows on both
' sides. Each database step opens its own connection with the localcomp connection string and
' builds T-SQL as plain text. It then swaps the @mdffrom, @idprogramitems and @idbranch
' placeholders for the linked-server database prefix and the current Gidprogramitems and Gidbranch
' values, and runs the text with ExecuteNonQuery. send writes through linkedbtnsend in three
' ordered batches (master tables, person, receipt numbers), while both click handlers use
' linkedbtnrecv and report in txtmsgrecv.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub send()
        ' One Try covers every batch, so an error in the first batch skips the person and
        ' receipt-number batches as well.
        Using connection As New System.Data.SqlClient.SqlConnection(localcomp)
            Try
            connection.Open()
            Dim command As SqlCommand = connection.CreateCommand
            ' Defaults to 300 seconds when the text box does not hold a number. For example, an
            ' empty box leaves 300 and "600" gives 600.
            command.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                ' The text is converted implicitly to an integer, so "12.5" passes IsNumeric and
                ' becomes 12. A negative number is rejected by CommandTimeout, and that exception
                ' lands in the Catch below before any SQL runs.
                command.CommandTimeout = txttimeoutsendrecv.Text
            End If

                command.Connection = connection
                ' Accumulates the SQL of one batch. It is cleared after each execution so the next
                ' batch starts empty.
                Dim mstr As String = ""
                '1 bank

                If mnudefbank = True Then
                    ' With chkupdatesend off, bank sends nothing at all, because this table has
                    ' only an update step and no insert of missing rows.
                    If chkupdatesend.Checked = True Then
                        ' Overwrites the descriptive columns of remote bank rows with the local
                        ' values. The inner join limits the update to rows that already exist
                        ' remotely with the same key.
                        mstr = mstr & " 
                
                UPDATE @mdffrom.dbo.bank 
                	  SET 
                       fno_bank=frombank.fno_bank
                      ,fvisbank=frombank.fvisbank
                      ,fbank=frombank.fbank
                      ,fbransh=frombank.fbransh
                      ,fackind=frombank.fackind
                      ,fphone1=frombank.fphone1
                      ,fphone2=frombank.fphone2
                      ,fphone3=frombank.fphone3
                      ,fphone4=frombank.fphone4
                      ,fmail=frombank.fmail
                      ,fnotebank=frombank.fnotebank
                      ,faddres=frombank.faddres
                      ,fvisa=frombank.fvisa
                      ,iduser=frombank.iduser
                      ,dateentry=frombank.dateentry
                      ,fvis=frombank.fvis
                      From bank frombank
                	  inner JOIN @mdffrom.dbo.bank tobank ON 
                	  tobank.idprogramitems=frombank.idprogramitems AND tobank.idbranch=frombank.idbranch AND tobank.idbank=frombank.idbank
                	  WHERE tobank.idprogramitems=@idprogramitems AND tobank.idbranch=@idbranch
                
                	  "
                    End If

                End If

                ' Independent of the mnudef flags, this copies only the date range and
                ' closing-date columns of the branch row.
                If chksenddatebranch.Checked Then

                    ' Although written as a left join, the WHERE filters on ttbranch columns. A
                    ' local branch with no remote counterpart therefore yields NULLs there and is
                    ' dropped, so only existing remote branch rows change.
                    mstr = mstr & "UPDATE @mdffrom.dbo.branch 
                	  SET 
                       fprogdatefrom=frombranch.fprogdatefrom
                      ,fprogdateend=frombranch.fprogdateend
                      ,fdateclosed=frombranch.fdateclosed
                      ,fdatefrom=frombranch.fdatefrom
                      ,fdateto=frombranch.fdateto
                
                      From branch frombranch
                     left join  @mdffrom.dbo.branch ttbranch on ttbranch.idprogramitems=frombranch.idprogramitems and ttbranch.idbranch=frombranch.idbranch  
                	  WHERE ttbranch.idprogramitems=@idprogramitems AND ttbranch.idbranch=@idbranch 
                	"
                End If

                '2 stor 
                If mnudefstor = True Then

                    If chkupdatesend.Checked = True Then

                        ' Same pattern as bank: refresh the remote stor rows that share the
                        ' composite key. idcentercost is not in the SET list, so it stays as it
                        ' was on the remote side.
                        mstr = mstr & " 

UPDATE @mdffrom.dbo.stor 
	  SET 
       fstor=fromstor.fstor
      ,fmalek=fromstor.fmalek
      ,fvis=fromstor.fvis
      ,fclosed=fromstor.fclosed
      ,fnote=fromstor.fnote
      ,fprinter=fromstor.fprinter
      ,iduser=fromstor.iduser
      ,fnew=fromstor.fnew
      ,fexported=fromstor.fexported
      ,dateentry=fromstor.dateentry
      From stor fromstor
	  inner JOIN @mdffrom.dbo.stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor
	  WHERE tostor.idprogramitems=@idprogramitems AND tostor.idbranch=@idbranch


	  "
                    End If

                    ' Runs whenever stores are enabled, even with chkupdatesend off. It inserts
                    ' only local stores of the current program item and branch that have no remote
                    ' row with the same key. Running it twice adds nothing the second time.
                    mstr = mstr & " 

INSERT INTO @mdffrom.dbo.stor (
   [idprogramitems],
   [idbranch],
   [idstor],
   [idcentercost],
   [fstor],
   [fmalek],
   [fvis],
   [fclosed],
   [fnote],
   [fprinter],
   [iduser],
   [fnew],
   [fexported],
   [dateentry]
)
SELECT
   s.[idprogramitems],
   s.[idbranch],
   s.[idstor],
   s.[idcentercost],
   s.[fstor],
   s.[fmalek],
   s.[fvis],
   s.[fclosed],
   s.[fnote],
   s.[fprinter],
   s.[iduser],
   s.[fnew],
   s.[fexported],
   s.[dateentry]
FROM dbo.stor AS s
WHERE s.idprogramitems = @idprogramitems
  AND s.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.stor AS f
        WHERE f.idprogramitems = s.idprogramitems
          AND f.idbranch = s.idbranch
          AND f.idstor = s.idstor
      );


"

                End If

                '3 cashstor
                If mnudefcashstor = True Then
                    If chkupdatesend.Checked = True Then

                        ' Cash stores are only refreshed. A local cash store missing on the remote
                        ' side is not created by this batch.
                        mstr = mstr & " 

UPDATE @mdffrom.dbo.cashstor 
	  SET 
      fcashstor=fromcashstor.fcashstor
      ,fvis=fromcashstor.fvis
      ,fnote=fromcashstor.fnote
      ,iduser=fromcashstor.iduser
      ,dateentry=fromcashstor.dateentry
      FROM cashstor fromcashstor
	  inner JOIN @mdffrom.dbo.cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems AND tocashstor.idbranch=@idbranch

	  "
                    End If
                End If


                '4 groupperson
                If mnudefgroupperson = True Then
                    If chkupdatesend.Checked = True Then

                        ' Refreshes existing remote group rows on the composite key, including the
                        ' fcodegroupperson code column.
                        mstr = mstr & " 

UPDATE @mdffrom.dbo.groupperson 
	  SET 
       fcodegroupperson=fromgroupperson.fcodegroupperson
	  ,fgroupperson=fromgroupperson.fgroupperson
      ,iduser=fromgroupperson.iduser
      ,fnew=fromgroupperson.fnew
      ,fexported=fromgroupperson.fexported
      ,dateentry=fromgroupperson.dateentry
      From groupperson fromgroupperson
	  inner JOIN @mdffrom.dbo.groupperson togroupperson ON 
	  togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems AND togroupperson.idbranch=@idbranch

	  "
                    End If
                    ' Adds the missing remote groupperson rows, keyed the same way as the stor
                    ' insert. It runs regardless of chkupdatesend.
                    mstr = mstr & " 

	  INSERT INTO @mdffrom.dbo.groupperson (
   [idprogramitems],
   [idbranch],
   [idgroupperson],
   [fcodegroupperson],
   [fgroupperson],
   [iduser],
   [fnew],
   [fexported],
   [dateentry]
)
SELECT
   s.[idprogramitems],
   s.[idbranch],
   s.[idgroupperson],
   s.[fcodegroupperson],
   s.[fgroupperson],
   s.[iduser],
   s.[fnew],
   s.[fexported],
   s.[dateentry]
FROM dbo.groupperson AS s
WHERE s.idprogramitems = @idprogramitems
  AND s.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.groupperson AS f
        WHERE f.idprogramitems = s.idprogramitems
          AND f.idbranch = s.idbranch
          AND f.idgroupperson = s.idgroupperson
      );


"

                End If

                '5 kindperson

                If mnukindperson = True Then
                    If chkupdatesend.Checked = True Then
                        ' Only fkindperson, dateentry and fvis are copied for kinds. Like bank and
                        ' cashstor, there is no insert step.
                        mstr = mstr & " 

      UPDATE @mdffrom.dbo.kindperson 
	  SET
	  fkindperson=fromkindperson.fkindperson
      ,dateentry=fromkindperson.dateentry
      ,fvis=fromkindperson.fvis
	  From kindperson fromkindperson
	  inner JOIN @mdffrom.dbo.kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems AND tokindperson.idbranch=@idbranch

	   	  "
                    End If
                End If

                ' When every flag and check box is off, mstr stays empty and no master batch is
                ' sent.
                If mstr <> "" Then
                    ' This is textual substitution: the linked-server name and database become
                    ' part of each four-part table name. For example, with mdbimportexport = X the
                    ' target becomes linkedbtnsend.X.dbo.stor.
                    mstr = mstr.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    ' The ids are spliced in as literals, so each WHERE clause compares against
                    ' the numeric values of the global program item and branch.
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    ' Clearing mstr here matters because the person batch appends to it. Without
                    ' this, the master statements would run a second time together with the person
                    ' update.
                    mstr = ""
                    command.ExecuteNonQuery()
                End If
                '6
                If chkupdatesend.Checked = True Then
                    ' The person batch runs after the master batch, so the remote group, kind and
                    ' store rows referenced by idgroupperson, idkindperson and idstorinpersondef
                    ' have already been refreshed or inserted. It updates existing remote persons
                    ' only and never inserts new ones.
                    mstr = mstr & " 

      UPDATE @mdffrom.dbo.person 
	  SET 
       idcentercost=fromperson.idcentercost
      ,idgroupperson=fromperson.idgroupperson
      ,idmandob=fromperson.idmandob
      ,fcodeperson=fromperson.fcodeperson
      ,idkindperson=fromperson.idkindperson
      ,fperson=fromperson.fperson
      ,fEperson=fromperson.fEperson
      ,fgov=fromperson.fgov
      ,fcity=fromperson.fcity
      ,fadres=fromperson.fadres
      ,ftel1=fromperson.ftel1
      ,ftel2=fromperson.ftel2
      ,ftel3=fromperson.ftel3
      ,ftel4=fromperson.ftel4
      ,femail=fromperson.femail
      ,fpictpath=fromperson.fpictpath
      ,fwarn=fromperson.fwarn
      ,fhid=fromperson.fhid
      ,fnote=fromperson.fnote
      ,fdballow=fromperson.fdballow
      ,fld=fromperson.fld
      ,fhidcr=fromperson.fhidcr
      ,fhidcrother=fromperson.fhidcrother
      ,fhidcurrent=fromperson.fhidcurrent
      ,fhiddb=fromperson.fhiddb
      ,fhiddbother=fromperson.fhiddbother
      ,fhidemp=fromperson.fhidemp
      ,fhidpartners=fromperson.fhidpartners
      ,fpict=fromperson.fpict
      ,fglobal=fromperson.fglobal
      ,ftaxcard=fromperson.ftaxcard
      ,ftaxnofile=fromperson.ftaxnofile
      ,finsuranceno=fromperson.finsuranceno
      ,fsendsmsaccok=fromperson.fsendsmsaccok
      ,country_receiver=fromperson.country_receiver
      ,governate_receiver=fromperson.governate_receiver
      ,regioncity_receiver=fromperson.regioncity_receiver
      ,street_receiver=fromperson.street_receiver
      ,buildingnumber_receiver=fromperson.buildingnumber_receiver
      ,id_receiver=fromperson.id_receiver
      ,type_receiver=fromperson.type_receiver
      ,idstorinpersondef=fromperson.idstorinpersondef
      
      From person fromperson
	  inner JOIN @mdffrom.dbo.person toperson ON 
	  toperson.idprogramitems=fromperson.idprogramitems AND toperson.idbranch=fromperson.idbranch AND toperson.idperson=fromperson.idperson
	  WHERE toperson.idprogramitems=@idprogramitems AND toperson.idbranch=@idbranch


	  "
                End If

                ' Empty when chkupdatesend is off, in which case no person data is sent.
                If mstr <> "" Then
                    mstr = mstr.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    mstr = ""
                    command.ExecuteNonQuery()
                End If

                'no_recptin
                mstr = mstr & "
	   -- ✅ Insert into remote no_recptin if not exists
INSERT INTO @mdffrom.dbo.no_recptin (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idno_recpt],
    [fprinted],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idno_recpt],
    src.[fprinted],
    src.[dateentry]
FROM dbo.no_recptin AS src
WHERE src.idprogramitems = @idprogramitems
  AND src.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.no_recptin AS dest
        WHERE dest.idprogramitems = src.idprogramitems
          AND dest.idbranch = src.idbranch
          AND dest.idcashstor = src.idcashstor
          AND dest.idno_recpt = src.idno_recpt
  );


-- ✅ Insert into remote no_recptout if not exists
INSERT INTO @mdffrom.dbo.no_recptout (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idno_recpt],
    [fprinted],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idno_recpt],
    src.[fprinted],
    src.[dateentry]
FROM dbo.no_recptout AS src
WHERE src.idprogramitems = @idprogramitems
  AND src.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.no_recptout AS dest
        WHERE dest.idprogramitems = src.idprogramitems
          AND dest.idbranch = src.idbranch
          AND dest.idcashstor = src.idcashstor
          AND dest.idno_recpt = src.idno_recpt
  );

"
                ' The receipt-number text is always appended above, so this batch runs on every
                ' call. The NOT EXISTS checks on the four-column key mean each receipt number is
                ' copied once, and existing remote rows are never changed.
                If mstr <> "" Then
                    mstr = mstr.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    mstr = ""
                    command.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' Errors are appended rather than replacing the text, so messages from several
                ' send calls pile up in txtmsgsend behind the tag "sub send".
                txtmsgsend.Text = txtmsgsend.Text & " " & "sub send" & " " & ex.Message & " " & ex.Source
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Runs two independent steps. The first deletes local person data that belongs to any branch
    ''' other than Gidbranch. The second deletes the remote person data of the current program item
    ''' and branch. A failure in the first step does not stop the second.
    ''' </summary>
    Private Sub btndelperson_Click(sender As Object, e As EventArgs) Handles btndelperson.Click
        ' Cleared first so the check at the end can tell whether either step reported an error.
        txtmsgrecv.Text = ""
        Using connection As New System.Data.SqlClient.SqlConnection(localcomp)
            Try
            connection.Open()
            Dim command As SqlCommand = connection.CreateCommand
            command.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                command.CommandTimeout = txttimeoutsendrecv.Text
            End If

                command.Connection = connection
                Dim mstr As String = ""
                ' Filters on idbranch only, not on idprogramitems, so local rows of every other
                ' branch are removed. The person* detail tables are cleared before person itself.
                mstr = " delete from personcr where idbranch<>@idbranch
delete from persondb where idbranch<>@idbranch
delete from persondbother where idbranch<>@idbranch
delete from personcrother where idbranch<>@idbranch
delete from personcurrent where idbranch<>@idbranch
delete from personemp where idbranch<>@idbranch
delete from personpartners where idbranch<>@idbranch
delete from person where idbranch<>@idbranch 


"
                If mstr <> "" Then
                    ' This text has no @mdffrom or @idprogramitems, so only the @idbranch
                    ' replacement changes it.
                    mstr = mstr.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    mstr = ""
                    command.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' Replaces the text with the first step's error. The second step appends to it.
                txtmsgrecv.Text = ex.Message & " " & ex.Source
            End Try

        End Using
        'تكملة الإرسال عند إزالة idبرنامج
        Using connection As New System.Data.SqlClient.SqlConnection(localcomp)
            ' A new connection keeps this step separate, so it still runs after an error in the
            ' local delete.
            Try
            connection.Open()
            Dim command As SqlCommand = connection.CreateCommand
            command.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                command.CommandTimeout = txttimeoutsendrecv.Text
            End If

                command.Connection = connection
                Dim mstr As String = ""
                ' Removes the remote rows for this program item and branch only, in the same table
                ' order as the local delete.
                mstr = " 
delete from @mdffrom.dbo.personcr where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.persondb where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.persondbother where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personcrother where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personcurrent where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personemp where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personpartners where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.person where idprogramitems=@idprogramitems and idbranch=@idbranch

"
                If mstr <> "" Then
                    mstr = mstr.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    mstr = ""
                    command.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' Appends on its own line so an error from the first step is kept.
                txtmsgrecv.Text = txtmsgrecv.Text & vbCrLf & ex.Message & " " & ex.Source
            End Try
            ' The completion message, followed by the button's caption, is shown only when neither
            ' step wrote an error.
            If txtmsgrecv.Text = "" Then
                txtmsgrecv.Text = "تمت عملية " & btndelperson.Text
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Marks rows as shared on both the remote and local sides, for rows present in both. A row
    ''' qualifies only when the composite key and the name column both match. Persons get fglobal=1,
    ''' and mandob, stor, cashstor, groupperson and kindperson get fexported=1.
    ''' </summary>
    Private Sub btnupdatepersonglobal_Click(sender As Object, e As EventArgs) Handles btnupdatepersonglobal.Click
        ' With GchkremoveIDENTITY_INSERT off, a message is shown and neither database is touched.
        If GchkremoveIDENTITY_INSERT = False Then
            txtmsgrecv.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
            Exit Sub
        End If
        txtmsgrecv.Text = ""
        Using connection As New System.Data.SqlClient.SqlConnection(localcomp)
            Try
            connection.Open()
            Dim command As SqlCommand = connection.CreateCommand
            command.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                command.CommandTimeout = txttimeoutsendrecv.Text
            End If

                ' Each table gets two updates: first the remote rows joined to local ones, then
                ' the local rows joined to remote ones, so the flag ends up set on both sides. For
                ' example, local idperson 7 named "A" against remote idperson 7 named "B" fails
                ' the fperson condition and stays unflagged on both sides.
                command.Connection = connection
                '----------------------
                Dim mstr As String = ""
                '0 person
                mstr = "      UPDATE @mdffrom.dbo.person
	  SET 
       fglobal=1
      
      From person fromperson
	  inner JOIN @mdffrom.dbo.person toperson ON 
	  toperson.idprogramitems=fromperson.idprogramitems AND toperson.idbranch=fromperson.idbranch AND toperson.idperson=fromperson.idperson AND toperson.fperson=fromperson.fperson
	  WHERE toperson.idprogramitems=@idprogramitems AND toperson.idbranch=@idbranch  


UPDATE person
	  SET 
       fglobal=1
      
      From @mdffrom.dbo.person fromperson
	  inner JOIN person toperson ON 
	  toperson.idprogramitems=fromperson.idprogramitems AND toperson.idbranch=fromperson.idbranch AND toperson.idperson=fromperson.idperson AND toperson.fperson=fromperson.fperson
	  WHERE toperson.idprogramitems=@idprogramitems AND toperson.idbranch=@idbranch  


UPDATE @mdffrom.dbo.mandob
	  SET 
       fexported=1
      
      From mandob frommandob
	  inner JOIN @mdffrom.dbo.mandob tomandob ON 
	  tomandob.idprogramitems=frommandob.idprogramitems AND tomandob.idbranch=frommandob.idbranch AND tomandob.idmandob=frommandob.idmandob AND tomandob.fmandob=frommandob.fmandob
	  WHERE tomandob.idprogramitems=@idprogramitems AND tomandob.idbranch=@idbranch  


UPDATE mandob
	  SET 
       fexported=1
      
      From @mdffrom.dbo.mandob frommandob
	  inner JOIN mandob tomandob ON 
	  tomandob.idprogramitems=frommandob.idprogramitems AND tomandob.idbranch=frommandob.idbranch AND tomandob.idmandob=frommandob.idmandob AND tomandob.fmandob=frommandob.fmandob
	  WHERE tomandob.idprogramitems=@idprogramitems AND tomandob.idbranch=@idbranch  



"
                '1 stor

                mstr = mstr & "      UPDATE @mdffrom.dbo.stor
	  SET 
       fexported=1
      
      From stor fromstor
	  inner JOIN @mdffrom.dbo.stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor AND tostor.fstor=fromstor.fstor
	  WHERE tostor.idprogramitems=@idprogramitems AND tostor.idbranch=@idbranch  


UPDATE stor
	  SET 
       fexported=1
      
      From @mdffrom.dbo.stor fromstor
	  inner JOIN stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor AND tostor.fstor=fromstor.fstor
	  WHERE tostor.idprogramitems=@idprogramitems AND tostor.idbranch=@idbranch  

"
                '2 cashstor
                mstr = mstr & "      UPDATE @mdffrom.dbo.cashstor
	  SET 
       fexported=1
      
      From cashstor fromcashstor
	  inner JOIN @mdffrom.dbo.cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor AND tocashstor.fcashstor=fromcashstor.fcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems AND tocashstor.idbranch=@idbranch  


UPDATE cashstor
	  SET 
       fexported=1
      
      From @mdffrom.dbo.cashstor fromcashstor
	  inner JOIN cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor AND tocashstor.fcashstor=fromcashstor.fcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems AND tocashstor.idbranch=@idbranch  

"
                '3 groupperson

                mstr = mstr & "      UPDATE @mdffrom.dbo.groupperson
	  SET 
       fexported=1
      
      From groupperson fromgroupperson
	  inner JOIN @mdffrom.dbo.groupperson togroupperson ON 
	  togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson AND togroupperson.fgroupperson=fromgroupperson.fgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems AND togroupperson.idbranch=@idbranch  


UPDATE groupperson
	  SET 
       fexported=1
      
      From @mdffrom.dbo.groupperson fromgroupperson
	  inner JOIN groupperson togroupperson ON 
      togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson AND togroupperson.fgroupperson=fromgroupperson.fgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems AND togroupperson.idbranch=@idbranch  

"
                '4 kindperson


                mstr = mstr & "      UPDATE @mdffrom.dbo.kindperson
	  SET 
       fexported=1
      
      From kindperson fromkindperson
	  inner JOIN @mdffrom.dbo.kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson AND tokindperson.fkindperson=fromkindperson.fkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems AND tokindperson.idbranch=@idbranch  


UPDATE kindperson
	  SET 
       fexported=1
      
      From @mdffrom.dbo.kindperson fromkindperson
	  inner JOIN kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson AND tokindperson.fkindperson=fromkindperson.fkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems AND tokindperson.idbranch=@idbranch  

"
                ' All twelve updates go out as one batch in a single ExecuteNonQuery call.
                If mstr <> "" Then
                    ' Uses the linkedbtnrecv server, the same one btndelperson targets, not the
                    ' linkedbtnsend server used by send.
                    mstr = mstr.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    mstr = mstr.Replace("@idprogramitems", CStr(Gidprogramitems))
                    mstr = mstr.Replace("@idbranch", CStr(Gidbranch))
                    command.CommandText = mstr
                    mstr = ""
                    command.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' Overwrites rather than appends, because txtmsgrecv was cleared before this
                ' single step.
                txtmsgrecv.Text = ex.Message & " " & ex.Source
            End Try
            ' The completion message appears only when the batch raised no error.
            If txtmsgrecv.Text = "" Then
                txtmsgrecv.Text = "تمت عملية " & btnupdatepersonglobal.Text
            End If
        End Using
    End Sub


End Class
