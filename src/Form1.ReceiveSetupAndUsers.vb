' Pulls branch setup and user security data from a server database, reached through a linked
' server, into the local database when the receive-configuration button is clicked. The handler
' checks a mode flag, the two checkboxes and the server link, then opens one local SqlConnection
' and reuses one SqlCommand for up to two T-SQL batches. The branch batch, run when
' chkrcvdatebranch is checked, updates matching local rows and inserts missing ones for branches,
' stores, cash stores, banks, person groups and person kinds. The user batch, run when
' chk_recv_users is checked, is preceded by createxportbranchremot, updateexportbranchfirsrowkind
' and BulkCopyrecv for kind, then refreshes and replaces user security rows inside a transaction.
' Placeholders in the SQL text are filled by string replacement before each batch runs, and
' reloadoptfromdb is called after the connection closes.
Imports System.Data.SqlClient


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' When both boxes are checked, the branch batch always runs before the user batch, on the same
    ''' connection and command. Exceptions from opening the connection onward are caught and shown
    ''' in txtmsg. The early returns before the Using block leave txtmsg as they set it and never
    ''' reach reloadoptfromdb.
    ''' </summary>
    Private Sub btnrecvconfig_Click(sender As Object, e As EventArgs) Handles btnrecvconfig.Click
        ' While GchkremoveIDENTITY_INSERT is False, the handler only writes a message and returns,
        ' before any server link or local connection is attempted.
        If GchkremoveIDENTITY_INSERT = False Then
            txtmsg.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
            Exit Sub
        End If
        ' Cleared only after the mode check passes, so a message from an earlier click does not
        ' linger into this run.
        txtmsg.Text = ""
        ' With neither box checked there is nothing to receive: the handler returns with txtmsg
        ' empty, no server link attempted and no reload.
        If chkrcvdatebranch.Checked = False And chk_recv_users.Checked = False Then
            Exit Sub
        End If

        ' The batches address source tables as linkedbtnrecv.<database>.dbo.<table>, a four-part
        ' name SQL Server resolves only through a linked server of that name. mlinckok is tested
        ' right after this call, and a False value stops the handler with a connection-error
        ' message.
        linkedtoserver("btnrecv")
        If mlinckok = False Then

            txtmsg.Text = "خطأ فى الاتصال بالسيرفر"
            Exit Sub
        End If

        ' One local connection from localcomp carries both batches. It is closed when the Using
        ' block ends, and that includes the Exit Sub taken when createxportbranchremot does not
        ' return "ok".
        Using con = New SqlConnection(localcomp)
            ' The Try sits inside the Using, so a failure to open the connection or to run either
            ' batch is reported in txtmsg instead of propagating, and the code after End Using
            ' still runs.
            Try
            con.Open()
            Dim command As SqlCommand

            ' This one SqlCommand serves both batches. Only its CommandText changes between them,
            ' and the user batch adds a single parameter.
            command = con.CreateCommand()
            ' The default is 300 seconds, and a numeric txttimeoutsendrecv replaces it, e.g. "90"
            ' gives 90 s. A value of 0 waits without limit. CInt rounds "1.5" to 2. A negative
            ' value, or numeric text beyond Integer range, throws here, and the Catch shows the
            ' error in txtmsg.
            command.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) Then
                command.CommandTimeout = CInt(txttimeoutsendrecv.Text)
            End If
                command.Connection = con
                ' strcmd collects each batch's SQL with &=. It is emptied after the branch batch
                ' executes, so the user batch starts from an empty string whether or not the
                ' branch batch ran.
                Dim strcmd As String = ""
                ' The branch batch has no explicit transaction. Under SQL Server's default
                ' autocommit, statements that finished before a failing one stay applied. No
                ' DELETE appears here, so local rows absent from the server are left as they are.
                If chkrcvdatebranch.Checked = True Then

                    ' Each table follows the same upsert pattern: an UPDATE copies server values
                    ' onto local rows with the same key, then an INSERT ... WHERE NOT EXISTS adds
                    ' server rows the local table lacks. Because the update runs first, freshly
                    ' inserted rows are not rewritten. branchmain rows are matched by idbranch
                    ' alone, and every matching row is updated, not only the current program's.
                    strcmd = "
                	   Update branchmain SET
                       fbranch=frombranchmain.fbranch
                      ,fadres=frombranchmain.fadres
                      ,fvis=frombranchmain.fvis
                      ,fnote=frombranchmain.fnote
                      ,deleted=frombranchmain.deleted
                      ,datedeleted=frombranchmain.datedeleted
                      ,dateentry=frombranchmain.dateentry
                      ,restartidno_suserforalluser=frombranchmain.restartidno_suserforalluser

                      From @mdffrom.dbo.branchmain  frombranchmain	 
                	  inner JOIN branchmain ON branchmain.idbranch=frombranchmain.idbranch
                "
                    ' SET IDENTITY_INSERT lets this insert keep the server's idbranch values, so
                    ' branch keys match across both databases. SQL Server allows it ON for only
                    ' one table per session, so it must be switched OFF here before the branch
                    ' insert turns it ON for dbo.branch. The insert copies more columns than the
                    ' update above. Columns such as clintid, tokenpin or the issuer fields
                    ' therefore arrive only with new rows.
                    strcmd &= " 
                
                SET IDENTITY_INSERT dbo.branchmain ON;

