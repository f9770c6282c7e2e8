' Copies rows for the current program item and branch (Gidprogramitems, Gidbranch) from the local
' database (localcomp) to the remote one (remotecomp) with SqlBulkCopy. In full-send mode, listed
' transactional tables first have their remote rows for that program item and branch deleted.
' Local rows are then read with a SELECT built from text templates and streamed into the remote
' table of the same name. When the copy succeeds, the sent local rows are flagged as exported.
' Errors are appended to txtmsgsend rather than raised.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "send"

    Private Sub BulkCopysend(ByVal mdbf As String, ByVal mtab As String, ByVal mflds As String, ByVal mfldexport As String, ByVal mfldnew As String, ByVal mleftjoin As String, ByVal midfld As String)
        Try

            ' Spaces and line breaks are stripped so that the split column names used for the
            ' bulk-copy mappings carry no padding.
            mflds = mflds.Replace(" ", "")
            mflds = mflds.Replace(vbCrLf, "")


            ' Only these tables get a remote delete before sending, and only when the all-send
            ' option is selected. Other tables are copied without clearing the remote side first.
            If mtab = ("restinvo") Or mtab = "cost" Or mtab = "earn" Or mtab = "invo_s" Or mtab = "invo_return_s" Or mtab = "invo_w" Or mtab = "invo_return_w" Or mtab = "invo_transstorbranch" Or mtab = "invo_trans" Or mtab = "invo_gard" Or mtab = "invo_sarf_s" Or mtab = "invo_sarf_w" Or mtab = "banktrans" Or mtab = "cashstortrans" Or mtab = "cashstorrased" Or mtab = "bankrased" Or mtab = "dbcr" Or mtab = "bankinout" Or mtab = "acckedmulti" Or mtab = "branchsdad_s" Or mtab = "branchsdad_w" Or mtab = "branchbank_s" Or mtab = "branchbank_w" Or mtab = "cost" Or mtab = "earn" Or mtab = "sdad_s" Or mtab = "sdad_w" Or mtab = "dis_s" Or mtab = "dis_w" Or mtab = "restcostsdad" Then
                If optallsend.Checked = True Then
                    Using bcon As New SqlConnection(remotecomp)
                        Dim dele As String = ""
                        ' This group is built from a "cost" template and the second group from a
                        ' "sadr"/"invo_s" template. The template words are then renamed to the
                        ' real table names by plain string replacement.
                        If mtab = "banktrans" Or mtab = "cashstortrans" Or mtab = "cashstorrased" Or mtab = "bankrased" Or mtab = "dbcr" Or mtab = "bankinout" Or mtab = "acckedmulti" Or mtab = "branchsdad_s" Or mtab = "branchsdad_w" Or mtab = "branchbank_s" Or mtab = "branchbank_w" Or mtab = "cost" Or mtab = "earn" Or mtab = "sdad_s" Or mtab = "sdad_w" Or mtab = "dis_s" Or mtab = "dis_w" Or mtab = "restcostsdad" Then
                            ' acckedmulti and restcostsdad have no edited companion table, so only
                            ' their main table is deleted.
                            If mtab <> "acckedmulti" And mtab <> "restcostsdad" Then
                                dele &= " delete editedcost  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "
                            End If

                            ' Replacing "cost" renames both statements at once, because
                            ' "editedcost" contains "cost". For example, mtab "earn" gives "delete
                            ' editedearn … delete earn". "cost" itself needs no replacement.
                            dele &= " delete cost  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "
                            If mtab = "earn" Then
                                dele = dele.Replace("cost", "earn")
                            End If
                            If mtab = "banktrans" Then
                                dele = dele.Replace("cost", "banktrans")
                            End If
                            If mtab = "cashstortrans" Then
                                dele = dele.Replace("cost", "cashstortrans")
                            End If
                            If mtab = "dis_s" Then
                                dele = dele.Replace("cost", "dis_s")
                            End If
                            If mtab = "dis_w" Then
                                dele = dele.Replace("cost", "dis_w")
                            End If
                            If mtab = "sdad_s" Then
                                dele = dele.Replace("cost", "sdad_s")
                            End If
                            If mtab = "sdad_w" Then
                                dele = dele.Replace("cost", "sdad_w")
                            End If

                            If mtab = "cashstorrased" Then
                                dele = dele.Replace("cost", "cashstorrased")
                            End If
                            If mtab = "bankrased" Then
                                dele = dele.Replace("cost", "bankrased")
                            End If
                            If mtab = "dbcr" Then
                                dele = dele.Replace("cost", "dbcr")
                            End If
                            If mtab = "bankinout" Then
                                dele = dele.Replace("cost", "bankinout")
                            End If
                            If mtab = "acckedmulti" Then
                                dele = dele.Replace("cost", "acckedmulti")
                            End If
                            If mtab = "branchsdad_s" Then
                                dele = dele.Replace("cost", "branchsdad_s")
                            End If
                            If mtab = "branchsdad_w" Then
                                dele = dele.Replace("cost", "branchsdad_w")
                            End If
                            If mtab = "branchbank_s" Then
                                dele = dele.Replace("cost", "branchbank_s")
                            End If
                            If mtab = "branchbank_w" Then
                                dele = dele.Replace("cost", "branchbank_w")
                            End If
                            If mtab = "restcostsdad" Then
                                dele = dele.Replace("cost", "restcostsdad")
                            End If
                        Else
                            ' restinvo skips the edited detail table. Every other table in this
                            ' branch deletes an edited detail table, the detail table, optionally
                            ' an edited invoice table, and then the invoice table.
                            If mtab <> "restinvo" Then
                                dele &= " delete editedsadr  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "
                            End If
                            dele &= " delete sadr  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "


                            ' Only these four invoice kinds also clear an edited invoice table. It
                            ' is renamed together with invo_s by the replacements below.
                            If mtab = "invo_return_s" Or mtab = "invo_return_w" Or mtab = "invo_s" Or mtab = "invo_w" Then
                                dele &= " delete editedinvo_s  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "
                            End If

                            dele &= " delete invo_s  " & " WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " & vbCrLf & "OPTION(RECOMPILE) "

                            ' Example: mtab "invo_w" yields "delete editedward … delete ward …
                            ' delete editedinvo_w … delete invo_w". For "invo_s", no rename runs
                            ' and the template stands.
                            If mtab = "invo_w" Then
                                dele = dele.Replace("sadr", "ward")
                                dele = dele.Replace("invo_s", "invo_w")
                            End If
                            If mtab = "invo_return_s" Then
                                dele = dele.Replace("sadr", "return_s")
                                dele = dele.Replace("invo_s", "invo_return_s")
                            End If
                            If mtab = "invo_return_w" Then
                                dele = dele.Replace("sadr", "return_w")
                                dele = dele.Replace("invo_s", "invo_return_w")
                            End If
                            If mtab = "invo_transstorbranch" Then
                                dele = dele.Replace("sadr", "transstorbranch")
                                dele = dele.Replace("invo_s", "invo_transstorbranch")
                            End If
                            If mtab = "invo_trans" Then
                                dele = dele.Replace("sadr", "trans")
                                dele = dele.Replace("invo_s", "invo_trans")
                            End If
                            If mtab = "invo_gard" Then
                                dele = dele.Replace("sadr", "gard")
                                dele = dele.Replace("invo_s", "invo_gard")
                            End If
                            If mtab = "invo_sarf_s" Then
                                dele = dele.Replace("sadr", "sarf_s")
                                dele = dele.Replace("invo_s", "invo_sarf_s")
                            End If
                            If mtab = "invo_sarf_w" Then
                                dele = dele.Replace("sadr", "sarf_w")
                                dele = dele.Replace("invo_s", "invo_sarf_w")
                            End If
                            If mtab = "restinvo" Then
                                dele = dele.Replace("sadr", "restsadr")
                                dele = dele.Replace("invo_s", "restinvo")
                            End If
                        End If
                        bcon.Open()
                        ' Ids are written into the SQL as literal text, not passed as command
                        ' parameters, so the @ names here are only placeholders.
                        dele = dele.Replace("@idprogramitems", CStr(Gidprogramitems))
                        dele = dele.Replace("@idbranch", CStr(Gidbranch))
                        Dim delecmd As New SqlCommand(dele, bcon)
                        delecmd.ExecuteNonQuery()

                    End Using
                End If
            End If

            Using bcon As New SqlConnection(localcomp)

                ' Base query: the given columns from mtab plus any join text, limited to the
                ' current program item and branch. The @ tokens are filled in by the Replace calls
                ' below.
                Dim s As String = "SELECT " & mflds & " FROM @mtab " & "@leftjoin " & "WHERE @mtab.idprogramitems=@idprogramitems AND @mtab.idbranch=@idbranch "


                ' Rows are filtered by export flags in insert-only mode. The filter also applies
                ' regardless of mode when mdbf is "person" or mtab is one of these master tables.
                If optinsertsend.Checked = True Or mdbf = "person" Or mtab = "bank" Or mtab = "stor" Or mtab = "cashstor" Or mtab = "groupperson" Or mtab = "kindperson" Or mtab = "acckedmulti" Then
                    If mfldexport <> "" Then
                        ' Skips rows already marked exported, so repeated sends in this mode do
                        ' not duplicate remote rows.
                        s &= " and @mtab." & mfldexport & "<>1 "
                        ' For detail tables, only rows whose header row in mdbf is already flagged
                        ' exported are sent. This keeps details from arriving before their header.
                        If mtab = "persondb" Or mtab = "personcr" Or mtab = "sadr" Or mtab = "return_s" Or mtab = "ward" Or mtab = "return_w" Or mtab = "transstorbranch" Or mtab = "trans" Or mtab = "gard" Or mtab = "sarf_s" Or mtab = "sarf_w" Or mtab = "restsadr" Then
                            s &= " and @mdbf." & mfldexport & "=1 "
                        End If
                    End If
                    ' Further limits the rows to those whose header row carries the mfldnew flag
                    ' set to 1.
                    If mfldnew <> "" Then
                        s &= " and @mdbf." & mfldnew & "=1 "
                    End If
                End If


                ' Placeholders are resolved by plain text substitution, so a parameter whose value
                ' is empty leaves nothing in its place.
                s = s.Replace("@midfld", midfld)
                s = s.Replace("@mdbf", mdbf)
                s = s.Replace("@mtab", mtab)
                s = s.Replace("@leftjoin", mleftjoin)
                s = s.Replace("@idprogramitems", CStr(Me.Gidprogramitems))
                s = s.Replace("@idbranch", CStr(Gidbranch))
                ' The recompile hint is appended after all filters so it ends the statement.
                s &= " OPTION(RECOMPILE)"


                Dim mycomm As New SqlCommand(s, bcon)
                ' Defaults to 300 seconds. A numeric entry in txttimeoutsendrecv overrides it, and
                ' the bulk copy below reuses the same value.
                mycomm.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    mycomm.CommandTimeout = CInt(txttimeoutsendrecv.Text)
                End If
                bcon.Open()
                Dim success As Boolean = False
                Try
                    ' The reader streams straight into SqlBulkCopy, so the whole source set is
                    ' never held in memory. The local connection stays busy until the reader is
                    ' disposed.
                    Using myreader As SqlDataReader = mycomm.ExecuteReader()
                        Using destinationcon As New SqlConnection(remotecomp)
                            Using bulkCopy As New SqlBulkCopy(destinationcon)
                                ' Rows are committed to the remote table in batches of 10000.
                                ' NotifyAfter only sets how often the SqlRowsCopied event would
                                ' fire.
                                bulkCopy.BatchSize = 10000
                                bulkCopy.NotifyAfter = 5000
                                bulkCopy.BulkCopyTimeout = mycomm.CommandTimeout
                                bulkCopy.DestinationTableName = mtab


                                ' Removes the "mtab." qualifiers so each name matches the reader's
                                ' column name. For example, "sadr.id,sadr.qty" with mtab "sadr"
                                ' becomes "id,qty".
                                mflds = mflds.Replace(mtab & ".", "")
                                ' Each column is mapped to a destination column of the same name.
                                ' Any name missing on either side makes WriteToServer throw, which
                                ' is caught below.
                                Dim alflds() As String = mflds.Split(New String() {","}, StringSplitOptions.None)
                                For numi As Integer = 0 To alflds.Length - 1
                                    bulkCopy.ColumnMappings.Add(alflds(numi), alflds(numi))
                                Next

                                destinationcon.Open()
                                ' success is set only after every row has been written without an
                                ' exception.
                                bulkCopy.WriteToServer(myreader)
                                success = True

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' A failed copy leaves success False, so no local rows are flagged exported
                    ' and they stay eligible for the next send.
                    success = False

                    txtmsgsend.Text &= " in insert record " & ex.Message & " " & ex.Source
                End Try

                ' The export flag is set only after a fully successful copy, so a partial failure
                ' does not hide unsent rows.
                If success = True Then
                    Try
                        ' Uses the same join and scope as the SELECT, so it flags the rows that
                        ' were just read. It does not repeat the "<>1" filter, which is harmless
                        ' because it only sets the flag to 1.
                        s = "update @mtab set @mtab." & mfldexport & "=1 " & "FROM @mtab " & "@leftjoin " & "WHERE @mtab.idprogramitems=@idprogramitems AND @mtab.idbranch=@idbranch "
                        If mtab = "persondb" Or mtab = "personcr" Or mtab = "sadr" Or mtab = "return_s" Or mtab = "ward" Or mtab = "return_w" Or mtab = "transstorbranch" Or mtab = "trans" Or mtab = "gard" Or mtab = "sarf_s" Or mtab = "sarf_w" Or mtab = "restsadr" Then
                            s &= " and @mdbf." & mfldexport & "=1 "
                        End If
                        ' Here the mfldnew condition depends only on insert-only mode, not on the
                        ' person and master-table cases that also add it to the SELECT.
                        If optinsertsend.Checked = True Then
                            If mfldnew <> "" Then
                                s &= " and @mdbf." & mfldnew & "=1 "
                            End If
                        End If
                        s = s.Replace("@midfld", midfld)
                        s = s.Replace("@mdbf", mdbf)
                        s = s.Replace("@mtab", mtab)
                        s = s.Replace("@leftjoin", mleftjoin)
                        s = s.Replace("@idprogramitems", CStr(Me.Gidprogramitems))
                        s = s.Replace("@idbranch", CStr(Gidbranch))
                        s &= " OPTION(RECOMPILE)"
                        ' The command object is reused on the local connection. This works because
                        ' the reader has already been disposed and the connection is free.
                        mycomm.CommandText = s
                        mycomm.ExecuteNonQuery()
                    Catch ex As Exception
                        txtmsgsend.Text &= " in update exported " & ex.Message & " " & ex.Source
                    End Try

                End If


            End Using
        Catch ex As Exception
            ' Catches failures outside the inner handlers, such as a failed remote delete or
            ' connection. A failed delete skips the send for this table entirely.
            txtmsgsend.Text &= " " & ex.Message & " " & ex.Source
        End Try
    End Sub

#End Region
#Region "code automatic"
#End Region
End Class
