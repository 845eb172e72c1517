' Loads one user's menu visibility flags for the current subsystem from the secmnu table, plus one
' flag from the secbit table, into Form1 fields. reloadoptfromdb builds a single UNION ALL query
' in which every branch applies the same user and subsystem filter and asks for one named row. It
' runs the query on a new connection to localcomp, reads each row and copies its value into the
' field that matches the row's name. The filter values come from mlastdataprogiduser and
' Gidprogramitems, so both must be set before the call. A field with no matching row keeps the
' value it already held.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits Form

    'load option from db



    Public Sub reloadoptfromdb()
        ' The Catch block is empty, so any failure ends the method without telling the caller.
        ' Fields assigned before the failure keep their new values, later ones keep their old
        ' values, and the Close calls at the end are skipped.
        Try
            ' Every branch repeats this filter. The leading space keeps it apart from the table
            ' name it follows. Each named parameter is bound once below, and that one value fills
            ' every place it appears.
            Dim wsql = " where iduser=@iduser and idprogramitems=@idprogramitems"
            ' A new connection is built on each call from localcomp, so no connection state
            ' carries over between reloads.
            Dim sqlConnection1 As New SqlConnection(localcomp)

            'bring permission record for subsystem
            Dim stsel As String = "SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnureturn_s' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusadr' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuresturant' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuward' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuinputgard' "

            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnureturn_w' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutransstorbranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnucost' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuearn' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnubanktrans' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnucashstortrans' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudis_s' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudis_w' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnufirstkedcashstor' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnufirstkedbank' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnufirstkedperson' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuinbank' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuoutbank' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutransfromcashstortrans' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutranstocashstortrans' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnukedmulti' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusarf_s' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusarf_w' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusdad_sbranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusdad_wbranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutransfrombranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutranstobranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnutransstor' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnucostbranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnuearnbranch' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusdad_s' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnusdad_w' "

            ' These branches and the mnukindperson branch below use the same filter and pattern.
            ' Each one only adds rows for the loop to match by name.
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudefbank' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudefstor' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudefcashstor' "
            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnudefgroupperson' "



            stsel = stsel & " union all  SELECT mnuname,mnuvis from secmnu " & wsql & " and mnuname ='mnukindperson' "

            ' A UNION takes its column names from the first SELECT. This branch's chkname and
            ' chkbit therefore arrive as mnuname and mnuvis, which is why the loop reads this flag
            ' under those two names.
            stsel = stsel & " union all  SELECT chkname,chkbit from secbit " & wsql & " and chkname ='chkremoveidentity_insert' "
            Dim sqlCommand1 As New SqlCommand(stsel, sqlConnection1)
            ' AddWithValue infers the SQL type from the .NET type of the value passed, so the
            ' parameter's type follows whatever mlastdataprogiduser and Gidprogramitems hold.
            sqlCommand1.Parameters.AddWithValue("@iduser", mlastdataprogiduser)
            sqlCommand1.Parameters.AddWithValue("@idprogramitems", Gidprogramitems)
            ' A connection that was just constructed is still Closed, so in practice the Else
            ' branch opens it.
            If sqlConnection1.State = ConnectionState.Open Then
            Else
                sqlConnection1.Open()
            End If
            Dim sqlReader1 As SqlDataReader = sqlCommand1.ExecuteReader()

            ' If no rows come back, the loop is skipped and every field keeps its earlier value.
            ' Nothing is reset to a default before the read.
            If sqlReader1.HasRows Then
                ' Each row is tested against every If in turn, and only blocks whose name matches
                ' act. When a name comes back more than once, the later row overwrites the earlier
                ' one for every field except mnusadr.
                While sqlReader1.Read

                    If sqlReader1("mnuname") = "mnureturn_s" Then
                        mnureturn_s = sqlReader1("mnuvis")
                    End If


                    If sqlReader1("mnuname") = "mnureturn_w" Then
                        mnureturn_w = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnutransstorbranch" Then
                        mnutransstorbranch = sqlReader1("mnuvis")
                    End If

                    ' mnusadr is assigned only while it is False. Both this row and, when the
                    ' subsystem id is not 4, the mnuresturant row feed it. Example: it starts
                    ' False, the mnusadr row holds False and the mnuresturant row holds True. Read
                    ' in that order, the first row leaves it False and the second sets it True.
                    ' Read in reverse, the True row sets it and the False row is then ignored. The
                    ' result is True either way. Once True, this method never sets it back to
                    ' False, on this call or on later ones.
                    If sqlReader1("mnuname") = "mnusadr" And mnusadr = False Then
                        mnusadr = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnucost" Then
                        mnucost = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnuearn" Then
                        mnuearn = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnucostbranch" Then
                        mnucostbranch = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnuearnbranch" Then
                        mnuearnbranch = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnusdad_s" Then
                        mnusdad_s = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnusdad_w" Then
                        mnusdad_w = sqlReader1("mnuvis")
                    End If

                    ' These default-setup flags are plain copies: each matching row overwrites its
                    ' field, so the last row read for a name decides the field's value.
                    If sqlReader1("mnuname") = "mnudefbank" Then
                        mnudefbank = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnudefstor" Then
                        mnudefstor = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnudefcashstor" Then
                        mnudefcashstor = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnudefgroupperson" Then
                        mnudefgroupperson = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnukindperson" Then
                        mnukindperson = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnubanktrans" Then
                        mnubanktrans = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnucashstortrans" Then
                        mnucashstortrans = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnudis_s" Then
                        mnudis_s = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnudis_w" Then
                        mnudis_w = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnufirstkedcashstor" Then
                        mnufirstkedcashstor = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnufirstkedbank" Then
                        mnufirstkedbank = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnufirstkedperson" Then
                        mnufirstkedperson = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnuinbank" Then
                        mnuinbank = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnuoutbank" Then
                        mnuoutbank = sqlReader1("mnuvis")
                    End If

                    ' The cash-store transfer names differ only by their from and to wording. Each
                    ' one is matched exactly, so one row never fills the other field.
                    If sqlReader1("mnuname") = "mnutransfromcashstortrans" Then
                        mnutransfromcashstortrans = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnutranstocashstortrans" Then
                        mnutranstocashstortrans = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnukedmulti" Then
                        mnukedmulti = sqlReader1("mnuvis")
                    End If


                    If sqlReader1("mnuname") = "mnusarf_s" Then
                        mnusarf_s = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnusarf_w" Then
                        mnusarf_w = sqlReader1("mnuvis")
                    End If

                    ' The branch variants of sdad are separate rows from mnusdad_s and mnusdad_w,
                    ' which are read above. Changing one pair leaves the other pair untouched.
                    If sqlReader1("mnuname") = "mnusdad_sbranch" Then
                        mnusdad_sbranch = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnusdad_wbranch" Then
                        mnusdad_wbranch = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnutransfrombranch" Then
                        mnutransfrombranch = sqlReader1("mnuvis")
                    End If
                    If sqlReader1("mnuname") = "mnutranstobranch" Then
                        mnutranstobranch = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnutransstor" Then
                        mnutransstor = sqlReader1("mnuvis")
                    End If

                    ' mnuresturant is applied only when the subsystem id is 4. Under any other id
                    ' its row leaves mnuresturant unchanged and sets mnusadr while that is False.
                    If sqlReader1("mnuname") = "mnuresturant" And Gidprogramitems = 4 Then
                        mnuresturant = sqlReader1("mnuvis")
                    ElseIf sqlReader1("mnuname") = "mnuresturant" Then
                        If mnusadr = False Then
                            mnusadr = sqlReader1("mnuvis")
                        End If

                    End If


                    ' mnuward and mnuinputgard are read the same way regardless of the subsystem
                    ' id, unlike mnuresturant above.
                    If sqlReader1("mnuname") = "mnuward" Then
                        mnuward = sqlReader1("mnuvis")
                    End If

                    If sqlReader1("mnuname") = "mnuinputgard" Then
                        mnuinputgard = sqlReader1("mnuvis")
                    End If
                    ' This block fills the secbit flag, which the query returns under the mnuname
                    ' and mnuvis column names set by the first SELECT.
                    If sqlReader1("mnuname") = "chkremoveidentity_insert" Then
                        GchkremoveIDENTITY_INSERT = sqlReader1("mnuvis")
                    End If
                End While
            End If
            ' These lines run only when every earlier step completed without an exception. The
            ' reader is closed after its connection has already been closed and disposed.
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlReader1.Close()

        Catch ex As Exception

        End Try
    End Sub
End Class