INSERT INTO dbo.branchmain (
       [idbranch]
      ,[fbranch]
      ,[fadres]
      ,[fvis]
      ,[fnote]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[iduser]
      ,[dateentry]
      ,[clintid]
      ,[clintsecret]
      ,[tokenpin]
      ,[branchid_issuer]
      ,[country_issuer]
      ,[governate_issuer]
      ,[regioncity_issuer]
      ,[street_issuer]
      ,[buildingnumber_issuer]
      ,[id_issuer]
      ,[name_issuer]
      ,[taxpayerActivityCode]
      ,[urltaxapilogin]
      ,[urltaxapiintegrations]
      ,[signaturecompanycode]
      ,[tokensernum]
      ,[google_drive_clientid]
      ,[google_drive_clientsecret]
      ,[sendgrid_api_client]
      ,[hoursallowforsentotax]
      ,[deftype_receiver]
      ,[internationaldialingkeys]
      ,[restartidno_suserforalluser]
)
SELECT
       src.[idbranch]
      ,src.[fbranch]
      ,src.[fadres]
      ,src.[fvis]
      ,src.[fnote]
      ,src.[deleted]
      ,src.[iduserdeleted]
      ,src.[datedeleted]
      ,src.[iduser]
      ,src.[dateentry]
      ,src.[clintid]
      ,src.[clintsecret]
      ,src.[tokenpin]
      ,src.[branchid_issuer]
      ,src.[country_issuer]
      ,src.[governate_issuer]
      ,src.[regioncity_issuer]
      ,src.[street_issuer]
      ,src.[buildingnumber_issuer]
      ,src.[id_issuer]
      ,src.[name_issuer]
      ,src.[taxpayerActivityCode]
      ,src.[urltaxapilogin]
      ,src.[urltaxapiintegrations]
      ,src.[signaturecompanycode]
      ,src.[tokensernum]
      ,src.[google_drive_clientid]
      ,src.[google_drive_clientsecret]
      ,src.[sendgrid_api_client]
      ,src.[hoursallowforsentotax]
      ,src.[deftype_receiver]
      ,src.[internationaldialingkeys]
      ,src.[restartidno_suserforalluser]
FROM @mdffrom.dbo.branchmain AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.branchmain AS dest
    WHERE dest.idbranch = src.idbranch
);

SET IDENTITY_INSERT dbo.branchmain OFF;

                
                "
                    ' branch rows are matched by id alone. The update also overwrites
                    ' idprogramitems and idbranch on the matched local rows, so a branch row can
                    ' move to the server's program or branch values.
                    strcmd &= " 
                	  
                UPDATE branch SET
                       idprogramitems=frombranch.idprogramitems
                      ,idbranch=frombranch.idbranch
                      ,iddefcurrancy=frombranch.iddefcurrancy
                      ,fcodebranch=frombranch.fcodebranch
                      ,fadres=frombranch.fadres
                      ,fvis=frombranch.fvis
                      ,fnote=frombranch.fnote
                      ,fprogdatefrom=frombranch.fprogdatefrom
                      ,fprogdateend=frombranch.fprogdateend
                      ,fdateclosed=frombranch.fdateclosed
                      ,fdatefrom=frombranch.fdatefrom
                      ,fdateto=frombranch.fdateto
                      ,deleted=frombranch.deleted
                      ,datedeleted=frombranch.datedeleted
                      ,dateentry=frombranch.dateentry
                      From @mdffrom.dbo.branch  frombranch	 
                	  inner JOIN branch ON branch.id=frombranch.id
                "
                    ' Same identity handling as branchmain: the server's id values are kept and
                    ' IDENTITY_INSERT is turned off again at the end. This is the last
                    ' IDENTITY_INSERT in the batch. stor and the later tables insert their key
                    ' columns directly.
                    strcmd &= " 
                SET IDENTITY_INSERT dbo.branch ON;

