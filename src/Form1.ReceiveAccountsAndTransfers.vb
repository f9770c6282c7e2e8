' Copies cost and earn groups and items, stores, cash stores, accked rows and inter-branch
' transfers from a database reached through the linked server linkedbtnrecv into the local
' database named by localcomp. recv builds the SQL as text and runs it as two batches on one
' connection. The first batch walks each table in turn. When chkupdaterecv is checked it first
' overwrites local rows that match remote keys, then it inserts remote rows whose keys are missing
' locally, with groups copied before their items. The second batch adds missing accked rows and
' swaps in other branches' transfers inside a transaction. Placeholders are replaced with
' mdbimportexport, Gidprogramitems and Gidbranch before each batch runs, and any exception stops
' the rest and is appended to txtmsgrecv.
Imports System.Data.SqlClient
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the two batches in order on one connection. If the first ExecuteNonQuery throws,
    ''' control jumps to the Catch, so the accked and transfer batch is skipped for that call.
    ''' </summary>
    Sub recv()
        ' The Using block closes and disposes the connection whether the batches succeed or the
        ' Catch handles an error.
        Using sqlcn As New SqlConnection(localcomp)
            Try
            sqlcn.Open()
            Dim comm As SqlCommand =
            sqlcn.CreateCommand()
            ' A 300-second default applies unless the textbox holds a number. For example, "600"
            ' gives 600 seconds, while "abc" or an empty box keeps 300. A value of 0 lets
            ' SqlCommand wait without limit.
            comm.CommandTimeout = 300
            If IsNumeric(txttimeoutsendrecv.Text) = True Then
                ' The assignment relies on implicit conversion from the textbox string to the
                ' Integer property. Any text that IsNumeric accepts is converted this way.
                comm.CommandTimeout = txttimeoutsendrecv.Text
            End If
                comm.Connection = sqlcn

                ' One string accumulates every statement of the first batch, so the whole batch is
                ' sent in a single ExecuteNonQuery. No explicit transaction wraps it, so
                ' statements that completed before an error stay applied.
                Dim sqlstring As String = ""
                ' The optional UPDATEs are always placed before the INSERT for the same table.
                ' That way they only overwrite rows that already existed locally, and rows
                ' inserted just afterwards carry the remote values already. Example: remote
                ' costgroup ids 1, 2 and 3 against local ids 1 and 2 gives updates to 1 and 2,
                ' then an insert of 3 only.
                If chkupdaterecv.Checked = True Then
                    ' T-SQL UPDATE ... FROM with an inner join touches only local rows whose
                    ' idcostgroup also exists remotely. Rows that exist only locally keep their
                    ' values.
                    sqlstring = sqlstring & " 
UPDATE costgroup SET
	   fcostgrouparb=fromcostgroup.fcostgrouparb
      ,fcostgroupeng=fromcostgroup.fcostgroupeng
      ,fvis=fromcostgroup.fvis
      ,fnote=fromcostgroup.fnote
      ,dateentry=fromcostgroup.dateentry
      ,fld=fromcostgroup.fld
      From @mdffrom.dbo.costgroup  fromcostgroup	 
	  inner JOIN costgroup ON costgroup.idcostgroup=fromcostgroup.idcostgroup 

"
                End If
                ' SQL Server lets only one table per session have IDENTITY_INSERT ON at a time.
                ' That is why each insert is wrapped in its own ON/OFF pair, which lets explicit
                ' identity values be written so remote ids are kept unchanged.
                sqlstring = sqlstring & " 

SET IDENTITY_INSERT costgroup ON;

