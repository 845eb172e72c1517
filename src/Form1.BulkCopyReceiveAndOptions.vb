' Pulls table rows from the remote SQL Server connection into the local one and records on the
' remote side which rows were taken. BulkCopyrecv first asks the remote table for the lowest and
' highest id still to copy. It then streams the rows in that range through SqlBulkCopy into the
' local table of the same name. Last, it sets the remote flag column to 1 for the same range, so a
' later run skips those rows. When the copy hits a duplicate key, syncreceivedrows aligns the
' flags through the linked database instead; createxportbranchremot adds the per-branch flag
' columns, and the save button writes the send and receive options to a file.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' mflds is a comma-separated column list, mdbf the table whose flag column mfldexport is
    ''' tested and set, and mleftjoin extra FROM text; all are pasted into the SQL through text
    ''' markers, so the three queries must agree on them. An error ends the method before the flag
    ''' update, so a failed copy leaves the remote flags unchanged.
    ''' </summary>
    Private Sub BulkCopyrecv(ByVal mdbf As String, ByVal mtab As String, ByVal mflds As String, ByVal mfldexport As String, ByVal mfldnew As String, ByVal mleftjoin As String, ByVal midfld As String)
        Try

            Dim maxidd As Long = 0
            Dim minidd As Long = 0
            ' Spaces and line breaks are removed so the list splits cleanly on commas later; for
            ' example "main.id, main.name" becomes "main.id,main.name".
            mflds = mflds.Replace(" ", "")
            mflds = mflds.Replace(vbCrLf, "")
            Using mylink As New SqlConnection(remotecomp)
                Dim mysql As String
                ' The @ tokens are not SQL parameters but markers replaced as text below, since a
                ' table name cannot be passed as a parameter.
                mysql = "SELECT max(@midfld) as maxid,min(@midfld) as minid FROM @mtab @leftjoin "
                ' Only insert or bulk mode limits the bounds to rows whose flag is null or 0;
                ' otherwise the bounds cover the whole table, already received rows included.
                If optinsertrecv.Checked Or chkusebulkrecv.Checked Then
                    If mfldexport <> "" Then
                        mysql = mysql & " where @mdbf." & mfldexport & " is null or @mdbf." & mfldexport & "=0 "
                    End If
                End If
                ' Replacement is plain text, so the same markers inside mleftjoin, such as
                ' @idbranch, are filled in too.
                mysql = mysql.Replace("@midfld", midfld)
                mysql = mysql.Replace("@mdbf", mdbf)
                mysql = mysql.Replace("@mtab", mtab)
                mysql = mysql.Replace("@leftjoin", mleftjoin)
                mysql = mysql.Replace("@idprogramitems", Gidprogramitems)
                mysql = mysql.Replace("@idbranch", Gidbranch)
                ' OPTION(RECOMPILE) makes SQL Server build a fresh plan each run, as the filters
                ' change from table to table.
                mysql = mysql & " OPTION(RECOMPILE)"
                Dim mycmd As SqlCommand = New SqlCommand(mysql, mylink)
                mycmd.CommandTimeout = 300
                ' The 300-second default applies unless the timeout box holds a number; Int
                ' truncates, so "90.7" gives 90.
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    mycmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                mylink.Open()
                Dim myreader As SqlDataReader
                myreader = mycmd.ExecuteReader

                If myreader.HasRows Then
                    myreader.Read()
                    ' MIN and MAX return NULL when no row matches, which leaves the bounds at 0.
                    If Not IsDBNull(myreader("minid")) Then
                        minidd = myreader("minid")
                    End If
                    If Not IsDBNull(myreader("maxid")) Then
                        maxidd = myreader("maxid")
                    End If
                End If
            End Using
            Dim mywhere As String
            mywhere = ""
            ' A bound of 0 on either side skips the whole copy and flag step, so an empty
            ' selection does nothing; the same happens when the smallest matching id really is 0.
            If maxidd <> 0 And minidd <> 0 Then
                ' The copy takes the rows whose id lies between the bounds and, in insert or bulk
                ' mode, that are not flagged yet.
                mywhere = " where @mdbf.@midfld>=" & minidd & " and @mdbf.@midfld<=" & maxidd
                If (optinsertrecv.Checked Or chkusebulkrecv.Checked) And mfldexport <> "" Then
                    ' The parentheses keep the OR inside the range test; without them, rows
                    ' outside the id range with an unset flag would also match.
                    mywhere = mywhere & " and (@mdbf." & mfldexport & " is null or @mdbf." & mfldexport & "=0) "
                End If
                Using dbnewrow As New SqlConnection(remotecomp)
                    Dim mysql As String
                    mysql = "SELECT " & mflds & " FROM @mtab @leftjoin " & mywhere
                    mysql = mysql.Replace("@midfld", midfld)
                    mysql = mysql.Replace("@mdbf", mdbf)
                    mysql = mysql.Replace("@mtab", mtab)
                    mysql = mysql.Replace("@leftjoin", mleftjoin)
                    mysql = mysql.Replace("@idprogramitems", Gidprogramitems)
                    mysql = mysql.Replace("@idbranch", Gidbranch)
                    mysql = mysql & " OPTION(RECOMPILE)"
                    Dim mycmd As SqlCommand = New SqlCommand(mysql, dbnewrow)
                    mycmd.CommandTimeout = 300
                    If IsNumeric(txttimeoutsendrecv.Text) Then
                        mycmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                    End If
                    dbnewrow.Open()
                    Using sr As SqlDataReader = mycmd.ExecuteReader
                        ' The remote reader stays open while the bulk copy pulls rows from it, so
                        ' both connections are live at once and rows are streamed rather than
                        ' loaded into memory first.
                        Using connection As New SqlConnection(localcomp)
                            Using bulkCopy As New SqlBulkCopy(connection)
                                ' Rows are sent to the local server in batches of 10000.
                                bulkCopy.BatchSize = 10000
                                bulkCopy.NotifyAfter = 5000
                                bulkCopy.DestinationTableName = mtab
                                ' Table prefixes are stripped so each mapping names the bare
                                ' column on both sides; "main.id,main.name" with mtab "main" maps
                                ' id to id and name to name.
                                mflds = mflds.Replace(mtab & ".", "")
                                Dim mcolumns As String() = mflds.Split(New String() {","}, StringSplitOptions.None)
                                For index As Integer = 0 To mcolumns.Length - 1
                                    bulkCopy.ColumnMappings.Add(mcolumns(index), mcolumns(index))
                                Next
                                connection.Open()
                                bulkCopy.WriteToServer(sr)
                            End Using
                        End Using
                    End Using
                End Using

                ' The flag update reuses mywhere, so the same id range and flag condition just
                ' copied is marked 1 on the remote table, and the next min/max query in insert or
                ' bulk mode skips those rows.
                Using updatefirstbranch As New SqlConnection(remotecomp)
                    updatefirstbranch.Open()
                    Dim mysql As String
                    mysql = "update @mdbf set @mdbf." & mfldexport & "=1 FROM @mtab @leftjoin  " & mywhere
                    mysql = mysql.Replace("@midfld", midfld)
                    mysql = mysql.Replace("@mdbf", mdbf)
                    mysql = mysql.Replace("@mtab", mtab)
                    mysql = mysql.Replace("@leftjoin", mleftjoin)
                    mysql = mysql.Replace("@idprogramitems", Gidprogramitems)
                    mysql = mysql.Replace("@idbranch", Gidbranch)
                    mysql = mysql & " " & vbCrLf & "            OPTION(RECOMPILE)"
                    Dim mycmd As SqlCommand = New SqlCommand(mysql, updatefirstbranch)
                    mycmd.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            ' The error is appended to the receive message box rather than replacing its text.
            txtmsgrecv.Text = txtmsgrecv.Text & " " & ex.Message & " " & ex.Source
            ' A duplicate key means some rows already exist locally, so syncreceivedrows
            ' reconciles the flags for this table.
            If InStr(ex.Message, "duplicate key") > 0 Then
                syncreceivedrows(mtab)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs one statement on the local connection against the import/export database reached
    ''' through the linked server linkedbtnrecv; only extracode and the seven tables listed below
    ''' build a statement.
    ''' </summary>
    Public Sub syncreceivedrows(mtab As String)
        Try
            Using mysqllocalcomp As New SqlConnection(localcomp)
                mysqllocalcomp.Open()
                Dim cmd As SqlCommand = mysqllocalcomp.CreateCommand()
                cmd.CommandTimeout = 300
                cmd.Connection = mysqllocalcomp
                Dim mquery As String
                mquery = ""

                ' For extracode, all local rows are deleted and reloaded from the remote rows
                ' flagged for this branch, with IDENTITY_INSERT on so the ids are kept.
                If mtab = "extracode" Then
                    mquery = " Delete from extracode ; "
                    mquery = mquery & " " & vbCrLf &
                        "                SET IDENTITY_INSERT extracode ON" & vbCrLf &
                        "                ;" & vbCrLf &
                        "                INSERT INTO extracode (id" & vbCrLf &
                        "                ,iddet" & vbCrLf &
                        "                ,idunit" & vbCrLf &
                        "                ,idextracode" & vbCrLf &
                        "                ,fcodeunit" & vbCrLf &
                        "                ,fusefortaxapi" & vbCrLf &
                        "                ) " & vbCrLf &
                        "                      SELECT" & vbCrLf &
                        "                " & vbTab & "  id" & vbCrLf &
                        "                ,iddet" & vbCrLf &
                        "                ,idunit" & vbCrLf &
                        "                ,idextracode" & vbCrLf &
                        "                ,fcodeunit" & vbCrLf &
                        "                ,fusefortaxapi" & vbCrLf &
                        "                      FROM @mdffrom.dbo.extracode fromextracode" & vbCrLf &
                        "                " & vbTab & "  where fromextracode.fexported@idbranch=1" & vbCrLf &
                        "                ;" & vbCrLf &
                        "                       SET IDENTITY_INSERT extracode OFF "
                    ' When this global option is set, the IDENTITY_INSERT lines are removed and
                    ' the insert runs without them.
                    If GchkremoveIDENTITY_INSERT Then
                        mquery = mquery.Replace("SET IDENTITY_INSERT extracode ON", "")
                        mquery = mquery.Replace("SET IDENTITY_INSERT extracode OFF", "")
                    End If
                End If

                If mtab = "kind" Or mtab = "main" Or mtab = "maincolor" Or mtab = "mainsize" Or mtab = "mainfarz" Or mtab = "mainunits" Or mtab = "maindet" Then

                    ' For these tables, the remote rows that already exist locally get their
                    ' branch flag set to 1, matched on the key column chosen below; for mainunits
                    ' the key becomes id.
                    mquery = "UPDATE @mdffrom.dbo.@tab " & vbCrLf &
                        " SET " & vbCrLf &
                        "  fexported@idbranch=1" & vbCrLf &
                        " From @tab from@tab" & vbCrLf &
                        " inner JOIN @mdffrom.dbo.@tab to@tab ON to@tab.idkind=from@tab.idkind "
                    If mtab = "main" Then
                        mquery = mquery.Replace("idkind", "idname")
                    End If
                    If mtab = "maincolor" Then
                        mquery = mquery.Replace("idkind", "idcolor")
                    End If
                    If mtab = "mainsize" Then
                        mquery = mquery.Replace("idkind", "idsize")
                    End If
                    If mtab = "mainfarz" Then
                        mquery = mquery.Replace("idkind", "idfarz")
                    End If
                    If mtab = "mainunits" Then
                        mquery = mquery.Replace("idkind", "id")
                    End If
                    If mtab = "maindet" Then
                        mquery = mquery.Replace("idkind", "iddet")
                    End If

                End If

                ' The linked database name is filled in before @tab, and @tab is replaced
                ' everywhere including inside the aliases, so mtab "maincolor" gives
                ' "frommaincolor" for the local table and "tomaincolor" for the remote one, joined
                ' on idcolor.
                mquery = mquery.Replace("@mdffrom", "linkedbtnrecv." & Me.mdbimportexport)
                mquery = mquery.Replace("@idbranch", Gidbranch)
                mquery = mquery.Replace("@tab", mtab)
                cmd.CommandText = mquery
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Unlike BulkCopyrecv, this replaces the message box text, so the duplicate-key
            ' message shown just before is overwritten on failure.
            txtmsgrecv.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Adds a nullable bit flag column, named fexported followed by the branch id, to each of the
    ''' eight transferred tables in the remote import/export database, and returns "ok" or the error
    ''' text.
    ''' </summary>
    Public Function createxportbranchremot() As String
        Try
            Using mysqlremotecomp As New SqlConnection(remotecomp)
                mysqlremotecomp.Open()
                Dim cmd As SqlCommand = mysqlremotecomp.CreateCommand()
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = mysqlremotecomp
                ' USE switches the remote connection to the import/export database so the
                ' unqualified table names resolve there.
                cmd.CommandText = "USE [" & Me.mdbimportexport & "];   " & vbCrLf &
                    "ALTER TABLE kind ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE main ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE maincolor ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE mainsize ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE mainfarz ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE maindet ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE mainunits ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    "ALTER TABLE extracode ADD [fexported@idbranch] [bit] NULL       " & vbCrLf &
                    vbCrLf
                cmd.CommandText = cmd.CommandText.Replace("@idbranch", Gidbranch)

                cmd.ExecuteNonQuery()
                Return "ok"
            End Using
        Catch ex As Exception
            ' SQL Server reports an already existing column as a name specified more than once, so
            ' a repeated call still counts as success.
            If InStr(ex.Message, "specified more than once") > 0 Then
                Return "ok"
            End If
            txtmsgrecv.Text = ex.Message
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Sets the branch flag on a fixed set of kind rows on the remote side; any failure is ignored
    ''' without a message.
    ''' </summary>
    Public Sub updateexportbranchfirsrowkind()
        Try
            Using mysqlremotecomp As New SqlConnection(remotecomp)
                mysqlremotecomp.Open()
                Dim cmd As SqlCommand = mysqlremotecomp.CreateCommand()
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = mysqlremotecomp
                ' AND binds tighter than OR, so each range stands alone: idkind 65 and 70 are
                ' flagged, 67 is not.
                cmd.CommandText = "USE [" & Me.mdbimportexport & "];   " & vbCrLf &
                    "update kind set [fexported@idbranch]=1 where idkind=1 or idkind>=61 and idkind<=66 or idkind>=68 and idkind<=74 or idkind=103 "

                cmd.CommandText = cmd.CommandText.Replace("@idbranch", Gidbranch)

                cmd.ExecuteNonQuery()

            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes thirteen pairs of lines, a control caption followed by its value, to the file
    ''' optautosendtoserver in Gcurdir, overwriting it; the order of the controls here fixes each
    ''' value's position in the file.
    ''' </summary>
    Private Sub cmdsaveopt_Click(sender As Object, e As EventArgs) Handles cmdsaveopt.Click
        Try


            Dim str As New StringBuilder
            str.AppendLine(chkrecvmaindet.Text)
            If chkrecvmaindet.Checked = True Then
                ' Check states are stored as 1 or 0.
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(chkrecvupdatemain.Text)
            If chkrecvupdatemain.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(chkautorcv.Text)
            If chkautorcv.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(chkautosend.Text)
            If chkautosend.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(optallrecv.Text)
            If optallrecv.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(optallsend.Text)
            If optallsend.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(lblinterevalrecv.Text)
            ' Non-numeric interval text is saved as 10000, and a non-numeric timeout below is
            ' saved as 120.
            If IsNumeric(txtinterevalrecv.Text) Then
                str.AppendLine(txtinterevalrecv.Text)
            Else
                str.AppendLine("10000")
            End If
            str.AppendLine(lbltimeoutsendrecv.Text)
            If IsNumeric(txttimeoutsendrecv.Text) Then
                str.AppendLine(txttimeoutsendrecv.Text)
            Else
                str.AppendLine("120")
            End If
            str.AppendLine(chkusebulkrecv.Text)
            If chkusebulkrecv.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If

            str.AppendLine(chkupdaterecv.Text)
            If chkupdaterecv.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(chkupdatesend.Text)
            If chkupdatesend.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(chksenddatebranch.Text)
            If chksenddatebranch.Checked = True Then
                str.AppendLine(1)
            Else
                str.AppendLine(0)
            End If
            str.AppendLine(lblinterevalsend.Text)
            If IsNumeric(txtinterevalsend.Text) Then
                str.AppendLine(txtinterevalsend.Text)
            Else
                str.AppendLine("10000")
            End If



            If str.Length = 0 Then
                MsgBox("optautosendtoserver error")
                Exit Sub
            End If
            System.IO.File.WriteAllText(Gcurdir & "\" & "optautosendtoserver", str.ToString)
            ' The save button's caption is reused as the confirmation message.
            MsgBox(cmdsaveopt.Text)

        Catch ex As Exception
            MsgBox(ex.Message & " " & ex.Source)
        End Try
    End Sub
    Private Sub lblnumupdatedversion_Click(sender As Object, e As EventArgs) Handles lblnumupdatedversion.Click

    End Sub

    Private Sub lblnumupdatedversion_DoubleClick(sender As Object, e As EventArgs) Handles lblnumupdatedversion.DoubleClick
        ' Double-clicking the label toggles whether btndelperson is shown.
        btndelperson.Visible = Not btndelperson.Visible
    End Sub


End Class