INSERT INTO dbo.branch (
    [id],
    [idprogramitems],
    [idbranch],
    [iddefcurrancy],
    [fcodebranch],
    [fadres],
    [fvis],
    [fnote],
    [fprogdatefrom],
    [fprogdateend],
    [fdateclosed],
    [fdatefrom],
    [fdateto],
    [deleted],
    [datedeleted],
    [dateentry]
)
SELECT
    src.[id],
    src.[idprogramitems],
    src.[idbranch],
    src.[iddefcurrancy],
    src.[fcodebranch],
    src.[fadres],
    src.[fvis],
    src.[fnote],
    src.[fprogdatefrom],
    src.[fprogdateend],
    src.[fdateclosed],
    src.[fdatefrom],
    src.[fdateto],
    src.[deleted],
    src.[datedeleted],
    src.[dateentry]
FROM @mdffrom.dbo.branch AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.branch AS dest
    WHERE dest.id = src.id
);

SET IDENTITY_INSERT dbo.branch OFF;

                
                "
                    'موقع التخزين
                    strcmd &= " 

UPDATE stor 
	  SET 
       fstor=fromstor.fstor
      ,fmalek=fromstor.fmalek
      ,fvis=fromstor.fvis
      ,fclosed=fromstor.fclosed
      ,fnote=fromstor.fnote
      ,fprinter=fromstor.fprinter
      ,fnew=fromstor.fnew
      ,dateentry=fromstor.dateentry
      From @mdffrom.dbo.stor fromstor
	  inner JOIN stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor
	  WHERE tostor.idprogramitems=@idprogramitems 


	  "
                    ' stor rows are identified by the three-part key idprogramitems, idbranch,
                    ' idstor, the same key the UPDATE above joins on. idcentercost and fexported
                    ' are set only when a row is inserted here and are never refreshed by the
                    ' update.
                    strcmd &= " 

	   INSERT INTO dbo.stor (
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
    [fnew],
    [fexported],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idstor],
    src.[idcentercost],
    src.[fstor],
    src.[fmalek],
    src.[fvis],
    src.[fclosed],
    src.[fnote],
    src.[fprinter],
    src.[fnew],
    src.[fexported],
    src.[dateentry]
FROM @mdffrom.dbo.stor AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.stor AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idstor = src.idstor
);

"
                    ' The cash store and bank updates share one appended string. Both are limited
                    ' to local rows of the current @idprogramitems. bank matches on
                    ' idprogramitems, idbranch, idbank and also overwrites idcentercost, while
                    ' cashstor leaves its idcentercost untouched on existing rows.
                    strcmd &= " 

UPDATE cashstor 
	  SET 
      fcashstor=fromcashstor.fcashstor
      ,fvis=fromcashstor.fvis
      ,fnote=fromcashstor.fnote
      ,dateentry=fromcashstor.dateentry
      FROM @mdffrom.dbo.cashstor fromcashstor
	  inner JOIN cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems 

UPDATE bank 
	  SET 
      idcentercost=frombank.idcentercost
      ,fno_bank=frombank.fno_bank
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
      ,dateentry=frombank.dateentry
      ,fvis=frombank.fvis
      FROM @mdffrom.dbo.bank frombank
	  inner JOIN bank tobank ON 
	  tobank.idprogramitems=frombank.idprogramitems AND tobank.idbranch=frombank.idbranch AND tobank.idbank=frombank.idbank
	  WHERE tobank.idprogramitems=@idprogramitems 


	  "
                    ' fexported is copied only by these inserts, never by the updates, so an
                    ' existing local cash store or bank keeps its own fexported value. Both NOT
                    ' EXISTS checks use the same three-part key as the matching UPDATE.
                    strcmd &= " 

	  INSERT INTO dbo.cashstor (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idcentercost],
    [fcashstor],
    [fvis],
    [fnote],
    [dateentry],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idcentercost],
    src.[fcashstor],
    src.[fvis],
    src.[fnote],
    src.[dateentry],
    src.[fexported]
    
