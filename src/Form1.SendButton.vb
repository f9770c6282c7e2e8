Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates

Imports System.Net.Mail
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Uploads the branch tables to the central server in one pass, in a fixed order. Each
    ''' BulkCopysend call passes a table name, the table to copy, its column list, two column-name
    ''' arguments, an optional join clause and a key column. Sale-only mode sends persons, sales and
    ''' sales returns. Full mode adds the other master data and, for each enabled menu option, the
    ''' other document and journal tables.
    ''' </summary>
    Private Sub btnsend_Click(sender As Object, e As EventArgs) Handles btnsend.Click
        ' The upload runs only when GchkremoveIDENTITY_INSERT is True. Otherwise the message is
        ' shown, and no connection is attempted and nothing is sent.
        If GchkremoveIDENTITY_INSERT = False Then
            ' Only the message is set on this path. The method then runs to its end without
            ' reaching the final caption check, so this text stays in the box until a later click
            ' clears it.
            txtmsgsend.Text = "استخدم قاعدة بيانات الفرع وضع منفصل"
        Else
            ' Nothing is sent on a click that has to connect first. Even when linkedtoserver
            ' succeeds, the sending code is in the Else branch, so the button must be pressed
            ' again.
            If mlinckok = False Then
                ' The button name is passed to linkedtoserver as a plain string. The code reads
                ' the outcome only through mlinckok, which it checks again right after the call,
                ' not through any return value.
                linkedtoserver("btnsend")
                ' Only a failed attempt writes the connection message. After a successful attempt
                ' the box is left as it was, so text from an earlier click can still be showing
                ' until the button is pressed again.
                If mlinckok = False Then
                    ' This is a fixed literal. It stays in the box until a later click reaches the
                    ' sending branch, where the box is emptied before any upload starts.
                    txtmsgsend.Text = "خطأ فى الاتصال بالسيرفر"
                End If
            Else
                ' This cache call runs in both modes, once per click that reaches the sending
                ' branch. It comes before the box is cleared and before the first BulkCopysend, so
                ' every upload below runs after it.
                clearcachmem()
                ' txtmsgsend is the stop signal for the whole run. Every detail upload below runs
                ' only while it is empty, and an empty box at the end is replaced by the button
                ' caption. It must be cleared here, or text left by an earlier click would block
                ' every detail table and hide the finished message.
                txtmsgsend.Text = ""
                ' In sale-only mode this branch sends only the person table. The sales and
                ' sales-return blocks further down still run in both modes, and everything under
                ' the later chksaleonly check is skipped.
                If chksaleonly.Checked = True Then
                    ' This is the same call and column list as the person upload in the full-mode
                    ' branch. A column change to person has to be made in both places.
                    BulkCopysend("person", "person", "idprogramitems
                    ,idbranch
                    ,idperson
                    ,idcentercost
                    ,idgroupperson
                    ,idmandob
                    ,fcodeperson
                    ,idkindperson
                    ,fperson
                    ,fEperson
                    ,fgov
                    ,fcity
                    ,fadres
                    ,ftel1
                    ,ftel2
                    ,ftel3
                    ,ftel4
                    ,femail
                    ,fpictpath
                    ,fwarn
                    ,fhid
                    ,fnote
                    ,fdballow
                    ,fld
                    ,fhidcr
                    ,fhidcrother
                    ,fhidcurrent
                    ,fhiddb
                    ,fhiddbother
                    ,fhidemp
                    ,fhidpartners
                    ,fpict
                    ,fglobal
                    ,ftaxcard
                    ,ftaxnofile
                    ,finsuranceno
                    ,fsendsmsaccok
                    ,country_receiver
                    ,governate_receiver
                    ,regioncity_receiver
                    ,street_receiver
                    ,buildingnumber_receiver
                    ,id_receiver
                    ,type_receiver
                    ,idstorinpersondef
                    ,fpdiscountdb
                    ,fsalescash", "fglobal", "", "", "idperson")
                Else
                    ' In full mode each master table is sent only when its menu option is on. The
                    ' column list is a multi-line string literal, and its line breaks and
                    ' indentation become part of the text, which SQL reads as whitespace between
                    ' the names.
                    If mnudefbank = True Then
                        ' bank uses the same argument shape as the other full-mode master tables
                        ' that follow: fexported as the first column-name argument, an empty
                        ' second name, no join clause, and the table's own id column as the key.
                        ' Its list holds 20 columns, from idprogramitems to fvis.
                        BulkCopysend("bank", "bank", "idprogramitems
                  ,idbranch
                  ,idbank
                  ,idcentercost
                  ,fno_bank
                  ,fvisbank
                  ,fbank
                  ,fbransh
                  ,fackind
                  ,fphone1
                  ,fphone2
                  ,fphone3
                  ,fphone4
                  ,fmail
                  ,fnotebank
                  ,faddres
                  ,fvisa
                  ,iduser
                  ,dateentry
                  ,fvis", "fexported", "", "", "idbank")
                    End If
                    ' Each master table has its own menu flag, read on its own. A False flag skips
                    ' only that table, and the checks after it still run, so bank off and stor on
                    ' sends stor alone from this pair.
                    If mnudefstor = True Then
                        ' The stor list includes fnew and fexported, while the bank list above has
                        ' neither of them. Each list follows its own table, so a column added to
                        ' one master table must be added to that table's call only.
                        BulkCopysend("stor", "stor", "idprogramitems
      ,idbranch
      ,idstor
      ,idcentercost
      ,fstor
      ,fmalek
      ,fvis
      ,fclosed
      ,fnote
      ,fprinter
      ,iduser
      ,fnew
      ,fexported
      ,dateentry", "fexported", "", "", "idstor")
                    End If
                    ' This check does not depend on whether stor was sent or on what the box
                    ' holds. Only mnudefcashstor decides it.
                    If mnudefcashstor = True Then
                        ' cashstor sends 9 columns and uses idcashstor as its key. Like the other
                        ' master calls, it has no join, so the rows come from cashstor alone.
                        BulkCopysend("cashstor", "cashstor", "idprogramitems
      ,idbranch
      ,idcashstor
      ,idcentercost
      ,fcashstor
      ,fvis
      ,fnote
      ,iduser
      ,dateentry", "fexported", "", "", "idcashstor")
                    End If
                    ' groupperson is sent before the full-mode person upload further down. That
                    ' order is what lets group rows reach the server ahead of the person rows that
                    ' refer to them.
                    If mnudefgroupperson = True Then
                        ' This call lists fnew and fexported and passes fexported as the
                        ' column-name argument, the same shape as stor. idgroupperson is the key
                        ' column.
                        BulkCopysend("groupperson", "groupperson", "idprogramitems
      ,idbranch
      ,idgroupperson
      ,fcodegroupperson
      ,fgroupperson
      ,iduser
      ,fnew
      ,fexported
      ,dateentry", "fexported", "", "", "idgroupperson")
                    End If
                    ' kindperson is the last optional master table before person. The flag only
                    ' decides whether it goes; person is sent on the next step either way.
                    If mnukindperson = True Then
                        ' This is the shortest master list, with 6 columns: idprogramitems,
                        ' idbranch, idkindperson, fkindperson, dateentry and fvis. The key column
                        ' is idkindperson.
                        BulkCopysend("kindperson", "kindperson", "idprogramitems
      ,idbranch
      ,idkindperson
      ,fkindperson
      ,dateentry
      ,fvis", "fexported", "", "", "idkindperson")
                    End If
                    ' person is sent in full mode whatever the menu options are. It comes after
                    ' groupperson and kindperson, so those rows are sent before the person rows
                    ' that carry idgroupperson and idkindperson.
                    BulkCopysend("person", "person", "idprogramitems
                    ,idbranch
                    ,idperson
                    ,idcentercost
                    ,idgroupperson
                    ,idmandob
                    ,fcodeperson
                    ,idkindperson
                    ,fperson
                    ,fEperson
                    ,fgov
                    ,fcity
                    ,fadres
                    ,ftel1
                    ,ftel2
                    ,ftel3
                    ,ftel4
                    ,femail
                    ,fpictpath
                    ,fwarn
                    ,fhid
                    ,fnote
                    ,fdballow
                    ,fld
                    ,fhidcr
                    ,fhidcrother
                    ,fhidcurrent
                    ,fhiddb
                    ,fhiddbother
                    ,fhidemp
                    ,fhidpartners
                    ,fpict
                    ,fglobal
                    ,ftaxcard
                    ,ftaxnofile
                    ,finsuranceno
                    ,fsendsmsaccok
                    ,country_receiver
                    ,governate_receiver
                    ,regioncity_receiver
                    ,street_receiver
                    ,buildingnumber_receiver
                    ,id_receiver
                    ,type_receiver
                    ,idstorinpersondef
                    ,fpdiscountdb
                    ,fsalescash", "fglobal", "", "", "idperson")

                    ' persondb and personcr are sent only when the person upload left txtmsgsend
                    ' empty. Their columns are prefixed because the join brings in person, which
                    ' also has idprogramitems, idbranch, idperson and fglobal.
                    If txtmsgsend.Text = "" Then
                        ' The first argument here is person, the joined table, not persondb. This
                        ' matches the detail tables, whose first argument is their header. The box
                        ' is cleared only once, at the start of the click, so text from any
                        ' earlier full-mode step (bank, stor, cashstor, groupperson, kindperson or
                        ' person) also skips both persondb and personcr.
                        BulkCopysend("person", "persondb", "
       persondb.idprogramitems
      ,persondb.idbranch
      ,persondb.idperson
      ,persondb.idpersonaccount
      ,persondb.fprlist
      ,persondb.fprlist2
      ,persondb.fcodepersondb
      ,persondb.fdateaccok
      ,persondb.faccok
      ,persondb.fglobal", "fglobal", "", "Left JOIN person ON persondb.idperson=person.idperson and persondb.idprogramitems=person.idprogramitems and persondb.idbranch=person.idbranch", "idperson")
                        ' personcr runs right after persondb with no check in between, so text
                        ' left by the persondb step does not stop it. Its list has no fprlist or
                        ' fprlist2 columns, unlike persondb, and it still uses idperson as the
                        ' key.
                        BulkCopysend("person", "personcr", "
       personcr.idprogramitems
      ,personcr.idbranch
      ,personcr.idperson
      ,personcr.idpersonaccount
      ,personcr.fcodepersoncr
      ,personcr.fdateaccok
      ,personcr.faccok
      ,personcr.fglobal", "fglobal", "", "Left JOIN person ON personcr.idperson=person.idperson and personcr.idprogramitems=person.idprogramitems and personcr.idbranch=person.idbranch", "idperson")

                    End If
                    ' mandob does not depend on the message check above. It is sent in full mode
                    ' even when persondb and personcr were skipped.
                    BulkCopysend("person", "mandob", "
    mandob.idprogramitems,
    mandob.idbranch,
    mandob.idmandob,
    mandob.idperson,
    mandob.fcodemandob,
    mandob.fmandob,
    mandob.fvis,
    mandob.fplace,
    mandob.fadres,
    mandob.fmobile,
    mandob.fmobile1,
    mandob.femail,
    mandob.iduser,
    mandob.fnew,
    mandob.fexported,
    mandob.dateentry,
    mandob.fratmandob", "fexported", "", "", "idmandob")
                    ' send() runs after the master data and before any documents. Sale-only mode
                    ' never calls it.
                    send()
                End If
                ' mnusadr is read in both modes. In sale-only mode this is the first block after
                ' the person upload; in full mode it comes after the master tables, mandob and
                ' send().
                If mnusadr = True Then

                    ' Every invoice header in this method passes fexported and fnew as the two
                    ' column-name arguments, no join and idno_s as the key. The invo_s list also
                    ' carries the e-invoice columns, from transdate through idno_suser, and ends
                    ' with fprintedorder.
                    BulkCopysend("invo_s", "invo_s", "
               idprogramitems
              ,idbranch
              ,idno_s
              ,idcentercost
              ,idaccked
              ,posted
              ,idperson
              ,idpersonaccount
              ,idmandob
              ,fmostalem
              ,fno_i
              ,fdate
              ,fnote
              ,idcashstor
              ,idcurrancy
              ,idcustdy
              ,idpersonaccountcustdy
              ,idno_recpt
              ,famount
              ,famountback
              ,fprcurrancy
              ,fdiscountp
              ,fdiscount
              ,fdiscountoverp
              ,fdiscountover
              ,fdelivery
              ,fdeliveryp
              ,fmoto
              ,fmotop
              ,fprinted
              ,idcurrancyinvo
              ,fprcurrancyinvo
              ,iduser
              ,fnew
              ,fexported
              ,dateentry
              ,deleted
              ,iduserdeleted
              ,datedeleted
              ,idbank
              ,famountvisa
              ,idcurrancyvisa
              ,fprcurrancyvisa
              ,fvisa
              ,fcoststepsdateclosed
              ,runperiod
              ,ftaxp
              ,ftax
              ,fclosed
              ,firstked
              ,transdate
              ,invstatuscode
              ,invstatus
              ,submissionid
              ,invuuid
              ,longid
              ,hashkey
              ,errorcode
              ,erroemessage
              ,errortarget
              ,prosperitypath
              ,documenttypeversion
              ,documentType
              ,idno_s_source
              ,idno_s_ref
              ,idpcname
              ,fp_mandobinvo
              ,idno_suser
              ,fprintedorder", "fexported", "fnew", "", "idno_s")
                    ' Detail lines are sent only when their header upload left txtmsgsend empty,
                    ' so lines do not go without their invoices once a header step has put text in
                    ' the box. Every document type below repeats this header-then-detail order.
                    If txtmsgsend.Text = "" Then
                        ' The first argument names the header table the lines are joined to. They
                        ' match on idprogramitems, idbranch and idno_s. Every column is prefixed
                        ' with sadr because invo_s has columns of the same names, and an
                        ' unqualified name would be ambiguous in SQL.
                        BulkCopysend("invo_s", "sadr", "sadr.idprogramitems
      ,sadr.idbranch
      ,sadr.idsadr
      ,sadr.idcentercost
      ,sadr.idno_s
      ,sadr.idstor
      ,sadr.iddet
      ,sadr.idunit
      ,sadr.idexpdate
      ,sadr.fbkg
      ,sadr.fwight
      ,sadr.fnumdim
      ,sadr.fnum
      ,sadr.fdep
      ,sadr.fwid
      ,sadr.fhig
      ,sadr.fdarb
      ,sadr.fprnum
      ,sadr.fquntity
      ,sadr.fquntityprintedsarf
      ,sadr.fbouns
      ,sadr.fqtow
      ,sadr.fpr_items
      ,sadr.fpr_c
      ,sadr.fpr_sd
      ,sadr.fpdis
      ,sadr.fpotherdis
      ,sadr.fpr_s
      ,sadr.fpr_s2
      ,sadr.fp_mandob
      ,sadr.fcomation_mandob
      ,sadr.fpvtax
      ,sadr.fvtax
      ,sadr.fprinted
      ,sadr.fclosed
      ,sadr.fdatein
      ,sadr.fdateout
      ,sadr.fdet
      ,sadr.iduser
      ,sadr.fnew
      ,sadr.fexported
      ,sadr.dateentry
      ,sadr.fbkgun1
      ,sadr.fbkgun2
      ,sadr.fbkgun3
      ,sadr.deleted
      ,sadr.iduserdeleted
      ,sadr.datedeleted
      ,sadr.fratpr_c
      ,sadr.fprward
      ,sadr.firstked
      ,sadr.fflow
      ,sadr.notificationadd
      ,sadr.notificationedited
      ,sadr.idmandob
      ,sadr.fefect", "fexported", "fnew", "left JOIN invo_s ON invo_s.idprogramitems=sadr.idprogramitems and invo_s.idbranch=sadr.idbranch and invo_s.idno_s=sadr.idno_s", "idno_s")
                    End If
                End If

                'u.return
                If mnureturn_s = True Then

                    ' Sales returns go in both modes. The header list follows invo_s but has no
                    ' fprintedorder. Each list follows its own table's columns, so a list cannot
                    ' be copied to another table without checking.
                    BulkCopysend("invo_return_s", "invo_return_s", "idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked
      ,transdate
      ,invstatuscode
      ,invstatus
      ,submissionid
      ,invuuid
      ,longid
      ,hashkey
      ,errorcode
      ,erroemessage
      ,errortarget
      ,prosperitypath
      ,documenttypeversion
      ,documentType
      ,idno_s_source
      ,idno_s_ref
      ,idpcname
      ,fp_mandobinvo
      ,idno_suser", "fexported", "fnew", "", "idno_s")
                    ' This check also sees text left by any earlier step, including invo_s and
                    ' sadr. In that case the invo_return_s header just above has still been sent,
                    ' and only its return_s lines are held back.
                    If txtmsgsend.Text = "" Then
                        ' return_s lines are joined to invo_return_s on idprogramitems, idbranch
                        ' and idno_s, in the same way as sadr to invo_s. This list has no
                        ' fquntityprintedsarf, which the sadr list has, so the two detail lists
                        ' are not interchangeable.
                        BulkCopysend("invo_return_s", "return_s", "
       return_s.idprogramitems
      ,return_s.idbranch
      ,return_s.idreturn_s
      ,return_s.idcentercost
      ,return_s.idno_s
      ,return_s.idstor
      ,return_s.iddet
      ,return_s.idunit
      ,return_s.idexpdate
      ,return_s.fbkg
      ,return_s.fwight
      ,return_s.fnumdim
      ,return_s.fnum
      ,return_s.fdep
      ,return_s.fwid
      ,return_s.fhig
      ,return_s.fdarb
      ,return_s.fprnum
      ,return_s.fquntity
      ,return_s.fbouns
      ,return_s.fqtow
      ,return_s.fpr_items
      ,return_s.fpr_c
      ,return_s.fpr_sd
      ,return_s.fpdis
      ,return_s.fpotherdis
      ,return_s.fpr_s
      ,return_s.fpr_s2
      ,return_s.fp_mandob
      ,return_s.fcomation_mandob
      ,return_s.fpvtax
      ,return_s.fvtax
      ,return_s.fprinted
      ,return_s.fclosed
      ,return_s.fdatein
      ,return_s.fdateout
      ,return_s.fdet
      ,return_s.iduser
      ,return_s.fnew
      ,return_s.fexported
      ,return_s.dateentry
      ,return_s.fbkgun1
      ,return_s.fbkgun2
      ,return_s.fbkgun3
      ,return_s.deleted
      ,return_s.iduserdeleted
      ,return_s.datedeleted
      ,return_s.fratpr_c
      ,return_s.fprward
      ,return_s.firstked
      ,return_s.fflow
      ,return_s.notificationadd
      ,return_s.notificationedited
      ,return_s.idmandob
      ,return_s.fefect", "fexported", "fnew", "left JOIN invo_return_s ON invo_return_s.idprogramitems=return_s.idprogramitems and invo_return_s.idbranch=return_s.idbranch and invo_return_s.idno_s=return_s.idno_s", "idno_s")
                    End If
                End If


                ' Everything from here to the end of this If is skipped in sale-only mode.
                If chksaleonly.Checked = False Then


                    '    u.gard
                    If mnuinputgard = True Then

                        ' The invo_gard header list stops at firstked and has none of the
                        ' e-invoice columns that invo_s and invo_return_s send. In this list
                        ' fcoststepsdateclosed comes before fvisa, while the sales lists have them
                        ' the other way round.
                        BulkCopysend("invo_gard", "invo_gard", "idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fcoststepsdateclosed
      ,fvisa
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked", "fexported", "fnew", "", "idno_s")
                        ' Like every detail check, this one reads the box as every earlier step of
                        ' the click left it, not only invo_gard. In full mode that covers the
                        ' master tables, persondb, personcr, mandob, send() and both sales blocks,
                        ' so text from any of them keeps gard lines back.
                        If txtmsgsend.Text = "" Then
                            ' gard lines are matched to invo_gard on the three shared key columns.
                            ' Every column is prefixed with gard, so the names do not clash with
                            ' the header's columns of the same name. This list has no idmandob,
                            ' unlike sadr and return_s.
                            BulkCopysend("invo_gard", "gard", "gard.idprogramitems
      ,gard.idbranch
      ,gard.idgard
      ,gard.idcentercost
      ,gard.idno_s
      ,gard.idstor
      ,gard.iddet
      ,gard.idunit
      ,gard.idexpdate
      ,gard.fbkg
      ,gard.fwight
      ,gard.fnumdim
      ,gard.fnum
      ,gard.fdep
      ,gard.fwid
      ,gard.fhig
      ,gard.fdarb
      ,gard.fprnum
      ,gard.fquntity
      ,gard.fbouns
      ,gard.fqtow
      ,gard.fpr_items
      ,gard.fpr_c
      ,gard.fpr_sd
      ,gard.fpdis
      ,gard.fpotherdis
      ,gard.fpr_s
      ,gard.fpr_s2
      ,gard.fp_mandob
      ,gard.fcomation_mandob
      ,gard.fpvtax
      ,gard.fvtax
      ,gard.fprinted
      ,gard.fclosed
      ,gard.fdatein
      ,gard.fdateout
      ,gard.fdet
      ,gard.iduser
      ,gard.fnew
      ,gard.fexported
      ,gard.dateentry
      ,gard.fbkgun1
      ,gard.fbkgun2
      ,gard.fbkgun3
      ,gard.deleted
      ,gard.iduserdeleted
      ,gard.datedeleted
      ,gard.fratpr_c
      ,gard.fprward
      ,gard.firstked
      ,gard.fflow
      ,gard.notificationadd
      ,gard.notificationedited
      ,gard.fefect", "fexported", "fnew", "left JOIN invo_gard ON invo_gard.idprogramitems=gard.idprogramitems and invo_gard.idbranch=gard.idbranch and invo_gard.idno_s=gard.idno_s", "idno_s")
                        End If
                    End If


                    'dbrcr
                    If mnufirstkedperson = True Then
                        ' From here most tables pass posted as the first column-name argument and
                        ' an empty key column. The document headers and details pass fexported and
                        ' fnew with idno_s instead.
                        BulkCopysend("dbcr", "dbcr", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idcurrancydbcr
      ,famount
      ,fdbcr
      ,fdate
      ,fprcurrancydbcr
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited", "posted", "", "", "")
                    End If


                    ' The two opening-balance options for cash stores and banks are read
                    ' separately from mnufirstkedperson. Any mix of the three can be on, and each
                    ' sends only its own table.
                    If mnufirstkedcashstor = True Then
                        ' cashstorrased has no detail table and no join. It passes posted as the
                        ' column-name argument and an empty key, the same as dbcr above, and
                        ' nothing afterwards depends on the box after this call.
                        BulkCopysend("cashstorrased", "cashstorrased", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idcashstor
      ,idcurrancy
      ,fprcurrancy
      ,fdate
      ,famount
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry", "posted", "", "", "")
                    End If

                    ' This check runs whether or not cashstorrased was sent. Only mnufirstkedbank
                    ' decides whether bankrased goes.
                    If mnufirstkedbank = True Then
                        ' The list literal ends with a line break and spaces after dateentry.
                        ' These end up inside the column text, where SQL reads them as whitespace.
                        ' The call otherwise matches cashstorrased, with idbank in place of
                        ' idcashstor.
                        BulkCopysend("bankrased", "bankrased", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbank
      ,idcurrancy
      ,fprcurrancy
      ,fdate
      ,famount
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
       ", "posted", "", "", "")
                    End If


                    'ward
                    If mnuward = True Then

                        ' The invo_w header uses the same fexported, fnew and idno_s shape as the
                        ' sales header. Its list ends at firstked, like invo_gard.
                        BulkCopysend("invo_w", "invo_w", "idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked", "fexported", "fnew", "", "idno_s")
                        ' Text left by any earlier step, for example a sales or gard step in this
                        ' same click, stops the ward lines even though the invo_w header above was
                        ' just sent.
                        If txtmsgsend.Text = "" Then
                            ' The ward list has two columns at the end that the other line tables
                            ' here lack: fquntitybefdis and fpdisquntity. The join uses the usual
                            ' three columns against invo_w.
                            BulkCopysend("invo_w", "ward", "ward.idprogramitems
      ,ward.idbranch
      ,ward.idward
      ,ward.idcentercost
      ,ward.idno_s
      ,ward.idstor
      ,ward.iddet
      ,ward.idunit
      ,ward.idexpdate
      ,ward.fbkg
      ,ward.fwight
      ,ward.fnumdim
      ,ward.fnum
      ,ward.fdep
      ,ward.fwid
      ,ward.fhig
      ,ward.fdarb
      ,ward.fprnum
      ,ward.fquntity
      ,ward.fquntityprintedsarf
      ,ward.fbouns
      ,ward.fqtow
      ,ward.fpr_items
      ,ward.fpr_c
      ,ward.fpr_sd
      ,ward.fpdis
      ,ward.fpotherdis
      ,ward.fpr_s
      ,ward.fpr_s2
      ,ward.fp_mandob
      ,ward.fcomation_mandob
      ,ward.fpvtax
      ,ward.fvtax
      ,ward.fprinted
      ,ward.fclosed
      ,ward.fdatein
      ,ward.fdateout
      ,ward.fdet
      ,ward.iduser
      ,ward.fnew
      ,ward.fexported
      ,ward.dateentry
      ,ward.fbkgun1
      ,ward.fbkgun2
      ,ward.fbkgun3
      ,ward.deleted
      ,ward.iduserdeleted
      ,ward.datedeleted
      ,ward.fratpr_c
      ,ward.fprward
      ,ward.firstked
      ,ward.fflow
      ,ward.notificationadd
      ,ward.notificationedited
      ,ward.fefect
      ,ward.fquntitybefdis
      ,ward.fpdisquntity", "fexported", "fnew", "left JOIN invo_w ON invo_w.idprogramitems=ward.idprogramitems and invo_w.idbranch=ward.idbranch and invo_w.idno_s=ward.idno_s", "idno_s")
                        End If
                    End If
                    'u.sarf
                    If mnusarf_w = True Then

                        ' invo_sarf_w has famana after firstked, a column that the gard and ward
                        ' headers do not send. The header is sent whenever mnusarf_w is on,
                        ' whatever the box holds.
                        BulkCopysend("invo_sarf_w", "invo_sarf_w", "idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked
      ,famana", "fexported", "fnew", "", "idno_s")
                        ' As with the other detail checks, sarf_w lines are skipped on any text in
                        ' the box, so headers from this block can reach the server without their
                        ' lines.
                        If txtmsgsend.Text = "" Then
                            ' sarf_w lines join invo_sarf_w on idprogramitems, idbranch and
                            ' idno_s. Every column is qualified with sarf_w because the header
                            ' shares many of these column names.
                            BulkCopysend("invo_sarf_w", "sarf_w", "
       sarf_w.idprogramitems
      ,sarf_w.idbranch
      ,sarf_w.idsarf_w
      ,sarf_w.idcentercost
      ,sarf_w.idno_s
      ,sarf_w.idstor
      ,sarf_w.iddet
      ,sarf_w.idunit
      ,sarf_w.idexpdate
      ,sarf_w.fbkg
      ,sarf_w.fwight
      ,sarf_w.fnumdim
      ,sarf_w.fnum
      ,sarf_w.fdep
      ,sarf_w.fwid
      ,sarf_w.fhig
      ,sarf_w.fdarb
      ,sarf_w.fprnum
      ,sarf_w.fquntity
      ,sarf_w.fbouns
      ,sarf_w.fqtow
      ,sarf_w.fpr_items
      ,sarf_w.fpr_c
      ,sarf_w.fpr_sd
      ,sarf_w.fpdis
      ,sarf_w.fpotherdis
      ,sarf_w.fpr_s
      ,sarf_w.fpr_s2
      ,sarf_w.fp_mandob
      ,sarf_w.fcomation_mandob
      ,sarf_w.fpvtax
      ,sarf_w.fvtax
      ,sarf_w.fprinted
      ,sarf_w.fclosed
      ,sarf_w.fdatein
      ,sarf_w.fdateout
      ,sarf_w.fdet
      ,sarf_w.iduser
      ,sarf_w.fnew
      ,sarf_w.fexported
      ,sarf_w.dateentry
      ,sarf_w.fbkgun1
      ,sarf_w.fbkgun2
      ,sarf_w.fbkgun3
      ,sarf_w.deleted
      ,sarf_w.iduserdeleted
      ,sarf_w.datedeleted
      ,sarf_w.fratpr_c
      ,sarf_w.fprward
      ,sarf_w.firstked
      ,sarf_w.fflow
      ,sarf_w.notificationadd
      ,sarf_w.notificationedited
      ,sarf_w.fefect", "fexported", "fnew", "left JOIN invo_sarf_w ON invo_sarf_w.idprogramitems=sarf_w.idprogramitems and invo_sarf_w.idbranch=sarf_w.idbranch and invo_sarf_w.idno_s=sarf_w.idno_s", "idno_s")
                        End If
                    End If
                    ' mnusarf_s is independent of mnusarf_w. Either, both or neither of the two
                    ' sarf blocks can run on one click.
                    If mnusarf_s = True Then

                        ' In this literal idprogramitems starts a new line at column zero, and
                        ' fmoto and fmotop come before fprcurrancy rather than after fdeliveryp.
                        ' The column text still names the same header columns as invo_sarf_w,
                        ' including famana.
                        BulkCopysend("invo_sarf_s", "invo_sarf_s", "
idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fmoto
      ,fmotop
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked
      ,famana", "fexported", "fnew", "", "idno_s")
                        ' This reads the box after the invo_sarf_s header and every earlier step.
                        ' Any text there keeps sarf_s lines back while leaving the header sent.
                        If txtmsgsend.Text = "" Then
                            ' sarf_s is joined to invo_sarf_s in the same way sarf_w is joined to
                            ' invo_sarf_w, and it sends the same columns under its own prefix,
                            ' with idsarf_s as the line id.
                            BulkCopysend("invo_sarf_s", "sarf_s", "
       sarf_s.idprogramitems
      ,sarf_s.idbranch
      ,sarf_s.idsarf_s
      ,sarf_s.idcentercost
      ,sarf_s.idno_s
      ,sarf_s.idstor
      ,sarf_s.iddet
      ,sarf_s.idunit
      ,sarf_s.idexpdate
      ,sarf_s.fbkg
      ,sarf_s.fwight
      ,sarf_s.fnumdim
      ,sarf_s.fnum
      ,sarf_s.fdep
      ,sarf_s.fwid
      ,sarf_s.fhig
      ,sarf_s.fdarb
      ,sarf_s.fprnum
      ,sarf_s.fquntity
      ,sarf_s.fbouns
      ,sarf_s.fqtow
      ,sarf_s.fpr_items
      ,sarf_s.fpr_c
      ,sarf_s.fpr_sd
      ,sarf_s.fpdis
      ,sarf_s.fpotherdis
      ,sarf_s.fpr_s
      ,sarf_s.fpr_s2
      ,sarf_s.fp_mandob
      ,sarf_s.fcomation_mandob
      ,sarf_s.fpvtax
      ,sarf_s.fvtax
      ,sarf_s.fprinted
      ,sarf_s.fclosed
      ,sarf_s.fdatein
      ,sarf_s.fdateout
      ,sarf_s.fdet
      ,sarf_s.iduser
      ,sarf_s.fnew
      ,sarf_s.fexported
      ,sarf_s.dateentry
      ,sarf_s.fbkgun1
      ,sarf_s.fbkgun2
      ,sarf_s.fbkgun3
      ,sarf_s.deleted
      ,sarf_s.iduserdeleted
      ,sarf_s.datedeleted
      ,sarf_s.fratpr_c
      ,sarf_s.fprward
      ,sarf_s.firstked
      ,sarf_s.fflow
      ,sarf_s.notificationadd
      ,sarf_s.notificationedited
      ,sarf_s.fefect", "fexported", "fnew", "left JOIN invo_sarf_s ON invo_sarf_s.idprogramitems=sarf_s.idprogramitems and invo_sarf_s.idbranch=sarf_s.idbranch and invo_sarf_s.idno_s=sarf_s.idno_s", "idno_s")
                        End If
                    End If

                    'u.trnsfr
                    If mnutransstor = True Then

                        ' invo_trans adds ftranssanftosanf after firstked. Otherwise its header
                        ' columns follow the invo_w header list.
                        BulkCopysend("invo_trans", "invo_trans", "
       idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked
      ,ftranssanftosanf", "fexported", "fnew", "", "idno_s")
                        ' Transfer lines go only when every earlier step left the box empty. A
                        ' transfer header can therefore be on the server while its lines stay
                        ' behind until a later click sends them.
                        If txtmsgsend.Text = "" Then
                            ' Transfer lines carry a second store, cost centre and line id
                            ' (idstortrans, idcentercost2, iddettrans) besides the usual ones.
                            ' Their join on invo_trans uses the same three columns as the other
                            ' documents.
                            BulkCopysend("invo_trans", "trans", "
       trans.idprogramitems
      ,trans.idbranch
      ,trans.idtrans
      ,trans.idcentercost
      ,trans.idcentercost2
      ,trans.idno_s
      ,trans.idstor
      ,trans.idstortrans
      ,trans.iddet
      ,trans.idunit
      ,trans.idexpdate
      ,trans.fbkg
      ,trans.fwight
      ,trans.fnumdim
      ,trans.fnum
      ,trans.fdep
      ,trans.fwid
      ,trans.fhig
      ,trans.fdarb
      ,trans.fprnum
      ,trans.fquntity
      ,trans.fbouns
      ,trans.fqtow
      ,trans.fpr_items
      ,trans.fpr_c
      ,trans.fpr_sd
      ,trans.fpdis
      ,trans.fpotherdis
      ,trans.fpr_s
      ,trans.fpr_s2
      ,trans.fp_mandob
      ,trans.fcomation_mandob
      ,trans.fpvtax
      ,trans.fvtax
      ,trans.fprinted
      ,trans.fclosed
      ,trans.fdatein
      ,trans.fdateout
      ,trans.fdet
      ,trans.iduser
      ,trans.fnew
      ,trans.fexported
      ,trans.dateentry
      ,trans.fbkgun1
      ,trans.fbkgun2
      ,trans.fbkgun3
      ,trans.deleted
      ,trans.iduserdeleted
      ,trans.datedeleted
      ,trans.fratpr_c
      ,trans.fprward
      ,trans.firstked
      ,trans.fflow
      ,trans.notificationadd
      ,trans.notificationedited
      ,trans.fefect
      ,trans.iddettrans
      ,trans.fquntitytrans", "fexported", "fnew", "left JOIN invo_trans ON invo_trans.idprogramitems=trans.idprogramitems and invo_trans.idbranch=trans.idbranch and invo_trans.idno_s=trans.idno_s", "idno_s")
                        End If
                    End If
                    'u.return
                    If mnureturn_w = True Then

                        ' In this list iduser comes before idcurrancyinvo and fprcurrancyinvo. The
                        ' header uses the same fexported, fnew and idno_s arguments as the others.
                        BulkCopysend("invo_return_w", "invo_return_w", "idprogramitems
      ,idbranch
      ,idno_s
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idmandob
      ,fmostalem
      ,fno_i
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,famountback
      ,fprcurrancy
      ,fdiscountp
      ,fdiscount
      ,fdiscountoverp
      ,fdiscountover
      ,fdelivery
      ,fdeliveryp
      ,fmoto
      ,fmotop
      ,fprinted
      ,iduser
      ,idcurrancyinvo
      ,fprcurrancyinvo
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,idbank
      ,famountvisa
      ,idcurrancyvisa
      ,fprcurrancyvisa
      ,fvisa
      ,fcoststepsdateclosed
      ,runperiod
      ,ftaxp
      ,ftax
      ,fclosed
      ,firstked", "fexported", "fnew", "", "idno_s")
                        ' The usual detail check applies. Any text set since the box was cleared
                        ' at the start of the click skips the return_w lines.
                        If txtmsgsend.Text = "" Then
                            ' return_w lines join invo_return_w on the three shared key columns
                            ' and carry idreturn_w as their line id. The list matches the gard
                            ' line list apart from the prefix and the id name.
                            BulkCopysend("invo_return_w", "return_w", "return_w.idprogramitems
      ,return_w.idbranch
      ,return_w.idreturn_w
      ,return_w.idcentercost
      ,return_w.idno_s
      ,return_w.idstor
      ,return_w.iddet
      ,return_w.idunit
      ,return_w.idexpdate
      ,return_w.fbkg
      ,return_w.fwight
      ,return_w.fnumdim
      ,return_w.fnum
      ,return_w.fdep
      ,return_w.fwid
      ,return_w.fhig
      ,return_w.fdarb
      ,return_w.fprnum
      ,return_w.fquntity
      ,return_w.fbouns
      ,return_w.fqtow
      ,return_w.fpr_items
      ,return_w.fpr_c
      ,return_w.fpr_sd
      ,return_w.fpdis
      ,return_w.fpotherdis
      ,return_w.fpr_s
      ,return_w.fpr_s2
      ,return_w.fp_mandob
      ,return_w.fcomation_mandob
      ,return_w.fpvtax
      ,return_w.fvtax
      ,return_w.fprinted
      ,return_w.fclosed
      ,return_w.fdatein
      ,return_w.fdateout
      ,return_w.fdet
      ,return_w.iduser
      ,return_w.fnew
      ,return_w.fexported
      ,return_w.dateentry
      ,return_w.fbkgun1
      ,return_w.fbkgun2
      ,return_w.fbkgun3
      ,return_w.deleted
      ,return_w.iduserdeleted
      ,return_w.datedeleted
      ,return_w.fratpr_c
      ,return_w.fprward
      ,return_w.firstked
      ,return_w.fflow
      ,return_w.notificationadd
      ,return_w.notificationedited
      ,return_w.fefect", "fexported", "fnew", "left JOIN invo_return_w ON invo_return_w.idprogramitems=return_w.idprogramitems and invo_return_w.idbranch=return_w.idbranch and invo_return_w.idno_s=return_w.idno_s", "idno_s")
                        End If
                    End If

                    ' mnutransstorbranch controls both the branch-transfer header and its lines.
                    ' When it is off, neither call is made.
                    If mnutransstorbranch = True Then
                        ' This header list has no idaccked, idperson, idpersonaccount, idmandob,
                        ' idcashstor or idcustdy. It still passes fexported, fnew and idno_s.
                        BulkCopysend("invo_transstorbranch", "invo_transstorbranch", "idprogramitems
                  ,idbranch
                  ,idno_s
                  ,idcentercost
                  ,posted
                  ,fmostalem
                  ,fno_i
                  ,fdate
                  ,fnote
                  ,idcurrancy
                  ,idno_recpt
                  ,famount
                  ,famountback
                  ,fprcurrancy
                  ,fdiscountp
                  ,fdiscount
                  ,fdiscountoverp
                  ,fdiscountover
                  ,fdelivery
                  ,fdeliveryp
                  ,fmoto
                  ,fmotop
                  ,fprinted
                  ,idcurrancyinvo
                  ,fprcurrancyinvo
                  ,iduser
                  ,fnew
                  ,fexported
                  ,dateentry
                  ,deleted
                  ,iduserdeleted
                  ,datedeleted
                  ,idbank
                  ,famountvisa
                  ,idcurrancyvisa
                  ,fprcurrancyvisa
                  ,fvisa
                  ,fcoststepsdateclosed
                  ,runperiod
                  ,ftaxp
                  ,ftax
                  ,fclosed
                  ,firstked", "fexported", "fnew", "", "idno_s")
                        ' Besides the extra columns, this line list sends datedeleted without
                        ' iduserdeleted. Its last entry, fefect, is written without the
                        ' transstorbranch prefix that every other entry in the list has.
                        If txtmsgsend.Text = "" Then
                            ' Branch-transfer lines also carry idbranchtrans and the two endperiod
                            ' columns. The header table has no idaccked or idperson columns, so
                            ' its list is shorter than the other invoice headers.
                            BulkCopysend("invo_transstorbranch", "transstorbranch", "transstorbranch.idprogramitems
                  ,transstorbranch.idbranch
                  ,transstorbranch.idtransstorbranch
                  ,transstorbranch.idcentercost
                  ,transstorbranch.idcentercost2
                  ,transstorbranch.idno_s
                  ,transstorbranch.idstor
                  ,transstorbranch.idbranchtrans
                  ,transstorbranch.idstortrans
                  ,transstorbranch.iddet
                  ,transstorbranch.idunit
                  ,transstorbranch.idexpdate
                  ,transstorbranch.fbkg
                  ,transstorbranch.fwight
                  ,transstorbranch.fnumdim
                  ,transstorbranch.fnum
                  ,transstorbranch.fdep
                  ,transstorbranch.fwid
                  ,transstorbranch.fhig
                  ,transstorbranch.fdarb
                  ,transstorbranch.fprnum
                  ,transstorbranch.fquntity
                  ,transstorbranch.fbouns
                  ,transstorbranch.fqtow
                  ,transstorbranch.fpr_items
                  ,transstorbranch.fpr_c
                  ,transstorbranch.fpr_sd
                  ,transstorbranch.fpdis
                  ,transstorbranch.fpotherdis
                  ,transstorbranch.fpr_s
                  ,transstorbranch.fpr_s2
                  ,transstorbranch.fp_mandob
                  ,transstorbranch.fcomation_mandob
                  ,transstorbranch.fpvtax
                  ,transstorbranch.fvtax
                  ,transstorbranch.fprinted
                  ,transstorbranch.fclosed
                  ,transstorbranch.fdatein
                  ,transstorbranch.fdateout
                  ,transstorbranch.fdet
                  ,transstorbranch.iduser
                  ,transstorbranch.fnew
                  ,transstorbranch.fexported
                  ,transstorbranch.dateentry
                  ,transstorbranch.fbkgun1
                  ,transstorbranch.fbkgun2
                  ,transstorbranch.fbkgun3
                  ,transstorbranch.deleted
                  ,transstorbranch.datedeleted
                  ,transstorbranch.fratpr_c
                  ,transstorbranch.fprward
                  ,transstorbranch.firstked
                  ,transstorbranch.fflow
                  ,transstorbranch.notificationadd
                  ,transstorbranch.notificationedited
                  ,transstorbranch.endperiodidbranch
                  ,transstorbranch.endperiodidbranchtrans
                  ,fefect", "fexported", "fnew", "left JOIN invo_transstorbranch ON invo_transstorbranch.idprogramitems=transstorbranch.idprogramitems and invo_transstorbranch.idbranch=transstorbranch.idbranch and invo_transstorbranch.idno_s=transstorbranch.idno_s", "idno_s")
                        End If
                    End If

                    ' mnuresturant sends three tables: the restinvo header, the restsadr lines
                    ' under the usual box check, and restcostsdad without any check.
                    If mnuresturant = True Then
                        ' restinvo carries idcloseshift, idfloor, idtable and idtakeaway along
                        ' with the invoice columns, and has no idno_recpt. The shift columns
                        ' idcloseshiftuser, fmostalemdateclosed and fwitterdateclosed come at the
                        ' end.
                        BulkCopysend("restinvo", "restinvo", "idprogramitems
                  ,idbranch
                  ,idcloseshift
                  ,idno_s
                  ,idcentercost
                  ,idaccked
                  ,posted
                  ,idfloor
                  ,idtable
                  ,idtakeaway
                  ,idperson
                  ,idpersonaccount
                  ,idmandob
                  ,fmostalem
                  ,fno_i
                  ,fdate
                  ,fnote
                  ,idcashstor
                  ,idcurrancy
                  ,idcustdy
                  ,idpersonaccountcustdy
                  ,famount
                  ,famountback
                  ,fprcurrancy
                  ,fdiscountp
                  ,fdiscount
                  ,fdiscountoverp
                  ,fdiscountover
                  ,fdelivery
                  ,fdeliveryp
                  ,fmoto
                  ,fmotop
                  ,fprinted
                  ,idcurrancyinvo
                  ,fprcurrancyinvo
                  ,iduser
                  ,fnew
                  ,fexported
                  ,dateentry
                  ,deleted
                  ,iduserdeleted
                  ,datedeleted
                  ,idbank
                  ,famountvisa
                  ,idcurrancyvisa
                  ,fprcurrancyvisa
                  ,fvisa
                  ,fcoststepsdateclosed
                  ,runperiod
                  ,ftaxp
                  ,ftax
                  ,fclosed
                  ,firstked
                  ,idusersdad
                  ,fdatesdad
                  ,fselsales
                  ,idpcname
                  ,invuuid
                  ,transdate
                  ,invstatuscode
                  ,invstatus
                  ,submissionid
                  ,longid
                  ,hashkey
                  ,errorcode
                  ,erroemessage
                  ,errortarget
                  ,prosperitypath
                  ,documenttypeversion
                  ,documentType
                  ,idno_s_source
                  ,idno_s_ref
                  ,idcloseshiftuser
                  ,idno_suser
                  ,fmostalemdateclosed
                  ,fwitterdateclosed", "fexported", "fnew", "", "idno_s")
                        ' This check reads the box as left by every earlier step of the click, not
                        ' only restinvo. Text from the sales, gard or transfer blocks also keeps
                        ' the restaurant lines back.
                        If txtmsgsend.Text = "" Then
                            ' This join adds idcloseshift to the usual three columns, so a
                            ' restaurant line matches its invoice only within the same shift.
                            BulkCopysend("restinvo", "restsadr", "
                   restsadr.idprogramitems
                  ,restsadr.idbranch
                  ,restsadr.idcloseshift
                  ,restsadr.idno_s
                  ,restsadr.idrestsadr
                  ,restsadr.idcentercost
                  ,restsadr.idstor
                  ,restsadr.iddet
                  ,restsadr.idunit
                  ,restsadr.idexpdate
                  ,restsadr.fbkg
                  ,restsadr.fwight
                  ,restsadr.fquntity
                  ,restsadr.fquntityprintedsarf
                  ,restsadr.fbouns
                  ,restsadr.fqtow
                  ,restsadr.fpr_items
                  ,restsadr.fpr_sd
                  ,restsadr.fpdis
                  ,restsadr.fpotherdis
                  ,restsadr.fpr_s
                  ,restsadr.fpr_s2
                  ,restsadr.fp_mandob
                  ,restsadr.fcomation_mandob
                  ,restsadr.fpvtax
                  ,restsadr.fvtax
                  ,restsadr.fprinted
                  ,restsadr.fclosed
                  ,restsadr.fdatein
                  ,restsadr.fdateout
                  ,restsadr.fdet
                  ,restsadr.iduser
                  ,restsadr.fnew
                  ,restsadr.fexported
                  ,restsadr.dateentry
                  ,restsadr.fbkgun1
                  ,restsadr.fbkgun2
                  ,restsadr.fbkgun3
                  ,restsadr.deleted
                  ,restsadr.iduserdeleted
                  ,restsadr.datedeleted
                  ,restsadr.fprward
                  ,restsadr.fflow
                  ,restsadr.idcloseshiftrestshow
                  ,restsadr.idno_srestshow
                  ,restsadr.idrestshow
                  ,restsadr.fefect", "fexported", "fnew", "left join restinvo on restinvo.idno_s=restsadr.idno_s and restinvo.idprogramitems=restsadr.idprogramitems and restinvo.idbranch=restsadr.idbranch and restinvo.idcloseshift=restsadr.idcloseshift", "idno_s")
                        End If
                        ' restcostsdad sits outside the message check. It is sent whenever
                        ' mnuresturant is on, even if the restaurant invoice steps left text in
                        ' txtmsgsend.
                        BulkCopysend("restcostsdad", "restcostsdad", "
       idprogramitems
      ,idbranch
      ,idcloseshift
      ,idcentercost
      ,idaccked
      ,posted
      ,idkind
      ,idperson
      ,idpersonaccount
      ,fmostalem
      ,fdate
      ,fnote
      ,idcashstor
      ,idcurrancy
      ,fdbcr
      ,famount
      ,fprcurrancy
      ,iduser
      ,fnew
      ,fexported
      ,dateentry
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,fclosed
      ,idcostitems
      ,idearnitems
      ,idcloseshiftuser", "fexported", "", "", "")
                    End If
                    ' Either of the two cost options sends the one cost table.
                    If mnucost = True Or mnucostbranch = True Then
                        ' cost is sent once when either flag is on. For example, mnucost False and
                        ' mnucostbranch True gives True for the Or, and this single call runs. The
                        ' table passes posted with an empty key and no join.
                        BulkCopysend("cost", "cost", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbranchtrans
      ,idperson
      ,idpersonaccount
      ,idcustdy
      ,idpersonaccountcustdy
      ,idcashstor
      ,idcurrancy
      ,idcostitems
      ,idno_recpt
      ,idosol
      ,fdate
      ,famount
      ,fmostalem
      ,fnote
      ,fprcurrancy
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,fno_recpt
      ,fclosed
      ,fpvtax
      ,idstor
      ,endperiodidbranch
      ,endperiodidbranchtrans
      ,ftaxp", "posted", "", "", "")
                    End If
                    ' Either of the two earn options sends the one earn table.
                    If mnuearn = True Or mnuearnbranch = True Then
                        ' The earn list is the same as the cost list, with idearnitems in place of
                        ' idcostitems. It uses the same posted, no join and empty key arguments,
                        ' so a change to one list can be checked against the other.
                        BulkCopysend("earn", "earn", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbranchtrans
      ,idperson
      ,idpersonaccount
      ,idcustdy
      ,idpersonaccountcustdy
      ,idcashstor
      ,idcurrancy
      ,idearnitems
      ,idno_recpt
      ,idosol
      ,fdate
      ,famount
      ,fmostalem
      ,fnote
      ,fprcurrancy
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,fno_recpt
      ,fclosed
      ,fpvtax
      ,idstor
      ,endperiodidbranch
      ,endperiodidbranchtrans
      ,ftaxp", "posted", "", "", "")
                    End If

                    'sdad
                    If mnusdad_s = True Then
                        ' sdad_s ends with idmandob and fp_mandob, which the sdad_w list does not
                        ' have. Both pass posted with no key.
                        BulkCopysend("sdad_s", "sdad_s", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,fdate
      ,idperson
      ,idpersonaccount
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,fdiscount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,idno_s
      ,notificationadd
      ,notificationedited
      ,fno_recpt
      ,fclosed
      ,idmandob
      ,fp_mandob", "posted", "", "", "")
                    End If
                    ' This check does not depend on mnusdad_s, so sdad_w can be sent in the same
                    ' click as sdad_s or on its own.
                    If mnusdad_w = True Then
                        ' The sdad_w list is the sdad_s list without the two closing mandob
                        ' columns, ending at fclosed.
                        BulkCopysend("sdad_w", "sdad_w", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,fdate
      ,idperson
      ,idpersonaccount
      ,idcashstor
      ,idcurrancy
      ,idcustdy
      ,idpersonaccountcustdy
      ,idno_recpt
      ,famount
      ,fdiscount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,idno_s
      ,notificationadd
      ,notificationedited
      ,fno_recpt
      ,fclosed", "posted", "", "", "")
                    End If

                    ' dis_s and dis_w have separate flags, and each sends one table with no detail
                    ' step after it.
                    If mnudis_s = True Then
                        ' The dis_s list has 19 columns, from idprogramitems to
                        ' notificationedited, and it passes posted with an empty key and no join.
                        BulkCopysend("dis_s", "dis_s", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idcurrancy
      ,fprcurrancy
      ,fdate
      ,famount
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited", "posted", "", "", "")
                    End If

                    ' This is read after dis_s whatever happened there. The box is not checked
                    ' before these posted-style tables.
                    If mnudis_w = True Then
                        ' This list has the same 19 columns as dis_s, in the same order. Only the
                        ' table name in both arguments is different.
                        BulkCopysend("dis_w", "dis_w", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idperson
      ,idpersonaccount
      ,idcurrancy
      ,fprcurrancy
      ,fdate
      ,famount
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited", "posted", "", "", "")
                    End If

                    'transfrombranch
                    If mnutransfrombranch = True Then
                        ' mnutransfrombranch sends branchbank_w, which carries idbranchtrans,
                        ' idbanktrans and the two endperiod columns for the other branch.
                        BulkCopysend("branchbank_w", "branchbank_w", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbank
      ,idcurrancy
      ,idbranchtrans
      ,idbanktrans
      ,fdate
      ,famount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,endperiodidbranch
      ,endperiodidbranchtrans", "posted", "", "", "")
                    End If
                    ' mnutranstobranch is the counterpart flag and sends branchbank_s on its own,
                    ' whether or not branchbank_w was sent.
                    If mnutranstobranch = True Then
                        ' The branchbank_s columns match branchbank_w. This literal ends with a
                        ' line break, so the closing quote sits at the start of the next line.
                        BulkCopysend("branchbank_s", "branchbank_s", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbank
      ,idcurrancy
      ,idbranchtrans
      ,idbanktrans
      ,fdate
      ,famount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,endperiodidbranch
      ,endperiodidbranchtrans
", "posted", "", "", "")
                    End If
                    'bankinout
                    If mnuinbank = True Or mnuoutbank = True Or mnutransfromcashstortrans = True Or mnutranstocashstortrans = True Then
                        ' This one table serves four menu options and is sent when any of them is
                        ' on.
                        BulkCopysend("bankinout", "bankinout", "       
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbank
      ,idcurrancy
      ,idbranchtrans
      ,idcashstortrans
      ,idperson
      ,idpersonaccount
      ,idcashstor
      ,fdate
      ,fdbf
      ,famount
      ,fdbcr
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,idcostitems
      ,idearnitems
      ,fpvtax
      ,fmostalem
      ,endperiodidbranch
      ,endperiodidbranchtrans
      ,ftaxp
      ,idmandob
      ,fp_mandob", "posted", "", "", "")
                    End If
                    ' banktrans has its own flag and is not covered by the four flags that send
                    ' bankinout above.
                    If mnubanktrans = True Then
                        ' Each banktrans row carries two sets of bank, currency, rate and amount
                        ' columns (idbank and idbank2, famount and famount2). The literal ends
                        ' with a line break and spaces before the closing quote.
                        BulkCopysend("banktrans", "banktrans", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idbank
      ,idbank2
      ,idcurrancy
      ,idcurrancy2
      ,fprcurrancy
      ,fprcurrancy2
      ,famount
      ,famount2
      ,fdate
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
       ", "posted", "", "", "")
                    End If
                    ' mnucashstortrans is separate from mnutransfromcashstortrans and
                    ' mnutranstocashstortrans, which send bankinout rather than this table.
                    If mnucashstortrans = True Then
                        ' cashstortrans pairs idcashstor with idcashstor2 and idcurrancy with
                        ' idcurrancy2, and also sends idcloseshift and fclosed. It passes posted
                        ' with no key.
                        BulkCopysend("cashstortrans", "cashstortrans", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,idcashstor
      ,idcashstor2
      ,idcurrancy
      ,idcurrancy2
      ,idcloseshift
      ,fprcurrancy
      ,fprcurrancy2
      ,famount
      ,famount2
      ,fdate
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,fclosed", "posted", "", "", "")
                    End If

                    ' mnusdad_wbranch sends branchsdad_w. It is read on its own, after every cash
                    ' and bank table above.
                    If mnusdad_wbranch = True Then
                        ' branchsdad_w carries idbranchtrans, idcashstortrans and the two
                        ' endperiod columns, and passes posted with an empty key and no join.
                        BulkCopysend("branchsdad_w", "branchsdad_w", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,fdate
      ,idbranchtrans
      ,idcashstortrans
      ,idcashstor
      ,idcurrancy
      ,idno_recpt
      ,famount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,endperiodidbranch
      ,endperiodidbranchtrans", "posted", "", "", "")
                    End If

                    ' mnusdad_sbranch is independent of mnusdad_wbranch, so either of the two
                    ' branch tables can go without the other.
                    If mnusdad_sbranch = True Then
                        ' This list matches branchsdad_w column for column. Only the table name
                        ' passed in both arguments is different.
                        BulkCopysend("branchsdad_s", "branchsdad_s", "
       idprogramitems
      ,idbranch
      ,idcentercost
      ,idaccked
      ,posted
      ,fdate
      ,idbranchtrans
      ,idcashstortrans
      ,idcashstor
      ,idcurrancy
      ,idno_recpt
      ,famount
      ,fprcurrancy
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,notificationadd
      ,notificationedited
      ,endperiodidbranch
      ,endperiodidbranchtrans", "posted", "", "", "")
                    End If

                    ' mnukedmulti is the last option read in full mode. After it only the final
                    ' box check remains, so acckedmulti is always the last table sent when it is
                    ' enabled.
                    If mnukedmulti = True Then
                        ' acckedmulti is the only posted-style table that passes a key column,
                        ' idkedmulti.
                        BulkCopysend("acckedmulti", "acckedmulti", "idprogramitems
      ,idbranch
      ,idkedmulti
      ,idaccked
      ,posted
      ,idcentercost
      ,idcurrancy
      ,famount
      ,fmostalem
      ,fprcurrancy
      ,fdbcr
      ,idperson
      ,idpersonaccount
      ,idcashstor
      ,idno_recptout
      ,idno_recptin
      ,fno_recpt
      ,idbank
      ,idcostitems
      ,idearnitems
      ,idosol
      ,idstor
      ,fnote
      ,deleted
      ,iduserdeleted
      ,datedeleted
      ,iduser
      ,dateentry
      ,oldprof
       ", "posted", "", "", "idkedmulti")


                    End If
                End If
                ' The button caption is shown as the finished message only when no step left text
                ' in txtmsgsend. Any text already there is kept as the result of the run.
                If txtmsgsend.Text = "" Then
                    ' The button caption becomes the finished message only on an empty box. For
                    ' example, in sale-only mode with mnusadr and mnureturn_s both off, only
                    ' person is sent, and the caption appears if that step wrote nothing.
                    txtmsgsend.Text = btnsend.Text
                End If
            End If
        End If
    End Sub


End Class
