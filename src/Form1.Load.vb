' Loads the form's settings from plain text files in the current directory and prepares the
' database connections before any transfer runs. The importexport file is read first and must name
' the remote server and database, or the program ends. Next come the saved checkbox and interval
' options, then optional local SQL instance overrides, then dataprog, which supplies the branch
' and program ids and the local database file. Connections to the server are then tested for
' receiving and then for sending. Only if both succeed do the setup routines run and the timer
' intervals get set from the text boxes.
Imports System.IO
Imports System.Security
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        ' These defaults hold unless the instant file read further down replaces them.
        Gserverinstant = "SQLMOHSEN"
        Gserverinstantpass = "YOUR_SQL_PASSWORD"
        Gserverinstantiduser = "sa"
        Gserverinstantdatabase = "" 'Database by branch in backoffice not use here


        ' Every config file is found under the process's current directory, lower-cased, not under
        ' the executable's folder.
        Gcurdir = LCase(CurDir())
        ' Cleared first so that the check after the Try block catches both a missing file and a
        ' read that failed partway.
        mipimportexport = ""
        mdbimportexport = ""
        Try
            If File.Exists(Gcurdir & "\importexport") Then
                Dim lines() As String
                ' The file needs at least two lines: the server address, then the database name. A
                ' one-line file sets the server, then throws on lines(1), leaving the database
                ' empty, so the program ends at the check below.
                lines = System.IO.File.ReadAllLines(Gcurdir & "\importexport")
                mipimportexport = lines(0)
                mdbimportexport = lines(1)
                ' The user and password used here are the values set at this point, so changes
                ' read later from the instant file do not reach remotecomp.
                remotecomp = "server=" & mipimportexport & ";database=" & mdbimportexport & ";User ID=" & _
                Gserverinstantiduser & ";Password=" & _
                Gserverinstantpass & ";Connect Timeout=120"
            End If

        Catch ex As Exception
            ' The error is logged and shown in both message boxes, and execution falls through to
            ' the emptiness check.
            savrerr(Me.Name, ex.ToString)
            txtmsgrecv.Text = ex.Message & " " & ex.Source
            txtmsgsend.Text = ex.Message & " " & ex.Source
        End Try

        ' End stops the whole application at once, with no further form events.
        If mipimportexport = "" Or mdbimportexport = "" Then
            MsgBox("Error in " & Gcurdir & "\importexport")
            End
        End If


        ' Values sit on even-numbered lines (2, 4, 6, ...). i steps by 2 and lines(i-1) reads line
        ' i, so odd lines are skipped. A shorter file leaves the remaining controls at their
        ' current state.
        If File.Exists(Gcurdir & "\optautosendtoserver") Then
            Dim lines() As String
            lines = System.IO.File.ReadAllLines(Gcurdir & "\optautosendtoserver")
            Dim i As Integer
            i = 2
            If lines.Count >= i Then
                ' Only 0 or 1 is applied, and the text is converted to Boolean on assignment, so
                ' "1" checks the box.
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkrecvmaindet.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkrecvupdatemain.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkautorcv.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkautosend.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    optallrecv.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    optallsend.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If IsNumeric(Trim(lines(i - 1))) Then
                    If Val(Trim(lines(i - 1))) >= 60 Then
                        txtinterevalrecv.Text = Trim(lines(i - 1))
                    End If
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If IsNumeric(Trim(lines(i - 1))) Then
                    If Val(Trim(lines(i - 1))) >= 120 Then
                        txttimeoutsendrecv.Text = Trim(lines(i - 1))
                    End If
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkupdaterecv.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chkupdatesend.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chksenddatebranch.Checked = Trim(lines(i - 1))
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If IsNumeric(Trim(lines(i - 1))) Then
                    If Val(Trim(lines(i - 1))) >= 60 Then
                        txtinterevalsend.Text = Trim(lines(i - 1))
                    End If
                End If
            End If
            i = i + 2
            If lines.Count >= i Then
                If Trim(lines(i - 1)) = 0 Or Trim(lines(i - 1)) = 1 Then
                    chksaleonly.Checked = Trim(lines(i - 1))
                End If
            End If
        End If


        ' Up to four lines are read, in this order: instance name, password, user, database. A
        ' blank line falls back to the default for that value.
        If File.Exists(Gcurdir & "\instant") Then
            Dim lines() As String
            lines = System.IO.File.ReadAllLines(Gcurdir & "\instant")
            If lines.Count >= 1 Then
                Gserverinstant = lines(0)
                If Trim(Gserverinstant) = "" Then
                    Gserverinstant = "SQLMOHSEN"
                End If
            End If
            If lines.Count >= 2 Then
                Gserverinstantpass = lines(1)
                If Trim(Gserverinstantpass) = "" Then
                    Gserverinstantpass = "YOUR_SQL_PASSWORD"
                End If
            End If
            If lines.Count >= 3 Then
                Gserverinstantiduser = lines(2)
                If Trim(Gserverinstantiduser) = "" Then
                    Gserverinstantiduser = "sa"
                End If
            End If
            If lines.Count >= 4 Then
                Gserverinstantdatabase = lines(3)
                If Trim(Gserverinstantdatabase) = "" Then
                    Gserverinstantdatabase = ""
                End If

                ' A non-empty database switches Grunweb on. This code never sets it back to False.
                If Gserverinstantdatabase <> "" Then
                    Grunweb = True
                End If

            End If



        End If


        ' dataprog must have at least five lines: branch id, program id, program-items id,
        ' language option, user id.
        If File.Exists(Gcurdir & "\dataprog") Then

            Dim lines() As String
            lines = System.IO.File.ReadAllLines(Gcurdir & "\dataprog")
            Gidbranch = lines(0)
            idbranch.Text = lines(0)
            Gidprogram = lines(1)
            Gidprogramitems = lines(2)
            idprogramitems.Text = lines(2)
            mlastdataprogidprgramitems = Gidprogramitems
            mlastdataprogidbranch = Gidbranch

            Dim stropt As String
            stropt = lines(3)
            ' Only 2 is kept as the language option. Any other number, or non-numeric text,
            ' becomes 1.
            If IsNumeric(stropt) Then
                moptlangstart = CInt(stropt)
                If moptlangstart <> 2 Then
                    moptlangstart = 1
                End If
            Else
                moptlangstart = 1
            End If
            iduser.Text = lines(4)

            Dim Files() As String
            ' Only the first file GetFiles returns is used, because of Exit For. Example:
            ' "c:\data\al01.mdf" loses its first character, then ".mdf", then "\", "." and ":",
            ' giving "dataal01".
            Files = System.IO.Directory.GetFiles(Gcurdir, "al*.mdf")
            Dim xFiles As String = ""
            For Each xFiles In Files
                Gdatabasewithfolder = ""
                Gdatabasewithfolder = Mid(xFiles, 2)
                Gdatabasewithfolder = Replace(LCase(Gdatabasewithfolder), ".mdf", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace("\", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(".", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(":", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(" ", "")
                Exit For
            Next

            ' When no al*.mdf exists and the path contains "autosendtoserver", a fixed database
            ' name is used instead.
            If Gdatabasewithfolder = "" And InStr(Gcurdir, "autosendtoserver") > 0 Then
                Gdatabasewithfolder = "ready902melrario"
            End If

            If Gdatabasewithfolder = "" Then   'Not use in web
                MsgBox("Error in not Databasewithfolder " & Gcurdir)
                End
            End If


            ' Both strings target a named instance on the local machine (".\"). localserver names
            ' no database, so it opens the login's default database.
            localcomp = "server=.\" & Gserverinstant & ";database=" & Gdatabasewithfolder & ";User ID=" & _
                Gserverinstantiduser & ";Password=" & _
                Gserverinstantpass & ";Connect Timeout=120"

            localserver = "server=.\" & Gserverinstant & ";User ID=" & _
                Gserverinstantiduser & ";Password=" & _
                Gserverinstantpass & ";Connect Timeout=120"


        End If


        ' If dataprog is absent, these ids keep whatever values they already had, and a zero in
        ' any of them ends the program.
        If Gidbranch = 0 Or Gidprogramitems = 0 Or Gidprogram = 0 Then
            MsgBox("Error in " & Gcurdir & "\dataprog")
            End
        End If

        ' linkedtoserver reports its result through mlinckok. The send link is tried only after
        ' the receive link succeeds. If either fails, the rest of setup is skipped and the timers
        ' keep their existing intervals.
        linkedtoserver("btnrecv")
        If mlinckok = False Then
            txtmsgrecv.Text = "خطأ فى الاتصال بالسيرفر"
        Else
            Call linkedtoserver("btnsend")
            If mlinckok = False Then
                txtmsgsend.Text = "خطأ فى الاتصال بالسيرفر"
            Else


                ' These run only when both links are up. chkautorcv is tested after
                ' reloadoptfromdb, so it reflects the state left by that call.
                Call createxportbranchremot()
                Call reloadoptfromdb()

                If chkautorcv.Checked = True Then
                    Call ment("extracode")
                End If

                Call updateexportbranchfirsrowkind()

                If IsNumeric(txtinterevalsend.Text) Then
                    ' Seconds convert to milliseconds, so 60 gives 60000. The timers are not
                    ' enabled here.
                    Timersend.Interval = CInt(txtinterevalsend.Text) * 1000
                End If

                If IsNumeric(txtinterevalrecv.Text) Then
                    Timerrecv.Interval = CInt(txtinterevalrecv.Text) * 1000
                End If

            End If
        End If


    End Sub

End Class
