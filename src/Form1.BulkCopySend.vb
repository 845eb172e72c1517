' Copies one table's rows for the current program item and branch from the local SQL Server
' connection (localcomp) to the remote one (remotecomp), then flags the copied local rows as
' exported. When the "send all" option is on and the table is a transactional one, it first
' deletes the remote copies of that table and its companion tables for the same program item and
' branch. Rows are then read locally through a SELECT built from caller-supplied field, join and
' flag names and streamed with SqlBulkCopy. Finally an UPDATE with the same filter sets the export
' flag. Any error is appended to txtmsgsend rather than rethrown.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub BulkCopysend(ByVal mdbf As String, mtab As String, mflds As String, mfldexport As String, mfldnew As String, mleftjoin As String, midfld As String)
        Try
            ' Spaces and CR/LF are stripped so the list can later be split on commas into exact
            ' column names for the bulk-copy mappings. A field list written over several lines,
            ' such as "sadr.id,\r\n sadr.price", becomes "sadr.id,sadr.price".
            mflds = mflds.Replace(" ", "")
            mflds = mflds.Replace(Chr(13) + Chr(10), "")
            ' Only these transactional tables get a remote delete before sending. Other tables
            ' skip straight to the local read and bulk copy.
            If mtab = "restinvo" Or mtab = "cost" Or mtab = "earn" Or
               mtab = "invo_s" _
               Or mtab = "invo_return_s" _
            Or mtab = "invo_w" _
               Or mtab = "invo_return_w" _
            Or mtab = "invo_transstorbranch" _
            Or mtab = "invo_trans" _
            Or mtab = "invo_gard" _
            Or mtab = "invo_sarf_s" _
            Or mtab = "invo_sarf_w" _
               Or mtab = "banktrans" _
            Or mtab = "cashstortrans" _
            Or mtab = "cashstorrased" _
             Or mtab = "bankrased" _
              Or mtab = "dbcr" _
            Or mtab = "bankinout" _
            Or mtab = "acckedmulti" _
            Or mtab = "branchsdad_s" _
            Or mtab = "branchsdad_w" _
            Or mtab = "branchbank_s" _
            Or mtab = "branchbank_w" _
            Or mtab = "cost" _
            Or mtab = "earn" _
            Or mtab = "sdad_s" _
            Or mtab = "sdad_w" _
            Or mtab = "dis_s" _
            Or mtab = "dis_w" _
            Or mtab = "restcostsdad" _
             Then
                ' With "send all" chosen, the remote rows for this program item and branch are
                ' removed first, so the following bulk insert replaces them instead of adding to
                ' them.
                If optallsend.Checked = True Then
                    Using con = New SqlClient.SqlConnection(remotecomp)
                        Dim mcmd As String = ""
                        ' Header-only tables form one family. A "cost" template is built here and
                        ' renamed per table by text replacement.
                        If mtab = "banktrans" _
                            Or mtab = "cashstortrans" _
                              Or mtab = "cashstorrased" _
            Or mtab = "bankrased" _
            Or mtab = "dbcr" _
             Or mtab = "bankinout" _
            Or mtab = "acckedmulti" _
            Or mtab = "branchsdad_s" _
            Or mtab = "branchsdad_w" _
            Or mtab = "branchbank_s" _
            Or mtab = "branchbank_w" _
            Or mtab = "cost" _
            Or mtab = "earn" _
            Or mtab = "sdad_s" _
            Or mtab = "sdad_w" _
             Or mtab = "dis_s" _
            Or mtab = "dis_w" _
            Or mtab = "restcostsdad" Then
                            ' acckedmulti and restcostsdad have no "edited" companion table, so
                            ' only the main table's delete is emitted for them.
                            If mtab <> "acckedmulti" And mtab <> "restcostsdad" Then
                                mcmd += " delete editedcost  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
             "OPTION(RECOMPILE) "

                            End If
                            ' Replace("cost", X) renames every occurrence, including inside
                            ' "editedcost". For mtab = "earn" the text becomes "delete editedearn
                            ' … delete earn …".
                            mcmd += " delete cost  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
             "OPTION(RECOMPILE) "
                            If mtab = "earn" Then
                                mcmd = mcmd.Replace("cost", "earn")
                            End If
                            If mtab = "banktrans" Then
                                mcmd = mcmd.Replace("cost", "banktrans")
                            End If
                            If mtab = "cashstortrans" Then
                                mcmd = mcmd.Replace("cost", "cashstortrans")
                            End If

                            If mtab = "dis_s" Then
                                mcmd = mcmd.Replace("cost", "dis_s")
                            End If
                            If mtab = "dis_w" Then
                                mcmd = mcmd.Replace("cost", "dis_w")
                            End If
                            If mtab = "sdad_s" Then
                                mcmd = mcmd.Replace("cost", "sdad_s")
                            End If
                            If mtab = "sdad_w" Then
                                mcmd = mcmd.Replace("cost", "sdad_w")
                            End If
                            If mtab = "cashstorrased" Then
                                mcmd = mcmd.Replace("cost", "cashstorrased")
                            End If
                            If mtab = "bankrased" Then
                                mcmd = mcmd.Replace("cost", "bankrased")
                            End If
                            If mtab = "dbcr" Then
                                mcmd = mcmd.Replace("cost", "dbcr")
                            End If

                            If mtab = "bankinout" Then
                                mcmd = mcmd.Replace("cost", "bankinout")
                            End If
                            If mtab = "acckedmulti" Then
                                mcmd = mcmd.Replace("cost", "acckedmulti")
                            End If
                            If mtab = "branchsdad_s" Then
                                mcmd = mcmd.Replace("cost", "branchsdad_s")
                            End If
                            If mtab = "branchsdad_w" Then
                                mcmd = mcmd.Replace("cost", "branchsdad_w")
                            End If

                            If mtab = "branchbank_s" Then
                                mcmd = mcmd.Replace("cost", "branchbank_s")
                            End If
                            If mtab = "branchbank_w" Then
                                mcmd = mcmd.Replace("cost", "branchbank_w")
                            End If
                            If mtab = "restcostsdad" Then
                                mcmd = mcmd.Replace("cost", "restcostsdad")
                            End If
                        Else
                            '12.4.1402
                            If mtab <> "restinvo" Then
                                ' restinvo has no "edited" detail table, so its delete list starts
                                ' with the detail table itself.
                                mcmd += " delete editedsadr  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
              "OPTION(RECOMPILE) "
                            End If

                            mcmd += " delete sadr  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
                "OPTION(RECOMPILE) "


                            '1402.11.29
                            If mtab = "invo_return_s" Or mtab = "invo_return_w" Or mtab = "invo_s" Or mtab = "invo_w" Then
                                ' Only the four sale/return invoice tables also clear an "edited"
                                ' invoice companion. Other invoice kinds delete just their invoice
                                ' table.
                                mcmd += " delete editedinvo_s  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
                 "OPTION(RECOMPILE) "
                            End If
                            mcmd += " delete invo_s  WHERE idprogramitems=@idprogramitems AND idbranch=@idbranch " + Chr(13) + Chr(10) +
                 "OPTION(RECOMPILE) "
                            ' "sadr" is replaced before "invo_s", and neither token contains the
                            ' other, so the two renames do not interfere. For invo_w: editedsadr
                            ' becomes editedward, sadr becomes ward, editedinvo_s becomes
                            ' editedinvo_w, and invo_s becomes invo_w.
                            If mtab = "invo_w" Then
                                mcmd = mcmd.Replace("sadr", "ward")
                                mcmd = mcmd.Replace("invo_s", "invo_w")
                            End If
                            If mtab = "invo_return_s" Then
                                mcmd = mcmd.Replace("sadr", "return_s")
                                mcmd = mcmd.Replace("invo_s", "invo_return_s")
                            End If
                            If mtab = "invo_return_w" Then
                                mcmd = mcmd.Replace("sadr", "return_w")
                                mcmd = mcmd.Replace("invo_s", "invo_return_w")
                            End If
                            If mtab = "invo_transstorbranch" Then
                                mcmd = mcmd.Replace("sadr", "transstorbranch")
                                mcmd = mcmd.Replace("invo_s", "invo_transstorbranch")
                            End If
                            If mtab = "invo_trans" Then
                                mcmd = mcmd.Replace("sadr", "trans")
                                mcmd = mcmd.Replace("invo_s", "invo_trans")
                            End If
                            If mtab = "invo_gard" Then
                                mcmd = mcmd.Replace("sadr", "gard")
                                mcmd = mcmd.Replace("invo_s", "invo_gard")
                            End If
                            If mtab = "invo_sarf_s" Then
                                mcmd = mcmd.Replace("sadr", "sarf_s")
                                mcmd = mcmd.Replace("invo_s", "invo_sarf_s")
                            End If
                            If mtab = "invo_sarf_w" Then
                                mcmd = mcmd.Replace("sadr", "sarf_w")
                                mcmd = mcmd.Replace("invo_s", "invo_sarf_w")
                            End If

                            '1402.8.26
                            If mtab = "restinvo" Then
                                ' For restinvo, "sadr" becomes "restsadr" and "invo_s" becomes
                                ' "restinvo", giving "delete restsadr …" and "delete restinvo …".
                                mcmd = mcmd.Replace("sadr", "restsadr")
                                mcmd = mcmd.Replace("invo_s", "restinvo")
                            End If
                        End If

                        con.Open()
                        ' Placeholders are replaced with literal text, not bound as SqlParameters.
                        ' The whole batch of deletes then runs in one ExecuteNonQuery on the
                        ' remote connection.
                        mcmd = mcmd.Replace("@idprogramitems", Gidprogramitems)
                        mcmd = mcmd.Replace("@idbranch", Gidbranch)

                        Dim cmd As New SqlClient.SqlCommand(mcmd, con)
                        cmd.ExecuteNonQuery()

                    End Using


                End If
            End If
            Using con = New SqlClient.SqlConnection(localcomp)
                ' The FROM table and all column references are qualified with mtab. That keeps the
                ' filter columns unambiguous when mleftjoin brings in another table.
                Dim mcmd As String = "SELECT " + mflds + " FROM @mtab @leftjoin" +
                " WHERE @mtab.idprogramitems=@idprogramitems AND @mtab.idbranch=@idbranch "
                ' Incremental sending (the insert option), and the listed master tables regardless
                ' of option, send only rows not yet flagged as exported. Under "send all", the
                ' transactional tables send every row for the program item and branch.
                If optinsertsend.Checked = True Or mdbf = "person" Or mtab = "bank" Or mtab = "stor" Or mtab = "cashstor" _
                    Or mtab = "groupperson" _
                    Or mtab = "kindperson" Then
                    ' An empty mfldexport disables the not-yet-exported filter entirely.
                    If mfldexport <> "" Then
                        mcmd += " and @mtab." + mfldexport + "<>1 "
                        ' For these detail tables, a row is sent only when its joined parent
                        ' (@mdbf) is already flagged exported. Details therefore follow headers
                        ' that have been marked as sent.
                        If mtab = "persondb" Or mtab = "personcr" Or mtab = "sadr" _
              Or mtab = "return_s" _
              Or mtab = "ward" _
              Or mtab = "return_w" _
              Or mtab = "transstorbranch" _
              Or mtab = "trans" _
              Or mtab = "gard" _
              Or mtab = "sarf_s" _
              Or mtab = "sarf_w" _
              Or mtab = "restsadr" Then
                            mcmd += " and @mdbf." + mfldexport + "=1 "
                        End If
                    End If
                    ' mfldnew further narrows the rows to those whose @mdbf row has this flag set
                    ' to 1.
                    If mfldnew <> "" Then
                        mcmd += " and @mdbf." + mfldnew + "=1 "
                    End If
                End If
                ' @mtab is replaced after @mdbf, and @idbranch shares no prefix with
                ' @idprogramitems, so the order of these replacements does not corrupt another
                ' placeholder.
                mcmd = mcmd.Replace("@midfld", midfld)
                mcmd = mcmd.Replace("@mdbf", mdbf)
                mcmd = mcmd.Replace("@mtab", mtab)
                mcmd = mcmd.Replace("@leftjoin", mleftjoin)
                mcmd = mcmd.Replace("@idprogramitems", Gidprogramitems)
                mcmd = mcmd.Replace("@idbranch", Gidbranch)
                mcmd += " OPTION(RECOMPILE)"
                Dim cmd As New SqlClient.SqlCommand(mcmd, con)
                ' The default is 300 seconds. A numeric entry in txttimeoutsendrecv overrides it,
                ' and Int truncates, so "90.7" gives 90.
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                con.Open()
                ' The reader streams rows straight into WriteToServer, so the local and remote
                ' connections are open at the same time.
                Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Using remoteconnection = New SqlClient.SqlConnection(remotecomp)
                        Using bulkcopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(remoteconnection)
                            bulkcopy.BatchSize = 10000
                            bulkcopy.NotifyAfter = 5000
                            bulkcopy.DestinationTableName = mtab
                            ' Table prefixes are removed so that source and destination names
                            ' match the reader's column names. "sadr.id,sadr.price" gives mappings
                            ' id→id and price→price. Mapping by name lets mflds list columns in a
                            ' different order from the remote table.
                            mflds = mflds.Replace(mtab + ".", "")
                            Dim mcolumns() As String = mflds.Split(New String() {","}, StringSplitOptions.None)
                            For i As Integer = 0 To mcolumns.Length - 1
                                bulkcopy.ColumnMappings.Add(mcolumns(i), mcolumns(i))
                            Next
                            remoteconnection.Open()
                            ' WriteToServer sends rows in batches of 10000. If it throws, control
                            ' jumps to the Catch and the export-flag UPDATE below does not run,
                            ' although any remote deletes above have already happened.
                            bulkcopy.WriteToServer(reader)
                        End Using
                    End Using
                End Using
                ' This UPDATE reuses the SELECT's FROM, join and id filter. It marks as exported
                ' the rows just copied for this program item and branch, and it runs only after
                ' the reader has been disposed, which frees the local connection for another
                ' command.
                mcmd = "update @mtab set @mtab." + mfldexport + "=1 FROM @mtab @leftjoin" +
            " WHERE @mtab.idprogramitems=@idprogramitems AND @mtab.idbranch=@idbranch "
                ' This repeats the parent-exported condition from the SELECT, so detail rows whose
                ' parent is not flagged are left unflagged and will be sent again later.
                If mtab = "persondb" Or mtab = "personcr" Or mtab = "sadr" _
              Or mtab = "return_s" _
              Or mtab = "ward" _
              Or mtab = "return_w" _
              Or mtab = "transstorbranch" _
              Or mtab = "trans" _
              Or mtab = "gard" _
              Or mtab = "sarf_s" _
              Or mtab = "sarf_w" _
              Or mtab = "restsadr" Then
                    mcmd += " and @mdbf." + mfldexport + "=1 "
                End If
                ' mfldnew is reapplied under the same condition as in the SELECT. The "<>1" export
                ' filter is not, because setting an already-set flag to 1 changes nothing.
                If optinsertsend.Checked = True Or mdbf = "person" Or mtab = "bank" Or mtab = "stor" Or mtab = "cashstor" _
                    Or mtab = "groupperson" _
                    Or mtab = "kindperson" Then
                    If mfldnew <> "" Then
                        mcmd += " and @mdbf." + mfldnew + "=1 "
                    End If
                End If
                    mcmd = mcmd.Replace("@midfld", midfld)
                    mcmd = mcmd.Replace("@mdbf", mdbf)
                    mcmd = mcmd.Replace("@mtab", mtab)
                    mcmd = mcmd.Replace("@leftjoin", mleftjoin)
                    mcmd = mcmd.Replace("@idprogramitems", Gidprogramitems)
                    mcmd = mcmd.Replace("@idbranch", Gidbranch)
                    mcmd += " OPTION(RECOMPILE)"
                ' The command object from the SELECT, still on the open local connection, is
                ' reused along with its timeout.
                cmd.CommandText = mcmd
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Errors are reported by appending the message and source to txtmsgsend, and the
            ' caller is not told that the send failed.
            txtmsgsend.Text += " " + ex.Message + " " + ex.Source
        End Try
    End Sub
End Class