FROM @mdffrom.dbo.cashstor AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.cashstor AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idcashstor = src.idcashstor
);







	  INSERT INTO dbo.bank (
    [idprogramitems],
    [idbranch],
    [idbank],
    [idcentercost],
    [fno_bank],
    [fvisbank],
    [fbank],
    [fbransh],
    [fackind],
    [fphone1],
    [fphone2],
    [fphone3],
    [fphone4],
    [fmail],
    [fnotebank],
    [faddres],
    [fvisa],
    [dateentry],
    [fvis],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idbank],
    src.[idcentercost],
    src.[fno_bank],
    src.[fvisbank],
    src.[fbank],
    src.[fbransh],
    src.[fackind],
    src.[fphone1],
    src.[fphone2],
    src.[fphone3],
    src.[fphone4],
    src.[fmail],
    src.[fnotebank],
    src.[faddres],
    src.[fvisa],
    src.[dateentry],
    src.[fvis],
    src.[fexported]
FROM @mdffrom.dbo.bank AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.bank AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idbank = src.idbank
);



      "

                    ''مجموعات الاشخاص
                    strcmd &= " 

UPDATE groupperson 
	  SET 
       fcodegroupperson=fromgroupperson.fcodegroupperson
	  ,fgroupperson=fromgroupperson.fgroupperson
      ,fnew=fromgroupperson.fnew
      ,dateentry=fromgroupperson.dateentry
      From @mdffrom.dbo.groupperson fromgroupperson
	  inner JOIN groupperson togroupperson ON 
	  togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems 

	  "
                    ' groupperson uses the key idprogramitems, idbranch, idgroupperson. As with
                    ' the other tables, fexported is written only for newly inserted rows.
                    strcmd &= " 

	  INSERT INTO dbo.groupperson (
    [idprogramitems],
    [idbranch],
    [idgroupperson],
    [fcodegroupperson],
    [fgroupperson],
    [fnew],
    [fexported],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idgroupperson],
    src.[fcodegroupperson],
    src.[fgroupperson],
    src.[fnew],
    src.[fexported],
    src.[dateentry]
FROM @mdffrom.dbo.groupperson AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.groupperson AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idgroupperson = src.idgroupperson
);




"
                    ' kindperson is keyed by idprogramitems, idbranch, idkindperson. On existing
                    ' rows only fkindperson, dateentry and fvis are refreshed.
                    strcmd &= " 

      UPDATE kindperson 
	  SET
	  fkindperson=fromkindperson.fkindperson
      ,dateentry=fromkindperson.dateentry
      ,fvis=fromkindperson.fvis
	  From @mdffrom.dbo.kindperson fromkindperson
	  inner JOIN kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems 

	   	  "
                    ' Last statement of the branch batch. Missing person kinds are added with the
                    ' server's key and fexported values.
                    strcmd &= " 

INSERT INTO dbo.kindperson (
    [idprogramitems],
    [idbranch],
    [idkindperson],
    [fkindperson],
    [dateentry],
    [fvis],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idkindperson],
    src.[fkindperson],
    src.[dateentry],
    src.[fvis],
    src.[fexported]