INSERT INTO costgroup (
    [idcostgroup],
    [fcostgrouparb],
    [fcostgroupeng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromcostgroup.[idcostgroup],
    fromcostgroup.[fcostgrouparb],
    fromcostgroup.[fcostgroupeng],
    fromcostgroup.[fvis],
    fromcostgroup.[fnote],
    fromcostgroup.[dateentry],
    fromcostgroup.[fld]
FROM @mdffrom.dbo.costgroup AS fromcostgroup
WHERE NOT EXISTS (
    SELECT 1
    FROM costgroup AS t
    WHERE t.idcostgroup = fromcostgroup.idcostgroup
);

SET IDENTITY_INSERT costgroup OFF;


"
                ' This update matches items on both idcostgroup and idcostitems, so an item is
                ' overwritten only when both keys agree.
                If chkupdaterecv.Checked = True Then
                    sqlstring = sqlstring & " 
UPDATE costitems SET
       fcostitems=fromcostitems.fcostitems
      ,fcostitemseng=fromcostitems.fcostitemseng
      ,fvis=fromcostitems.fvis
      ,fnote=fromcostitems.fnote
      ,dateentry=fromcostitems.dateentry
      ,fld=fromcostitems.fld
      From @mdffrom.dbo.costitems  fromcostitems	 
	  inner JOIN costitems ON costitems.idcostgroup=fromcostitems.idcostgroup AND costitems.idcostitems=fromcostitems.idcostitems
"
                End If
                ' The NOT EXISTS test compares only idcostitems. A remote item whose idcostitems
                ' is already used locally, even under a different idcostgroup, is therefore not
                ' inserted. It runs after the costgroup insert, so any new remote group row is
                ' already present locally when its items arrive.
                sqlstring = sqlstring & " 

SET IDENTITY_INSERT costitems ON;

INSERT INTO costitems (
    [idcostgroup],
    [idcostitems],
    [fcostitems],
    [fcostitemseng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromcostitems.[idcostgroup],
    fromcostitems.[idcostitems],
    fromcostitems.[fcostitems],
    fromcostitems.[fcostitemseng],
    fromcostitems.[fvis],
    fromcostitems.[fnote],
    fromcostitems.[dateentry],
    fromcostitems.[fld]
FROM @mdffrom.dbo.costitems AS fromcostitems
WHERE NOT EXISTS (
    SELECT 1
    FROM costitems AS t
    WHERE t.idcostitems = fromcostitems.idcostitems
);

SET IDENTITY_INSERT costitems OFF;








"




                ' Earn groups follow the same update-then-insert pattern as cost groups, keyed on
                ' idearngroup alone.
                If chkupdaterecv.Checked = True Then
                    sqlstring = sqlstring & " 
	  
UPDATE earngroup SET
	   fearngrouparb=fromearngroup.fearngrouparb
      ,fearngroupeng=fromearngroup.fearngroupeng
      ,fvis=fromearngroup.fvis
      ,fnote=fromearngroup.fnote
      ,dateentry=fromearngroup.dateentry
      ,fld=fromearngroup.fld
      From @mdffrom.dbo.earngroup  fromearngroup	 
	  inner JOIN earngroup ON earngroup.idearngroup=fromearngroup.idearngroup 
"

                End If

                ' Inserts remote earn groups missing by idearngroup, keeping the remote identity
                ' values under the same IDENTITY_INSERT wrapping as costgroup.
                sqlstring = sqlstring & " 

SET IDENTITY_INSERT earngroup ON;

INSERT INTO earngroup (
    [idearngroup],
    [fearngrouparb],
    [fearngroupeng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromearngroup.[idearngroup],
    fromearngroup.[fearngrouparb],
    fromearngroup.[fearngroupeng],
    fromearngroup.[fvis],
    fromearngroup.[fnote],
    fromearngroup.[dateentry],
    fromearngroup.[fld]
FROM @mdffrom.dbo.earngroup AS fromearngroup
WHERE NOT EXISTS (
    SELECT 1
    FROM earngroup AS t
    WHERE t.idearngroup = fromearngroup.idearngroup
);

SET IDENTITY_INSERT earngroup OFF;

"
                ' The update matches earn items on idearngroup and idearnitems together, like the
                ' costitems update.
                If chkupdaterecv.Checked = True Then
                    sqlstring = sqlstring & " 
	  
UPDATE earnitems SET
       fearnitems=fromearnitems.fearnitems
      ,fearnitemseng=fromearnitems.fearnitemseng
      ,fvis=fromearnitems.fvis
      ,fnote=fromearnitems.fnote
      ,dateentry=fromearnitems.dateentry
      ,fld=fromearnitems.fld
      From @mdffrom.dbo.earnitems  fromearnitems	 
	  inner JOIN earnitems ON earnitems.idearngroup=fromearnitems.idearngroup AND earnitems.idearnitems=fromearnitems.idearnitems
"

                End If

                ' As with costitems, missing rows are detected by idearnitems alone. It runs after
                ' the earngroup insert, so new parent groups are in place first.
                sqlstring = sqlstring & " 

SET IDENTITY_INSERT earnitems ON;

INSERT INTO earnitems (
    [idearngroup],
    [idearnitems],
    [fearnitems],
    [fearnitemseng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromearnitems.[idearngroup],
    fromearnitems.[idearnitems],
    fromearnitems.[fearnitems],
    fromearnitems.[fearnitemseng],
    fromearnitems.[fvis],
    fromearnitems.[fnote],
    fromearnitems.[dateentry],
    fromearnitems.[fld]
FROM @mdffrom.dbo.earnitems AS fromearnitems
WHERE NOT EXISTS (
    SELECT 1
    FROM earnitems AS t
    WHERE t.idearnitems = fromearnitems.idearnitems
);

SET IDENTITY_INSERT earnitems OFF;

"

                ' When the global flag is set, every IDENTITY_INSERT statement added so far is cut
                ' out of the batch, so the four inserts run without them. The stor, cashstor and
                ' later statements contain none, so placing this step here still covers all of
                ' them.
                If GchkremoveIDENTITY_INSERT = True Then

                    ' String.Replace matches case and text exactly. Each pattern must stay
                    ' identical to the statement text above, or that statement survives. The
                    ' trailing semicolon after each removed statement is left in place.
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT costgroup ON", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT costgroup OFF", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT costitems ON", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT costitems OFF", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT earngroup ON", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT earngroup OFF", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT earnitems ON", "")
                    sqlstring = sqlstring.Replace("SET IDENTITY_INSERT earnitems OFF", "")


                End If
                ' Stores are keyed on the three columns idprogramitems, idbranch and idstor. The
                ' SET list assigns these key columns the same values they were joined on, so only
                ' the other columns actually change.
                If chkupdaterecv.Checked = True Then
                    sqlstring = sqlstring & " 
                	  
                UPDATE stor SET
                       idprogramitems=fromstor.idprogramitems
                      ,idbranch=fromstor.idbranch
                      ,idstor=fromstor.idstor
                      ,idcentercost=fromstor.idcentercost
                      ,fstor=fromstor.fstor
                      ,fmalek=fromstor.fmalek
                      ,fvis=fromstor.fvis
                      ,fclosed=fromstor.fclosed
                      ,fnote=fromstor.fnote
                      ,fprinter=fromstor.fprinter
                      ,iduser=fromstor.iduser
                      ,fnew=fromstor.fnew
                      ,fexported=fromstor.fexported
                      ,dateentry     =fromstor.dateentry      
                      From @mdffrom.dbo.stor  fromstor	 
                	  inner JOIN stor ON stor.idprogramitems=fromstor.idprogramitems AND stor.idbranch=fromstor.idbranch AND stor.idstor=fromstor.idstor
                "
                End If
                ' No IDENTITY_INSERT is used here. A store row is inserted only when no local row
                ' matches on all three key columns.
                sqlstring = sqlstring & " 
                
                INSERT INTO stor (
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
    fromstor.[idprogramitems],
    fromstor.[idbranch],
    fromstor.[idstor],
    fromstor.[idcentercost],
    fromstor.[fstor],
    fromstor.[fmalek],
    fromstor.[fvis],
    fromstor.[fclosed],
    fromstor.[fnote],
    fromstor.[fprinter],
    fromstor.[iduser],
    fromstor.[fnew],
    fromstor.[fexported],
    fromstor.[dateentry]
FROM @mdffrom.dbo.stor AS fromstor
WHERE NOT EXISTS (
    SELECT 1
    FROM stor AS t
    WHERE t.idprogramitems = fromstor.idprogramitems
      AND t.idbranch = fromstor.idbranch
      AND t.idstor = fromstor.idstor
);
 
                
                
                
                
                
                
                "
                ' Cash stores use the same three-part key pattern as stor, with idcashstor in
                ' place of idstor.
                If chkupdaterecv.Checked = True Then
                    sqlstring = sqlstring & " UPDATE cashstor SET
                       idprogramitems=fromcashstor.idprogramitems
                      ,idbranch=fromcashstor.idbranch
                      ,idcashstor=fromcashstor.idcashstor
                      ,idcentercost=fromcashstor.idcentercost
                      ,fcashstor=fromcashstor.fcashstor
                      ,fvis=fromcashstor.fvis
                      ,fnote=fromcashstor.fnote
                      ,iduser=fromcashstor.iduser
                      ,dateentry=fromcashstor.dateentry
                      From @mdffrom.dbo.cashstor  fromcashstor	 
                	  inner JOIN cashstor ON cashstor.idprogramitems=fromcashstor.idprogramitems AND cashstor.idbranch=fromcashstor.idbranch AND cashstor.idcashstor=fromcashstor.idcashstor
                "
                End If
                ' Inserts remote cash stores missing on the three-part key, with no identity
                ' handling.
                sqlstring = sqlstring & " 
INSERT INTO cashstor (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idcentercost],
    [fcashstor],
    [fvis],
    [fnote],
    [iduser],
    [dateentry]
)
SELECT
    fromcashstor.[idprogramitems],
    fromcashstor.[idbranch],
    fromcashstor.[idcashstor],
    fromcashstor.[idcentercost],
    fromcashstor.[fcashstor],
    fromcashstor.[fvis],
    fromcashstor.[fnote],
    fromcashstor.[iduser],
    fromcashstor.[dateentry]
FROM @mdffrom.dbo.cashstor AS fromcashstor
WHERE NOT EXISTS (
    SELECT 1
    FROM cashstor AS c
    WHERE c.idprogramitems = fromcashstor.idprogramitems
      AND c.idbranch = fromcashstor.idbranch
      AND c.idcashstor = fromcashstor.idcashstor
);

                "

                ' The insert statements are appended unconditionally, so sqlstring is never empty
                ' at this point and the first batch runs on every call.
                If sqlstring <> "" Then
                    ' Turns each @mdffrom.dbo.table reference into a four-part name through the
                    ' linked server. For example, if mdbimportexport held X, @mdffrom.dbo.stor
                    ' would become linkedbtnrecv.X.dbo.stor.
                    sqlstring = sqlstring.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    ' The values are pasted into the SQL text rather than passed as SqlParameters,
                    ' so they appear as literals in the executed statements.
                    sqlstring = sqlstring.Replace("@idprogramitems", Gidprogramitems)
                    sqlstring = sqlstring.Replace("@idbranch", Gidbranch)
                    comm.CommandText = sqlstring
                    ' Clearing the string here keeps the first batch from being sent a second time
                    ' when the next batch is appended and executed.
                    sqlstring = ""
                    ' Returns only after the whole first batch finishes or throws. A throw skips
                    ' everything below in the Try.
                    comm.ExecuteNonQuery()

                End If

                ' The accked insert sits ahead of the BEGIN TRY block, so it is not part of that
                ' transaction. A rollback in the CATCH leaves accked rows added here in place.
                ' Missing rows are found on the key idprogramitems, idbranch and idaccked.
                sqlstring = sqlstring & "
INSERT INTO dbo.accked (
   [idprogramitems],
   [idbranch],
   [idaccked],
   [facckedcode],
   [fdate],
   [fld],
   [facckedshort],
   [faccked],
   [facckedmanual],
   [autoked],
   [posted],
   [iduser],
   [dateentry],
   [printedcount],
   [iduserprinted],
   [dateeprinted],
   [deleted],
   [iduserdeleted],
   [datedeleted]
)
SELECT
   f.[idprogramitems],
   f.[idbranch],
   f.[idaccked],
   f.[facckedcode],
   f.[fdate],
   f.[fld],
   f.[facckedshort],
   f.[faccked],
   f.[facckedmanual],
   f.[autoked],
   f.[posted],
   f.[iduser],
   f.[dateentry],
   f.[printedcount],
   f.[iduserprinted],
   f.[dateeprinted],
   f.[deleted],
   f.[iduserdeleted],
   f.[datedeleted]
FROM @mdffrom.dbo.accked AS f
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.accked AS t
    WHERE t.idprogramitems = f.idprogramitems
      AND t.idbranch = f.idbranch
      AND t.idaccked = f.idaccked
);
	   
    "

                ' For this idprogramitems, every local transfer belonging to another branch is
                ' deleted and reloaded from the remote copy. Rows of the local branch (Gidbranch)
                ' are never touched. editedtransstorbranch is cleared for other branches and not
                ' refilled here. Transfer lines must be deleted before their invo_transstorbranch
                ' headers, because the line filter reads the header rows. The WHERE on the joined
                ' header makes the left join act as an inner join, so lines with no header are
                ' neither deleted nor copied. Headers are inserted before lines, in the same order
                ' as the deletes. Columns given as Null, such as iduser and idaccked, are not
                ' carried over. If the CATCH runs, it rolls back the deletes so the old local
                ' transfers remain, and THROW raises the error again so that it reaches
                ' txtmsgrecv.
                sqlstring = sqlstring & "
    BEGIN TRY
    BEGIN TRANSACTION;

    DELETE from editedtransstorbranch WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch
    DELETE from transstorbranch FROM transstorbranch 
	  left join invo_transstorbranch on invo_transstorbranch.idprogramitems=transstorbranch.idprogramitems AND invo_transstorbranch.idbranch=transstorbranch.idbranch AND invo_transstorbranch.idno_s=transstorbranch.idno_s
	  WHERE invo_transstorbranch.idprogramitems=@idprogramitems AND invo_transstorbranch.idbranch<>@idbranch
	  DELETE from invo_transstorbranch WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch

	  INSERT INTO invo_transstorbranch (
[idprogramitems]
      ,[idbranch]
      ,[idno_s]
      ,[idcentercost]
      ,[idaccked]
      ,[posted]
      ,[idperson]
      ,[idpersonaccount]
      ,[idmandob]
      ,[fmostalem]
      ,[fno_i]
      ,[fdate]
      ,[fnote]
      ,[idcashstor]
      ,[idcurrancy]
      ,[idcustdy]
      ,[idpersonaccountcustdy]
      ,[idno_recpt]
      ,[famount]
      ,[famountback]
      ,[fprcurrancy]
      ,[fdiscountp]
      ,[fdiscount]
      ,[fdiscountoverp]
      ,[fdiscountover]
      ,[fdelivery]
      ,[fdeliveryp]
      ,[fmoto]
      ,[fmotop]
      ,[fprinted]
      ,[idcurrancyinvo]
      ,[fprcurrancyinvo]
      ,[iduser]
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[idbank]
      ,[famountvisa]
      ,[idcurrancyvisa]
      ,[fprcurrancyvisa]
      ,[fvisa]
      ,[fcoststepsdateclosed]
      ,[runperiod]
      ,[ftaxp]
      ,[ftax]
      ,[fclosed]
      ,[firstked]
) 
      
      SELECT
	 [idprogramitems]
      ,[idbranch]
      ,[idno_s]
      ,Null
      ,Null
      ,[posted]
      ,Null
      ,Null
      ,Null
      ,[fmostalem]
      ,[fno_i]
      ,[fdate]
      ,[fnote]
      ,[idcashstor]
      ,[idcurrancy]
      ,[idcustdy]
      ,[idpersonaccountcustdy]
      ,[idno_recpt]
      ,[famount]
      ,[famountback]
      ,[fprcurrancy]
      ,[fdiscountp]
      ,[fdiscount]
      ,[fdiscountoverp]
      ,[fdiscountover]
      ,[fdelivery]
      ,[fdeliveryp]
      ,[fmoto]
      ,[fmotop]
      ,[fprinted]
      ,[idcurrancyinvo]
      ,[fprcurrancyinvo]
      ,Null
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[deleted]
      ,Null
      ,[datedeleted]
      ,Null
      ,[famountvisa]
      ,[idcurrancyvisa]
      ,[fprcurrancyvisa]
      ,[fvisa]
      ,[fcoststepsdateclosed]
      ,[runperiod]
      ,[ftaxp]
      ,[ftax]
      ,[fclosed]
      ,[firstked]
	 FROM @mdffrom.dbo.invo_transstorbranch frominvo_transstorbranch
	 WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch
	  
	  INSERT INTO transstorbranch (
[idprogramitems]
      ,[idbranch]
      ,[idtransstorbranch]
      ,[idcentercost]
      ,[idcentercost2]
      ,[idno_s]
      ,[idstor]
      ,[idbranchtrans]
      ,[idstortrans]
      ,[iddet]
      ,[idunit]
      ,[idexpdate]
      ,[fbkg]
      ,[fwight]
      ,[fnumdim]
      ,[fnum]
      ,[fdep]
      ,[fwid]
      ,[fhig]
      ,[fdarb]
      ,[fprnum]
      ,[fquntity]
      ,[fbouns]
      ,[fqtow]
      ,[fpr_items]
      ,[fpr_c]
      ,[fpr_sd]
      ,[fefect]
      ,[fpdis]
      ,[fpotherdis]
      ,[fpr_s]
      ,[fpr_s2]
      ,[fp_mandob]
      ,[fcomation_mandob]
      ,[fpvtax]
      ,[fvtax]
      ,[fprinted]
      ,[fclosed]
      ,[fdatein]
      ,[fdateout]
      ,[fdet]
      ,[iduser]
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[fbkgun1]
      ,[fbkgun2]
      ,[fbkgun3]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[fratpr_c]
      ,[fprward]
      ,[firstked]
      ,[fflow]
      ,[notificationadd]
      ,[notificationedited]
      ,[endperiodidbranch]
      ,[endperiodidbranchtrans]
) 
      
      SELECT
	  fromtransstorbranch.idprogramitems
      ,fromtransstorbranch.idbranch
      ,[idtransstorbranch]
      ,fromtransstorbranch.idcentercost
      ,[idcentercost2]
      ,fromtransstorbranch.idno_s
      ,[idstor]
      ,[idbranchtrans]
      ,[idstortrans]
      ,[iddet]
      ,[idunit]
      ,[idexpdate]
      ,[fbkg]
      ,[fwight]
      ,[fnumdim]
      ,[fnum]
      ,[fdep]
      ,[fwid]
      ,[fhig]
      ,[fdarb]
      ,[fprnum]
      ,[fquntity]
      ,[fbouns]
      ,[fqtow]
      ,[fpr_items]
      ,[fpr_c]
      ,[fpr_sd]
      ,[fefect]
      ,[fpdis]
      ,[fpotherdis]
      ,[fpr_s]
      ,[fpr_s2]
      ,[fp_mandob]
      ,[fcomation_mandob]
      ,[fpvtax]
      ,[fvtax]
      ,fromtransstorbranch.fprinted
      ,fromtransstorbranch.fclosed
      ,[fdatein]
      ,[fdateout]
      ,[fdet]
      ,Null
      ,fromtransstorbranch.fnew
      ,fromtransstorbranch.fexported
      ,fromtransstorbranch.dateentry
      ,[fbkgun1]
      ,[fbkgun2]
      ,[fbkgun3]
      ,fromtransstorbranch.deleted
      ,Null
      ,fromtransstorbranch.datedeleted
      ,[fratpr_c]
      ,[fprward]
      ,fromtransstorbranch.firstked
      ,[fflow]
      ,[notificationadd]
      ,[notificationedited]
      ,[endperiodidbranch]
      ,[endperiodidbranchtrans]
      FROM @mdffrom.dbo.transstorbranch fromtransstorbranch
	  left join @mdffrom.dbo.invo_transstorbranch on invo_transstorbranch.idprogramitems=fromtransstorbranch.idprogramitems AND invo_transstorbranch.idbranch=fromtransstorbranch.idbranch AND invo_transstorbranch.idno_s=fromtransstorbranch.idno_s
	  WHERE invo_transstorbranch.idprogramitems=@idprogramitems AND invo_transstorbranch.idbranch<>@idbranch 
 COMMIT TRANSACTION;
END TRY

BEGIN CATCH
    ROLLBACK TRANSACTION;
    THROW;
END CATCH;
"


                ' The second batch needs its own replacement pass because its text was built after
                ' the first pass ran. Here @idprogramitems and @idbranch do occur, in the transfer
                ' filters. For example, Gidbranch 3 becomes the literal filter idbranch<>3.
                sqlstring = sqlstring.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                sqlstring = sqlstring.Replace("@idprogramitems", Gidprogramitems)
                sqlstring = sqlstring.Replace("@idbranch", Gidbranch)


                ' Sends the accked insert and the transactional transfer block together as one
                ' batch.
                comm.CommandText = sqlstring
                comm.ExecuteNonQuery()

            Catch ex As Exception
                ' The error text is appended rather than assigned, so messages from earlier calls
                ' and from other steps stay visible in txtmsgrecv. The " sub recv " prefix marks
                ' which routine failed.
                txtmsgrecv.Text = txtmsgrecv.Text & " sub recv " & ex.Message & " " & ex.Source
            End Try
        End Using

    End Sub
End Class
