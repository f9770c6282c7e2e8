' Pulls catalog tables from a remote SQL Server into the local database through a linked server,
' and runs the send and receive handlers on timers. btnrecv_Click first needs linkedtoserver to
' have rebuilt the linked server "linkedbtnrecv" and set mlinckok; only a later click or tick then
' does the receive. A receive may bulk-copy new rows parent-first, then runs separate UPDATE and
' DELETE batches that overwrite local rows from their remote matches, and may finish with recv.
' txtmsgrecv carries every status and error, and its being empty is the success test between
' steps. Each timer switches itself off while its handler runs and back on afterwards.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub btnrecv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnrecv.Click
        ' Receiving runs only when GchkremoveIDENTITY_INSERT is True. Otherwise the handler shows
        ' a fixed message and touches no database.
        If GchkremoveIDENTITY_INSERT = False Then
            txtmsgrecv.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
            Exit Sub
        End If
        ' Cleared so that each later "txtmsgrecv.Text <> """ test sees only errors raised during
        ' this run.
        txtmsgrecv.Text = ""
        ' When no link exists yet, this click only builds the linked server and receives nothing.
        ' The data moves on the next click or timer tick, once mlinckok is True.
        If mlinckok = False Then
            linkedtoserver("btnrecv")
            ' linkedtoserver can return with mlinckok still False and its own message set, for
            ' example in local-network mode. In that case its message is replaced here by the
            ' generic connection-error text.
            If mlinckok = False Then
                txtmsgrecv.Text = "خطأ فى الاتصال بالسيرفر"
            End If
        Else
            ' The bulk path inserts rows that are new on the remote side before the update batches
            ' run. Without it, only rows that already exist locally are refreshed.
            If chkusebulkrecv.Checked = True Then
                ' A result other than "ok" ends the whole receive here, and this handler adds no
                ' message of its own. Each BulkCopyrecv call that follows passes the table, its
                ' column list, a per-branch column name built as "fexported" & Gidbranch, and a
                ' final column name.
                If createxportbranchremot() <> "ok" Then Exit Sub
                updateexportbranchfirsrowkind()
                '_______________________________________________________________________________________________________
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
                ' A non-empty message after a copy means that copy failed, and the chain stops.
                ' Copies run parent before child: main carries idkind, maincolor carries idname,
                ' mainsize carries idcolor, mainfarz carries idsize, maindet carries idfarz, and
                ' mainunits and extracode carry iddet.
                If txtmsgrecv.Text <> "" Then
                    ' A duplicate-key failure from SQL Server gets an explanatory note put in
                    ' front of the raw error text. The original message stays in the text after
                    ' the note.
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________
                BulkCopyrecv("main", "main", "idname
      ,idkind
      ,fname
      ,fEname
      ,fvis
      ,fsort
      ,iduser", "fexported" & Gidbranch, "", "", "idname")
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________
                BulkCopyrecv("maincolor", "maincolor", "idcolor
      ,idname
      ,fcolor
      ,fEcolor
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idcolor")
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________
                BulkCopyrecv("mainsize", "mainsize", "idsize
      ,idcolor
      ,fsize
      ,fEsize
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idsize")
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________

                BulkCopyrecv("mainfarz", "mainfarz", "idfarz
      ,idsize
      ,ffarz
      ,fEfarz
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idfarz")
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________

                BulkCopyrecv("maindet", "maindet", "iddet
      ,idfarz
      ,idcompany1
      ,idcompany2
      ,idcompany3
      ,fmodel
      ,fnumdim
      ,fnum
      ,fdep
      ,fwid
      ,fhig
      ,fdarb
      ,fprnum
      ,fratpr_r1
      ,fratpr_r2
      ,fratpr_r3
      ,fratpr_r4
      ,fratpr_r5
      ,frat_gomhor
      ,frat_mandob
      ,fcombin
      ,fpr_byqu_s
      ,fservice
      ,fchkrased
      ,ftaxp
      ,fexpdate
      ,fpr_spolicy
      ,fpr_rpolicy
      ,fcalcpr_rfromfirst
      ,fqu_tow
      ,fser
      ,fvis
      ,falarm_s
      ,ftxtalarm_s
      ,falarm_w
      ,ftxtalarm_w
      ,fpdis_w
      ,fprcent_w
      ,fefect_w
      ,fpdis_s1
      ,fpdis_s2
      ,fpdis_s3
      ,fpdis_s4
      ,fpdis_s5
      ,fprcent_s
      ,fefect_s
      ,fpotherdis_w
      ,fpotherdis_s
      ,fnote
      ,fshowpr_sd_s
      ,fshowpdis_s
      ,fshowpotherdis_s
      ,fshowpr_sd_w
      ,fshowpdis_w
      ,fshowpotherdis_w
      ,fshowtaxp
      ,fbounsforqu_s
      ,dateentry
      ,fcombinmoto", "fexported" & Gidbranch, "", "", "iddet")
                ' maindet is copied with its full pricing, discount and display column set. This
                ' is the same set of columns that the maindet UPDATE below overwrites.
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '_______________________________________________________________________________________________________

                BulkCopyrecv("mainunits", "mainunits", "
       id
      ,iddet
      ,idunit
      ,fcodeunit
      ,fcodemezan
      ,fshortcode
      ,funit
      ,fEunit
      ,fbkg
      ,fwight
      ,fautosale
      ,fpreminut
      ,fprntparcode
      ,fpr_s
      ,fpr_market
      ,fpr_cost
      ,fpr_r
      ,fpr_r1
      ,fpr_r2
      ,fpr_r3
      ,fpr_r4
      ,fpr_r5
      ,fpr_gomhor
      ,fcomation_mandob
      ,fsal_bycode
      ,iduser
      ,fnew
      ,fexported
      ,dateentry", "fexported" & Gidbranch, "", "", "id")
                ' For mainunits the last argument is "id", not a parent id as in the earlier
                ' calls. Its column list also includes the plain fexported column.
                If txtmsgrecv.Text <> "" Then
                    If txtmsgrecv.Text.Contains("Cannot insert duplicate") Then txtmsgrecv.Text = " لصيانة ومطابقة القاعدة كرر النقر على زر الاستقبال حتى تتم الصيانةالتلقائية " & txtmsgrecv.Text
                    Exit Sub
                End If
                '______________________________________________________________________________________________________
                BulkCopyrecv("extracode", "extracode",
                           "id
,iddet
,idunit
,idextracode
,fcodeunit
,fusefortaxapi", "fexported" & Gidbranch, "", "", "id")
            End If
            ' Runs on both paths, so the cache is cleared before the update batches whether or not
            ' any rows were bulk-copied.
            clearcachmem()
            ' Each batch gets its own connection and Try block. A failure in one batch writes its
            ' message, but the later batches still run, and a later error overwrites an earlier
            ' one.
            Using con As New SqlClient.SqlConnection(localcomp)
                Try
                con.Open()
                Dim com As SqlClient.SqlCommand = con.CreateCommand()
                ' Default timeout is 300 seconds. Numeric text in txttimeoutsendrecv replaces it,
                ' so "600" gives 600 seconds, while "abc" leaves 300.
                com.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then com.CommandTimeout = txttimeoutsendrecv.Text
                    com.Connection = con
                    Dim str As String

                    str = ""
                    ' The kind refresh is always included. It overwrites the name, sort,
                    ' visibility, printer and price fields of each local kind whose idkind exists
                    ' remotely. Rows that exist on only one side are left alone, since nothing is
                    ' inserted here.
                    str &= " 
                	  
                UPDATE kind SET 
                      fkind=fromkind.fkind
                      ,fresturant=fromkind.fresturant
                	  ,fEkind=fromkind.fEkind
                	  ,fsort=fromkind.fsort
                	  ,fvis=fromkind.fvis
                      ,fpr_rkind=fromkind.fpr_rkind
                      ,fshortcode=fromkind.fshortcode
                      ,fprinter=fromkind.fprinter
                      ,freportprinter=fromkind.freportprinter
                      
                
                      FROM @mdffrom.dbo.kind  fromkind	 
                	  inner JOIN kind ON kind.idkind=fromkind.idkind
                      
                "
                    '---------------------------------------
                    If chkrecvupdatemain.Checked = True Then
                        ' Added only when chkrecvupdatemain is checked. A row matches only if both
                        ' idname and idkind agree, so a remote row that has moved to another kind
                        ' updates nothing locally.
                        str &= " 
	  
      UPDATE main SET 
      fname=fromname.fname
      ,fEname=fromname.fEname
      ,fsort=fromname.fsort
      ,fvis=fromname.fvis

      FROM @mdffrom.dbo.main fromname	 
	  inner JOIN main ON main.idname=fromname.idname and main.idkind=fromname.idkind  
      OPTION(RECOMPILE)
"
                    End If
                    ' Added only when chkrecvmaindet is checked. The match needs both iddet and
                    ' idfarz, and dateentry is overwritten along with the item fields.
                    If chkrecvmaindet.Checked = True Then
                        str &= " 
                	  
                UPDATE maindet SET 
                      idcompany1=frommaindet.idcompany1
                      ,idcompany2=frommaindet.idcompany2
                      ,idcompany3=frommaindet.idcompany3
                      ,fmodel=frommaindet.fmodel
                      ,fnumdim=frommaindet.fnumdim
                      ,fnum=frommaindet.fnum
                      ,fdep=frommaindet.fdep
                      ,fwid=frommaindet.fwid
                      ,fhig=frommaindet.fhig
                      ,fdarb=frommaindet.fdarb
                      ,fprnum=frommaindet.fprnum
                      ,fratpr_r1=frommaindet.fratpr_r1
                      ,fratpr_r2=frommaindet.fratpr_r2
                      ,fratpr_r3=frommaindet.fratpr_r3
                      ,fratpr_r4=frommaindet.fratpr_r4
                      ,fratpr_r5=frommaindet.fratpr_r5
                      ,frat_gomhor=frommaindet.frat_gomhor
                      ,frat_mandob=frommaindet.frat_mandob
                      ,fcombin=frommaindet.fcombin
                      ,fpr_byqu_s=frommaindet.fpr_byqu_s
                      ,fservice=frommaindet.fservice
                      ,fchkrased=frommaindet.fchkrased
                      ,ftaxp=frommaindet.ftaxp
                      ,fexpdate=frommaindet.fexpdate
                      ,fpr_spolicy=frommaindet.fpr_spolicy
                      ,fpr_rpolicy=frommaindet.fpr_rpolicy
                      ,fcalcpr_rfromfirst=frommaindet.fcalcpr_rfromfirst
                      ,fqu_tow=frommaindet.fqu_tow
                      ,fser=frommaindet.fser
                      ,fvis=frommaindet.fvis
                      ,falarm_s=frommaindet.falarm_s
                      ,ftxtalarm_s=frommaindet.ftxtalarm_s
                      ,falarm_w=frommaindet.falarm_w
                      ,ftxtalarm_w=frommaindet.ftxtalarm_w
                      ,fpdis_w=frommaindet.fpdis_w
                      ,fprcent_w=frommaindet.fprcent_w
                      ,fefect_w=frommaindet.fefect_w
                      ,fpdis_s1=frommaindet.fpdis_s1
                      ,fpdis_s2=frommaindet.fpdis_s2
                      ,fpdis_s3=frommaindet.fpdis_s3
                      ,fpdis_s4=frommaindet.fpdis_s4
                      ,fpdis_s5=frommaindet.fpdis_s5
                      ,fprcent_s=frommaindet.fprcent_s
                      ,fefect_s=frommaindet.fefect_s
                      ,fpotherdis_w=frommaindet.fpotherdis_w
                      ,fpotherdis_s=frommaindet.fpotherdis_s
                      ,fnote=frommaindet.fnote
                      ,fshowpr_sd_s=frommaindet.fshowpr_sd_s
                      ,fshowpdis_s=frommaindet.fshowpdis_s
                      ,fshowpotherdis_s=frommaindet.fshowpotherdis_s
                      ,fshowpr_sd_w=frommaindet.fshowpr_sd_w
                      ,fshowpdis_w=frommaindet.fshowpdis_w
                      ,fshowpotherdis_w=frommaindet.fshowpotherdis_w
                      ,fshowtaxp=frommaindet.fshowtaxp
                      ,fbounsforqu_s=frommaindet.fbounsforqu_s
                      ,dateentry=frommaindet.dateentry
                      ,fcombinmoto=frommaindet.fcombinmoto
                      FROM @mdffrom.dbo.maindet  frommaindet	 
                	  inner JOIN maindet ON maindet.iddet=frommaindet.iddet and maindet.idfarz=frommaindet.idfarz
                
                "
                    End If

                    ' Always true here because the kind batch is always appended. The placeholders
                    ' are plain text replacement, not SQL parameters. With mdbimportexport
                    ' "shopdb", "@mdffrom.dbo.kind" becomes "linkedbtnrecv.shopdb.dbo.kind", a
                    ' four-part name through the linked server.
                    If str <> "" Then
                        str = str.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        str = str.Replace("@idprogramitems", Gidprogramitems)
                        str = str.Replace("@idbranch", Gidbranch)
                        com.CommandText = str
                        str = ""
                        com.ExecuteNonQuery()
                    End If

                Catch ex As Exception
                    ' The exception text replaces txtmsgrecv, so the final "done" caption at the
                    ' end is not shown for this run.
                    txtmsgrecv.Text = ex.Message & " " & ex.Source
                End Try
            End Using
            '_______________________________________________________________________________________________________
            Using con As New SqlClient.SqlConnection(localcomp)
                Try
                con.Open()
                Dim com As SqlClient.SqlCommand = con.CreateCommand()
                com.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then com.CommandTimeout = txttimeoutsendrecv.Text
                    com.Connection = con
                    Dim str As String

                    str = ""
                    ' Matches on both id and iddet, and copies every unit, barcode and price
                    ' column, including fexported and dateentry.
                    str &= " 
	  
UPDATE mainunits SET
       iddet=frommainunits.iddet
      ,idunit=frommainunits.idunit
      ,fcodeunit=frommainunits.fcodeunit
      ,fcodemezan=frommainunits.fcodemezan
      ,fshortcode=frommainunits.fshortcode
      ,funit=frommainunits.funit
      ,fEunit=frommainunits.fEunit
      ,fbkg=frommainunits.fbkg
      ,fwight=frommainunits.fwight
      ,fautosale=frommainunits.fautosale
      ,fpreminut=frommainunits.fpreminut
      ,fprntparcode=frommainunits.fprntparcode
      ,fpr_s=frommainunits.fpr_s
      ,fpr_market=frommainunits.fpr_market
      ,fpr_cost=frommainunits.fpr_cost
      ,fpr_r=frommainunits.fpr_r
      ,fpr_r1=frommainunits.fpr_r1
      ,fpr_r2=frommainunits.fpr_r2
      ,fpr_r3=frommainunits.fpr_r3
      ,fpr_r4=frommainunits.fpr_r4
      ,fpr_r5=frommainunits.fpr_r5
      ,fpr_gomhor=frommainunits.fpr_gomhor
      ,fcomation_mandob=frommainunits.fcomation_mandob
      ,fsal_bycode=frommainunits.fsal_bycode
      ,iduser=frommainunits.iduser
      ,fnew=frommainunits.fnew
      ,fexported=frommainunits.fexported
      ,dateentry=frommainunits.dateentry
	       
      FROM @mdffrom.dbo.mainunits  frommainunits	 
	  inner JOIN mainunits ON mainunits.id=frommainunits.id and mainunits.iddet=frommainunits.iddet
      OPTION(RECOMPILE)


"

                    ' Removes any SET IDENTITY_INSERT ON/OFF statements for mainunits, extracode,
                    ' mainitem and mainpr_rforqu_s from the batch text before it is sent.
                    If GchkremoveIDENTITY_INSERT = True Then
                        str = str.Replace("SET IDENTITY_INSERT mainunits ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode ON", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")
                    End If
                    ' The same placeholder substitution as the first batch, so the remote table
                    ' resolves through "linkedbtnrecv".
                    If str <> "" Then
                        str = str.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        str = str.Replace("@idprogramitems", Gidprogramitems)
                        str = str.Replace("@idbranch", Gidbranch)
                        com.CommandText = str
                        str = ""
                        com.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    txtmsgrecv.Text = ex.Message & " " & ex.Source
                End Try
            End Using
            '_______________________________________________________________________________________________________
            Using con As New SqlClient.SqlConnection(localcomp)
                Try
                con.Open()
                Dim com As SqlClient.SqlCommand = con.CreateCommand()
                com.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then com.CommandTimeout = txttimeoutsendrecv.Text
                    com.Connection = con
                    Dim str As String

                    str = ""
                    ' Deletes each local extracode row whose fcodeunit has no equal value
                    ' remotely. If the remote table is empty, every local row goes. A local row
                    ' with a NULL fcodeunit never matches and is always deleted. This runs before
                    ' the extracode UPDATE, so that update only touches surviving rows.
                    str &= " 
	  
DELETE e
FROM extracode AS e
LEFT JOIN @mdffrom.dbo.extracode AS f
    ON f.fcodeunit = e.fcodeunit
WHERE f.fcodeunit IS NULL;
"
                    ' Same identity-insert stripping as the mainunits batch, applied to the delete
                    ' text.
                    If GchkremoveIDENTITY_INSERT = True Then
                        str = str.Replace("SET IDENTITY_INSERT mainunits ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode ON", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")
                    End If
                    ' Placeholder substitution for the delete, pointing @mdffrom at the linked
                    ' database.
                    If str <> "" Then
                        str = str.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        str = str.Replace("@idprogramitems", Gidprogramitems)
                        str = str.Replace("@idbranch", Gidbranch)
                        com.CommandText = str
                        str = ""
                        com.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    txtmsgrecv.Text = ex.Message & " " & ex.Source
                End Try
            End Using
            '_______________________________________________________________________________________________________
            Using con As New SqlClient.SqlConnection(localcomp)
                Try
                con.Open()
                Dim com As SqlClient.SqlCommand = con.CreateCommand()
                com.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then com.CommandTimeout = txttimeoutsendrecv.Text
                    com.Connection = con
                    Dim str As String

                    str = ""
                    ' Matches only on fcodeunit and overwrites every other column, including id.
                    ' If several remote rows share one fcodeunit, which row's values end up
                    ' locally is not determined by this statement.
                    str &= " 
	  

UPDATE extracode SET 

      id=fromextracode.id
      ,iddet=fromextracode.iddet
      ,idunit=fromextracode.idunit
      ,idextracode=fromextracode.idextracode
      ,fcodeunit=fromextracode.fcodeunit
      ,fusefortaxapi=fromextracode.fusefortaxapi

      FROM @mdffrom.dbo.extracode fromextracode 
	  inner JOIN extracode ON extracode.fcodeunit=fromextracode.fcodeunit 
      OPTION(RECOMPILE) "
                    ' Same identity-insert stripping, applied to the extracode update text.
                    If GchkremoveIDENTITY_INSERT = True Then
                        str = str.Replace("SET IDENTITY_INSERT mainunits ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode ON", "")
                        str = str.Replace("SET IDENTITY_INSERT extracode OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                        str = str.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")
                    End If
                    ' Final placeholder substitution and execution. Its error, if any, is the last
                    ' one written before the completion check.
                    If str <> "" Then
                        str = str.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        str = str.Replace("@idprogramitems", Gidprogramitems)
                        str = str.Replace("@idbranch", Gidbranch)
                        com.CommandText = str
                        str = ""
                        com.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    txtmsgrecv.Text = ex.Message & " " & ex.Source
                End Try
            End Using
            ' recv runs only when bulk receiving is on and chksaleonly is off. It runs after all
            ' update batches, even if one of them reported an error.
            If chkusebulkrecv.Checked = True And chksaleonly.Checked = False Then recv()
            ' An empty message means no step reported anything. The button's own caption is then
            ' shown as the completion marker.
            If txtmsgrecv.Text = "" Then
                txtmsgrecv.Text = btnrecv.Text
            End If
        End If
    End Sub
    Sub linkedtoserver(ByVal mfrom As String)
        Dim blocalrun = False
        ' A file named "server" in Gcurdir marks this machine as working directly against the
        ' server.
        If IO.File.Exists(Gcurdir & "\server") Then
            blocalrun = True
        End If
        ' Reset first, so every early exit below leaves the link marked as unusable.
        mlinckok = False
        ' Started from a UNC path (one beginning with "\\") or marked as a local run, so no linked
        ' server is built. mlinckok stays False and the caller replaces this message.
        If Mid(Application.StartupPath, 1, 2) = "\\" Or blocalrun = True Then
            txtmsgrecv.Text = "البرنامج يعمل بالاتصال المباشر عبر الشبكة المحلية"
            Exit Sub
        End If
        ' Both the remote database name and the remote address are needed to build the link and
        ' the four-part names.
        If mdbimportexport = "" Or mipimportexport = "" Then
            txtmsgrecv.Text = "Check file importexport"
            Exit Sub
        End If
        Try
            ' A direct test connection to "<mipimportexport>\<Gserverinstant>" with a 60-second
            ' connect timeout. If it fails, the error is logged and the existing linked-server
            ' setup is left untouched.
            Using con As New SqlClient.SqlConnection("server=" & mipimportexport & "\" & Gserverinstant & ";User ID=sa;Password=" & Gserverinstantpass & ";Connect Timeout=60")
                con.Open()
                con.Close()
            End Using
        Catch ex As Exception
            savrerr(Me.Name, ex.ToString)
            txtmsgrecv.Text = "Error Connection To server "
            Exit Sub
        End Try
        Using con1 As New SqlClient.SqlConnection(localcomp)
            Try
                con1.Open()
                Dim com As SqlClient.SqlCommand = con1.CreateCommand()
                com.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then com.CommandTimeout = txttimeoutsendrecv.Text
                com.Connection = con1
                Dim str As String
                ' The query returns a row only if a linked server with the computed name is
                ' already registered in sys.servers.
                str = "Select 1 Where Exists (Select [SERVER_ID] From sys.servers Where [Name]='linkedtoserver')"
                str = str.Replace("linkedtoserver", "linked" & mfrom)
                com.CommandText = str
                Dim dr As SqlClient.SqlDataReader = com.ExecuteReader()
                ' An existing definition is dropped together with its login mappings, so the
                ' sp_addlinkedserver below does not fail on a duplicate name.
                If dr.HasRows Then
                    dr.Close()
                    str = "EXEC sp_dropserver @server=N'linkedtoserver', @droplogins='droplogins'"
                    str = str.Replace("linkedtoserver", "linked" & mfrom)
                    com.CommandText = str
                    com.ExecuteNonQuery()
                Else
                    dr.Close()
                End If

                ' Registers the link through the SQLNCLI11 provider. The data source is passed as
                ' a real parameter, while the server name is spliced into the text.
                str = "EXEC sp_addlinkedserver @server = N'linkedtoserver', @srvproduct=N'', @provider=N'SQLNCLI11', @datasrc=@datasrc"
                str = str.Replace("linkedtoserver", "linked" & mfrom)
                com.CommandText = str
                com.Parameters.AddWithValue("@datasrc", mipimportexport & "\" & Gserverinstant)
                com.ExecuteNonQuery()
                ' Cleared so that @datasrc is not sent again with the login-mapping command that
                ' reuses this SqlCommand.
                com.Parameters.Clear()
                str = "EXEC sp_addlinkedsrvlogin @rmtsrvname=N'linkedtoserver',@useself=N'False',@locallogin=NULL,@rmtuser=@rmtuser,@rmtpassword=@rmtpassword"
                str = str.Replace("linkedtoserver", "linked" & mfrom)
                com.CommandText = str
                ' A Nothing user or password is sent as an empty string rather than as a null
                ' parameter value.
                com.Parameters.AddWithValue("@rmtuser", If(Gserverinstantiduser, ""))
                com.Parameters.AddWithValue("@rmtpassword", If(Gserverinstantpass, ""))
                com.ExecuteNonQuery()
                com.Parameters.Clear()
                ' Set only after the add and login-mapping calls both succeed. A failure in either
                ' leaves it False and shows the "Error create linked" text.
                mlinckok = True
            Catch ex As Exception
                savrerr(Me.Name, ex.ToString)
                txtmsgrecv.Text = "Error create linked  " & ex.Message & " " & ex.Source
            End Try

        End Using
    End Sub
    ''' <summary>
    ''' Appends the error text, preceded by a newline, to a log under c:\logs and creates the folder
    ''' on first use. The file name is the form name plus day_month_year and hour_minute without
    ''' zero padding, for example "Form1 D_M_YYYY H_M.txt". Errors within the same minute therefore
    ''' share one file.
    ''' </summary>
    Public Shared Sub savrerr(mfrm As String, merrtxt As String)
        If System.IO.Directory.Exists("c:\logs") = False Then System.IO.Directory.CreateDirectory("c:\logs")
        System.IO.File.AppendAllText("c:\logs\" & mfrm & " " & Date.Now.Day.ToString & "_" & Date.Now.Month.ToString & "_" & Date.Now.Year.ToString & " " & Date.Now.Hour.ToString & "_" & Date.Now.Minute.ToString & ".txt", _
                                         String.Format("{0}{1}", Environment.NewLine, merrtxt))
    End Sub


    Private Sub Timersend_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timersend.Tick
        ' In this single-line If, the Else branch covers both the disable and the Exit Sub. When
        ' chkautosend is unchecked, the timer stops and nothing is sent.
        If chkautosend.Checked = True Then Timersend.Enabled = True Else Timersend.Enabled = False : Exit Sub

        ' Disabled while sending, so that no further ticks pile up during a long btnsend_Click.
        Timersend.Enabled = False
        btnsend_Click(Nothing, Nothing)
        ' The half-second pause runs on the UI thread, so the form does not respond during it.
        System.Threading.Thread.Sleep(500)
        ' Re-read from the checkbox, so that unticking auto-send during the send leaves the timer
        ' off.
        Timersend.Enabled = chkautosend.Checked
    End Sub

    Private Sub Timerrecv_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timerrecv.Tick
        ' Same single-line If form as the send timer. When chkautorcv is unchecked, the timer
        ' stops before anything is received.
        If chkautorcv.Checked = True Then Timerrecv.Enabled = True Else Timerrecv.Enabled = False : Exit Sub
        ' Disabled while receiving, so that a slow btnrecv_Click (with command timeouts up to 300
        ' seconds or more) is not re-entered by further ticks.
        Timerrecv.Enabled = False
        btnrecv_Click(Nothing, Nothing)

        ' The half-second pause runs on the UI thread, so the form does not respond during it.
        System.Threading.Thread.Sleep(500)
        ' Restored from the checkbox, so that unticking auto-receive mid-run keeps the timer
        ' stopped.
        Timerrecv.Enabled = chkautorcv.Checked
    End Sub


    Private Sub Form1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Escape clears all three status boxes. This also removes the last error text before the
        ' next run.
        If e.KeyCode = Keys.Escape Then
            txtmsgrecv.Text = ""
            txtmsgsend.Text = ""
            txtmsg.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Bound to MouseUp rather than CheckedChanged, so changing the checkbox from the keyboard does
    ''' not start or stop the send timer here.
    ''' </summary>
    Private Sub chkautosend_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkautosend.MouseUp
        Timersend.Enabled = chkautosend.Checked
    End Sub

    ''' <summary>
    ''' Bound to MouseUp rather than CheckedChanged, so changing the checkbox from the keyboard does
    ''' not start or stop the receive timer here.
    ''' </summary>
    Private Sub chkautorcv_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkautorcv.MouseUp
        Timerrecv.Enabled = chkautorcv.Checked
    End Sub
End Class