FROM @mdffrom.dbo.kindperson AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.kindperson AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idkindperson = src.idkindperson
);

      "
                    If strcmd <> "" Then

                        ' @mdffrom becomes the four-part prefix. With mdbimportexport = "db1", the
                        ' text @mdffrom.dbo.stor turns into linkedbtnrecv.db1.dbo.stor.
                        strcmd = strcmd.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        ' Gidprogramitems is written into the SQL as literal text, not bound as a
                        ' parameter. A value of 7 turns WHERE
                        ' tostor.idprogramitems=@idprogramitems into WHERE
                        ' tostor.idprogramitems=7.
                        strcmd = strcmd.Replace("@idprogramitems", CStr(Gidprogramitems))
                        strcmd = strcmd.Replace("@idbranch", CStr(Gidbranch))

                        command.CommandText = strcmd
                        ' Emptied before execution so the user batch, which appends with &=, does
                        ' not resend the branch SQL.
                        strcmd = ""
                        ' Sends the whole branch batch in one round trip. The affected-row count
                        ' it returns is not used.
                        command.ExecuteNonQuery()
                    End If


                End If


                If chk_recv_users.Checked = True Then

                    ' createxportbranchremot must return the exact string "ok". Any other result
                    ' ends the handler with txtmsg still empty. Because this Exit Sub leaves from
                    ' inside the Using, reloadoptfromdb is skipped too.
                    If createxportbranchremot() <> "ok" Then
                        Exit Sub

                    End If

                    ' Runs only after the remote check succeeds and before the bulk copy of kind,
                    ' so that order must be kept when adding steps here.
                    updateexportbranchfirsrowkind()

                    ' BulkCopyrecv receives kind as source and target table, the column list, a
                    ' name built from "fexported" and the branch id (Gidbranch = 3 gives
                    ' "fexported3"), two empty strings and "idkind". It runs before the sec batch,
                    ' whose rows carry an idkind value.
                    BulkCopyrecv("kind", "kind", "idkind
                      ,idprogramitems
                      ,fkind
                      ,fEkind
                      ,fvis
                      ,fsort
                      ,iduser
                      ,dateentry
                      ,fresturant 
                      ,freportprinter", "fexported" & Gidbranch, "", "", "idkind")
                    ' The sec UPDATE refreshes every local user that also exists on the server,
                    ' matched on idprogramitems, idbranch and iduser. It has no filter on the
                    ' current program, unlike the sec INSERT further down. Password, admin flag
                    ' and the default store, cash store and currency ids all come from the server
                    ' row. The update runs inside the same transaction as the deletes and inserts
                    ' that follow.
                    strcmd &= " 
BEGIN TRY BEGIN TRANSACTION;
  	   UPDATE sec SET
       idperson=fromsec.idperson
      ,idkind=fromsec.idkind
      ,idcurrancy=fromsec.idcurrancy
      ,idstorin=fromsec.idstorin
      ,idstorout=fromsec.idstorout
      ,idcashstor=fromsec.idcashstor
      ,iduserup=fromsec.iduserup
      ,fadmin=fromsec.fadmin
      ,fuser=fromsec.fuser
      ,fjob=fromsec.fjob
      ,fpass=fromsec.fpass
      ,flastdate=fromsec.flastdate
      ,fcount=fromsec.fcount
      ,fdamag=fromsec.fdamag
      ,flang=fromsec.flang
      ,dateentry=fromsec.dateentry
      ,idpcname=fromsec.idpcname
      ,idstormanf=fromsec.idstormanf
      From @mdffrom.dbo.sec  fromsec	 
	  inner JOIN sec ON sec.idprogramitems=fromsec.idprogramitems AND sec.idbranch=fromsec.idbranch AND sec.iduser=fromsec.iduser 
"
                    ' These DELETEs clear in secbit, secmnu, secopt, bankuser and cashstoruser
                    ' only the users whose rows the inserts below copy from the server. Other
                    ' programs' rows and local users' rows stay. If an insert fails, the
                    ' transaction is rolled back and the error reaches the Catch below.
                    strcmd &= "
-- First, clear related security tables
DELETE FROM secbit WHERE idprogramitems = @programitems AND EXISTS (SELECT 1 FROM @mdffrom.dbo.secbit AS s WHERE s.idprogramitems = secbit.idprogramitems AND s.idbranch = secbit.idbranch AND s.iduser = secbit.iduser);
DELETE FROM secmnu WHERE idprogramitems = @programitems AND EXISTS (SELECT 1 FROM @mdffrom.dbo.secmnu AS s WHERE s.idprogramitems = secmnu.idprogramitems AND s.idbranch = secmnu.idbranch AND s.iduser = secmnu.iduser);
DELETE FROM secopt WHERE idprogramitems = @programitems AND EXISTS (SELECT 1 FROM @mdffrom.dbo.secopt AS s WHERE s.idprogramitems = secopt.idprogramitems AND s.idbranch = secopt.idbranch AND s.iduser = secopt.iduser);
delete FROM bankuser WHERE EXISTS (SELECT 1 FROM @mdffrom.dbo.bankuser AS s WHERE s.idprogramitems = bankuser.idprogramitems AND s.idbranch = bankuser.idbranch AND s.iduser = bankuser.iduser)
delete FROM cashstoruser WHERE EXISTS (SELECT 1 FROM @mdffrom.dbo.cashstoruser AS s WHERE s.idprogramitems = cashstoruser.idprogramitems AND s.idbranch = cashstoruser.idbranch AND s.iduser = cashstoruser.iduser)

-- Now insert new security records
INSERT INTO dbo.sec (
    [idprogramitems],
    [idbranch],
    [iduser],
    [idperson],
    [idkind],
    [idcurrancy],
    [idstorin],
    [idstorout],
    [idcashstor],
    [iduserup],
    [fadmin],
    [fuser],
    [fjob],
    [fpass],
    [flastdate],
    [fcount],
    [fdamag],
    [flang],
    [dateentry],
    [idpcname],
    [idstormanf]
)
SELECT
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[idperson],
    s.[idkind],
    s.[idcurrancy],
    s.[idstorin],
    s.[idstorout],
    s.[idcashstor],
    s.[iduserup],
    s.[fadmin],
    s.[fuser],
    s.[fjob],
    s.[fpass],
    s.[flastdate],
    s.[fcount],
    s.[fdamag],
    s.[flang],
    s.[dateentry],
    s.[idpcname],
    s.[idstormanf]
FROM @mdffrom.dbo.sec AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.sec AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );

