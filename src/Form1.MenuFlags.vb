' Reads which menu items are visible for the current program item from the secmnu table and copies
' them into the form's menu flag fields. It also checks whether dbo.main has an identity column
' named idname, which turns GchkremoveIDENTITY_INSERT off. reloadoptfromdb builds one UNION ALL
' query and runs it once. It then walks the rows and sets the matching flag for each menu name it
' finds. A flag with no matching row keeps whatever value it already had, so the method only
' switches options on (mnukedmulti aside) and never resets the other flags.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub reloadoptfromdb()
        Try
            ' Every branch of the query reuses this filter, so the single Gidprogramitems value
            ' limits all the menu lookups to one program item.
            Dim sqlwhere As String = " where idprogramitems=" & Gidprogramitems

            Using conn As New SqlConnection(localcomp)
            Dim Sql As String

            ' Each branch returns at most one row because of TOP 1, even if secmnu holds
            ' duplicates, and returns a row only when mnuvis=1. For example, a visible mnucost
            ' entry for the current item yields the single row ('mnucost', 1).
            Sql = "     SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnureturn_s' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusadr' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuresturant' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuward' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuinputgard' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnureturn_w' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutransstorbranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnucost' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuearn' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnubanktrans' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnucashstortrans' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudis_s' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudis_w' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnufirstkedcashstor' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnufirstkedbank' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnufirstkedperson' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuinbank' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuoutbank' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutransfromcashstortrans' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutranstocashstortrans' and mnuvis=1 "
            ' Unlike the other branches, this one has no mnuvis=1 filter. The mnukedmulti row
            ' comes back whether the item is visible or hidden, so its flag can be set to false as
            ' well as true.
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnukedmulti' "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusarf_s' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusarf_w' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusdad_sbranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusdad_wbranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutransfrombranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutranstobranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnutransstor' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnucostbranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnuearnbranch' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusdad_s' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnusdad_w' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudefbank' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudefstor' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudefcashstor' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnudefgroupperson' and mnuvis=1 "
            Sql = Sql & " union all  SELECT top 1 mnuname,mnuvis from secmnu " & sqlwhere & " and mnuname ='mnukindperson' and mnuvis=1 "


            ' Appends one row per identity column of dbo.main, with the constant 1 as its second
            ' column. UNION ALL takes its column names from the first branch, so the identity
            ' column's name arrives under mnuname. If the table has no identity column, no row is
            ' added.
            Sql += " UNION ALL SELECT name AS mnuname, 1
                FROM sys.identity_columns
                WHERE object_id = OBJECT_ID('dbo.main') "


            Dim cmd As New SqlCommand(Sql, conn)

            ' A connection fresh from the Using block starts closed, so in practice this always
            ' opens it.
            If conn.State <> ConnectionState.Open Then conn.Open()

            Dim rd As SqlDataReader = cmd.ExecuteReader()

            ' On an empty result the loop is skipped and every flag keeps its earlier value.
            If rd.HasRows Then
                While rd.Read = True

                    ' Each If is tested on its own for every row, and a row's name matches at most
                    ' one of them. The flag takes the row's mnuvis value, which is 1 for every
                    ' branch except mnukedmulti.
                    If rd("mnuname") = "mnureturn_s" Then mnureturn_s = rd("mnuvis")
                    If rd("mnuname") = "mnureturn_w" Then mnureturn_w = rd("mnuvis")
                    If rd("mnuname") = "mnutransstorbranch" Then mnutransstorbranch = rd("mnuvis")
                    ' mnusadr is assigned only while it is still False. Once set, it stays set,
                    ' even if the mnuresturant row handled below also targets it.
                    If rd("mnuname") = "mnusadr" And mnusadr = False Then mnusadr = rd("mnuvis")
                    If rd("mnuname") = "mnucost" Then mnucost = rd("mnuvis")
                    If rd("mnuname") = "mnuearn" Then mnuearn = rd("mnuvis")
                    If rd("mnuname") = "mnucostbranch" Then mnucostbranch = rd("mnuvis")
                    If rd("mnuname") = "mnuearnbranch" Then mnuearnbranch = rd("mnuvis")
                    If rd("mnuname") = "mnusdad_s" Then mnusdad_s = rd("mnuvis")
                    If rd("mnuname") = "mnusdad_w" Then mnusdad_w = rd("mnuvis")
                    If rd("mnuname") = "mnudefbank" Then mnudefbank = rd("mnuvis")
                    If rd("mnuname") = "mnudefstor" Then mnudefstor = rd("mnuvis")
                    If rd("mnuname") = "mnudefcashstor" Then mnudefcashstor = rd("mnuvis")
                    If rd("mnuname") = "mnudefgroupperson" Then mnudefgroupperson = rd("mnuvis")
                    If rd("mnuname") = "mnukindperson" Then mnukindperson = rd("mnuvis")
                    If rd("mnuname") = "mnubanktrans" Then mnubanktrans = rd("mnuvis")
                    If rd("mnuname") = "mnucashstortrans" Then mnucashstortrans = rd("mnuvis")
                    If rd("mnuname") = "mnudis_s" Then mnudis_s = rd("mnuvis")
                    If rd("mnuname") = "mnudis_w" Then mnudis_w = rd("mnuvis")
                    If rd("mnuname") = "mnufirstkedcashstor" Then mnufirstkedcashstor = rd("mnuvis")
                    If rd("mnuname") = "mnufirstkedbank" Then mnufirstkedbank = rd("mnuvis")
                    If rd("mnuname") = "mnufirstkedperson" Then mnufirstkedperson = rd("mnuvis")
                    If rd("mnuname") = "mnuinbank" Then mnuinbank = rd("mnuvis")
                    If rd("mnuname") = "mnuoutbank" Then mnuoutbank = rd("mnuvis")
                    If rd("mnuname") = "mnutransfromcashstortrans" Then mnutransfromcashstortrans = rd("mnuvis")
                    If rd("mnuname") = "mnutranstocashstortrans" Then mnutranstocashstortrans = rd("mnuvis")
                    If rd("mnuname") = "mnukedmulti" Then mnukedmulti = rd("mnuvis")
                    If rd("mnuname") = "mnusarf_s" Then mnusarf_s = rd("mnuvis")
                    If rd("mnuname") = "mnusarf_w" Then mnusarf_w = rd("mnuvis")
                    If rd("mnuname") = "mnusdad_sbranch" Then mnusdad_sbranch = rd("mnuvis")
                    If rd("mnuname") = "mnusdad_wbranch" Then mnusdad_wbranch = rd("mnuvis")
                    If rd("mnuname") = "mnutransfrombranch" Then mnutransfrombranch = rd("mnuvis")
                    If rd("mnuname") = "mnutranstobranch" Then mnutranstobranch = rd("mnuvis")
                    If rd("mnuname") = "mnutransstor" Then mnutransstor = rd("mnuvis")
                    ' mnuresturant has its own flag only when Gidprogramitems is 4. For any other
                    ' item, say 2, a visible mnuresturant row sets mnusadr instead, and only if
                    ' mnusadr is not already set.
                    If rd("mnuname") = "mnuresturant" And Gidprogramitems = 4 Then
                        mnuresturant = rd("mnuvis")
                    ElseIf rd("mnuname") = "mnuresturant" Then
                        ' A visible restaurant entry on a non-4 item turns mnusadr on even when no
                        ' visible mnusadr row was returned.
                        If mnusadr = False Then mnusadr = rd("mnuvis")
                    End If
                    If rd("mnuname") = "mnuward" Then mnuward = rd("mnuvis")
                    If rd("mnuname") = "mnuinputgard" Then mnuinputgard = rd("mnuvis")

                    ' This matches only the identity-column row from the last branch. The
                    ' comparison trims and lowercases the name, so IdName or " idname " also
                    ' match. If no such column exists, GchkremoveIDENTITY_INSERT keeps its
                    ' previous value.
                    If rd("mnuname").ToString.Trim.ToLower = "idname" Then GchkremoveIDENTITY_INSERT = False
                End While
            End If
            ' The connection is closed and disposed explicitly here. End Using disposes it again,
            ' which SqlConnection allows.
            conn.Close()
            conn.Dispose()
            rd.Close()
            End Using
        Catch ex As Exception
            ' Any failure while building, opening or reading is shown to the user with the message
            ' and source. Flags assigned from rows read before the failure keep their new values.
            MsgBox(ex.Message & " " & ex.Source)
        End Try
    End Sub

End Class