"
                    ' Because those users' rows were just cleared, the NOT EXISTS checks here
                    ' match nothing for them. secbit, secmnu and secopt still copy only the current
                    ' @idprogramitems. cashstoruser and bankuser copy every server row.
                    strcmd &= " 

	  INSERT INTO dbo.secbit (
    [idprogramitems],
    [idbranch],
    [iduser],
    [chkbit],
    [chkname]
)
SELECT 
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[chkbit],
    s.[chkname]
FROM @mdffrom.dbo.secbit AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.secbit AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );


INSERT INTO dbo.cashstoruser (
      [idprogramitems],
      [idbranch],
      [idcashstor],
      [iduser]
)
SELECT 
      s.[idprogramitems],
      s.[idbranch],
      s.[idcashstor],
      s.[iduser]
FROM @mdffrom.dbo.cashstoruser AS s
  ;


INSERT INTO dbo.bankuser (
      [idprogramitems],
      [idbranch],
      [idbank],
      [iduser]
)
SELECT 
      s.[idprogramitems],
      s.[idbranch],
      s.[idbank],
      s.[iduser]
FROM @mdffrom.dbo.bankuser AS s
  ;



INSERT INTO dbo.secmnu (
    [idprogramitems],
    [idbranch],
    [iduser],
    [idlang],
    [mnutxt],
    [mnuname],
    [mnuvis],
    [btnprint],
    [btnexport],
    [groupseek],
    [mnutask],
    [btnhiderow],
    [btnsaveconfiggrdonscreen],
    [cmdsave],
    [cmdeditrow],
    [cmddelet],
    [mnulevel1],
    [mnulevel2],
    [mnulevel3],
    [mnulevel4],
    [idprogram],
    [mnusort],
    [formbackcolor]
)
SELECT 
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[idlang],
    s.[mnutxt],
    s.[mnuname],
    s.[mnuvis],
    s.[btnprint],
    s.[btnexport],
    s.[groupseek],
    s.[mnutask],
    s.[btnhiderow],
    s.[btnsaveconfiggrdonscreen],
    s.[cmdsave],
    s.[cmdeditrow],
    s.[cmddelet],
    s.[mnulevel1],
    s.[mnulevel2],
    s.[mnulevel3],
    s.[mnulevel4],
    s.[idprogram],
    s.[mnusort],
    s.[formbackcolor]
FROM @mdffrom.dbo.secmnu AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.secmnu AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );


	  
      
	  

     
	  INSERT INTO secopt (
    [idprogramitems],[idbranch],[iduser],
    [fdaysallowexpdate],[fmoreunit],[fbkg1],[fbkg2],[fbkg3],
    [ffirstunit_w],[ffirstunit_s],[fsearchnamesbyname],[fsearchnamesbycode],
    [fnumnames],[fwidthkind],[fwidthname],[fwidthcolor],[fwidthsize],[fwidthfarz],
    [fnumdim],[fnum],[fdep],[fwid],[fhig],[fdarb],[fprnum],
    [fcelingconvertquntitytonum],[frecordgardactin],[frecordprgardact],[fpr_spolicy],
    [fmaneronlosssale],[fdecqu],[fcelingdecqu],[fdecpr],[fcelingdecpr],[fdecnum],[fcelingdecnum],
    [fdecprcent],[fcelingdecprcent],[fdectot],[fcelingdectot],
    [fpr_byqu_s_dis_or_pr_r],[fautocalcunitspr_r],[finputpr_s],[finputpr_r],[ftaxp],
    [fdeliverypward],[fdeliverypsadr],[fdiscountpward],[fdiscountpsadr],
    [fdiscountoverpward],[fdiscountoverpsadr],[fnpr_r],[fpr_rpolicy],
    [fratpr_r1],[fratpr_r2],[fratpr_r3],[fratpr_r4],[fratpr_r5],
    [frat_gomhor],[frat_mandob],[fsalfromnpr_r],[fshownpr_rforgomhoronsadr],
    [fefect_s],[fpdis_s1],[fpdis_s2],[fpdis_s3],[fpdis_s4],[fpdis_s5],
    [fpotherdis_s],[fpdis_w],[fefect_w],[fpotherdis_w],
    [fsearchpersonbyname],[fallowchangmandobbeforesal],[fallowchangmandobaftersal],
    [ffixnamesindef],[ffixkindindef],[ffixkindinward],[ffixkindinsadr],
    [ffixcolorindef],[ffixcolorinward],[ffixcolorinsadr],
    [foptprinteznward],[foptprinteznsadr],[fdbwarn],
    [fgrdheaderfont],[fgrdfooterfont],[fgroupcolor],[fgrdcolor1],[fgrdcolor2],
    [fgrdprcolor1],[fgrdprcolor2],[fgrdheaderColor],[fgrdfooterColor],
    [fcombin],[fshowtoolshort],[fchangstorinmanf],[fmergnotewithname],[fserviceprestsadr],
    [fwidthflowkind],[fwidthflowname],[fwidthflowcolor],[fwidthflowsize],
    [fwidthbtn],[fhigflowkind],[fhigflowname],[fhigflowcolor],[fhigflowsize],[fhigbtn],
    fsadrfirstidno_s,fcompanyemail,fcompanyemailhost,fcompanyemailpass,fadminemail,
    fwritedimfromsanfno,fbackupfoldernetwork,fbackupeveryminute,fmaxnumininvo,
    fpasscloseshift,foptreportformdef,fhigbtnkindname,fwidthbtnkindname,
    ftaxp_w,ftaxp_s,foptsavegardact,foptbarcodeformdef,fpersonautowriteinsadr,
    fdecquun2,fdecprcurrancy
)
SELECT 
    fromsecopt.[idprogramitems],fromsecopt.[idbranch],fromsecopt.[iduser],
    fromsecopt.[fdaysallowexpdate],fromsecopt.[fmoreunit],fromsecopt.[fbkg1],fromsecopt.[fbkg2],fromsecopt.[fbkg3],
    fromsecopt.[ffirstunit_w],fromsecopt.[ffirstunit_s],fromsecopt.[fsearchnamesbyname],fromsecopt.[fsearchnamesbycode],
    fromsecopt.[fnumnames],fromsecopt.[fwidthkind],fromsecopt.[fwidthname],fromsecopt.[fwidthcolor],fromsecopt.[fwidthsize],fromsecopt.[fwidthfarz],
    fromsecopt.[fnumdim],fromsecopt.[fnum],fromsecopt.[fdep],fromsecopt.[fwid],fromsecopt.[fhig],fromsecopt.[fdarb],fromsecopt.[fprnum],
    fromsecopt.[fcelingconvertquntitytonum],fromsecopt.[frecordgardactin],fromsecopt.[frecordprgardact],fromsecopt.[fpr_spolicy],
    fromsecopt.[fmaneronlosssale],fromsecopt.[fdecqu],fromsecopt.[fcelingdecqu],fromsecopt.[fdecpr],fromsecopt.[fcelingdecpr],
    fromsecopt.[fdecnum],fromsecopt.[fcelingdecnum],fromsecopt.[fdecprcent],fromsecopt.[fcelingdecprcent],
    fromsecopt.[fdectot],fromsecopt.[fcelingdectot],
    fromsecopt.[fpr_byqu_s_dis_or_pr_r],fromsecopt.[fautocalcunitspr_r],fromsecopt.[finputpr_s],fromsecopt.[finputpr_r],fromsecopt.[ftaxp],
    fromsecopt.[fdeliverypward],fromsecopt.[fdeliverypsadr],fromsecopt.[fdiscountpward],fromsecopt.[fdiscountpsadr],
    fromsecopt.[fdiscountoverpward],fromsecopt.[fdiscountoverpsadr],fromsecopt.[fnpr_r],fromsecopt.[fpr_rpolicy],
    fromsecopt.[fratpr_r1],fromsecopt.[fratpr_r2],fromsecopt.[fratpr_r3],fromsecopt.[fratpr_r4],fromsecopt.[fratpr_r5],
    fromsecopt.[frat_gomhor],fromsecopt.[frat_mandob],fromsecopt.[fsalfromnpr_r],fromsecopt.[fshownpr_rforgomhoronsadr],
    fromsecopt.[fefect_s],fromsecopt.[fpdis_s1],fromsecopt.[fpdis_s2],fromsecopt.[fpdis_s3],fromsecopt.[fpdis_s4],fromsecopt.[fpdis_s5],
    fromsecopt.[fpotherdis_s],fromsecopt.[fpdis_w],fromsecopt.[fefect_w],fromsecopt.[fpotherdis_w],
    fromsecopt.[fsearchpersonbyname],fromsecopt.[fallowchangmandobbeforesal],fromsecopt.[fallowchangmandobaftersal],
    fromsecopt.[ffixnamesindef],fromsecopt.[ffixkindindef],fromsecopt.[ffixkindinward],fromsecopt.[ffixkindinsadr],
    fromsecopt.[ffixcolorindef],fromsecopt.[ffixcolorinward],fromsecopt.[ffixcolorinsadr],
    fromsecopt.[foptprinteznward],fromsecopt.[foptprinteznsadr],fromsecopt.[fdbwarn],
    fromsecopt.[fgrdheaderfont],fromsecopt.[fgrdfooterfont],fromsecopt.[fgroupcolor],fromsecopt.[fgrdcolor1],fromsecopt.[fgrdcolor2],
    fromsecopt.[fgrdprcolor1],fromsecopt.[fgrdprcolor2],fromsecopt.[fgrdheaderColor],fromsecopt.[fgrdfooterColor],
    fromsecopt.[fcombin],fromsecopt.[fshowtoolshort],fromsecopt.[fchangstorinmanf],fromsecopt.[fmergnotewithname],fromsecopt.[fserviceprestsadr],
    fromsecopt.[fwidthflowkind],fromsecopt.[fwidthflowname],fromsecopt.[fwidthflowcolor],fromsecopt.[fwidthflowsize],
    fromsecopt.[fwidthbtn],fromsecopt.[fhigflowkind],fromsecopt.[fhigflowname],fromsecopt.[fhigflowcolor],fromsecopt.[fhigflowsize],fromsecopt.[fhigbtn],
    fromsecopt.fsadrfirstidno_s,fromsecopt.fcompanyemail,fromsecopt.fcompanyemailhost,fromsecopt.fcompanyemailpass,fromsecopt.fadminemail,
    fromsecopt.fwritedimfromsanfno,fromsecopt.fbackupfoldernetwork,fromsecopt.fbackupeveryminute,fromsecopt.fmaxnumininvo,
    fromsecopt.fpasscloseshift,fromsecopt.foptreportformdef,fromsecopt.fhigbtnkindname,fromsecopt.fwidthbtnkindname,
    fromsecopt.ftaxp_w,fromsecopt.ftaxp_s,fromsecopt.foptsavegardact,fromsecopt.foptbarcodeformdef,fromsecopt.fpersonautowriteinsadr,
    fromsecopt.fdecquun2,fromsecopt.fdecprcurrancy
FROM @mdffrom.dbo.secopt AS fromsecopt
WHERE fromsecopt.idprogramitems = @idprogramitems
AND NOT EXISTS (
    SELECT 1
    FROM secopt AS t
    WHERE t.idprogramitems = fromsecopt.idprogramitems
      AND t.idbranch = fromsecopt.idbranch
      AND t.iduser = fromsecopt.iduser
);
COMMIT TRANSACTION;
END TRY
BEGIN CATCH
    ROLLBACK TRANSACTION;
    THROW;
END CATCH;
 "

                    If strcmd <> "" Then

                        strcmd = strcmd.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        strcmd = strcmd.Replace("@idprogramitems", CStr(Gidprogramitems))
                        strcmd = strcmd.Replace("@idbranch", CStr(Gidbranch))
                        ' @programitems is the only real SQL parameter in either batch, and only
                        ' the three DELETEs use it. It survives the replacements above because
                        ' "@idprogramitems" is not a substring of "@programitems". The branch
                        ' batch ran without parameters, so the collection holds just this one.
                        command.Parameters.AddWithValue("@programitems", Gidprogramitems)
                        command.CommandText = strcmd
                        strcmd = ""
                        ' One ExecuteNonQuery sends the whole transaction. A THROW from the T-SQL
                        ' CATCH block surfaces here as an exception, which the VB Catch below
                        ' reports.
                        command.ExecuteNonQuery()
                    End If
                End If

                ' The button's own caption is written to txtmsg as the completion message. This
                ' line is reached only if every batch that ran finished without throwing.
                txtmsg.Text = btnrecvconfig.Text


            Catch ex As Exception
                ' Message and Source are joined with a space. The exception is not rethrown, so
                ' execution continues past End Using to reloadoptfromdb.
                txtmsg.Text = ex.Message & " " & ex.Source

            End Try
        End Using

        ' Runs after the connection has closed, both on success and after a caught error, but
        ' never on the early Exit Sub paths above.
        reloadoptfromdb()
    End Sub


End Class
