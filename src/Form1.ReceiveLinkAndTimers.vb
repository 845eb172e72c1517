' Pulls item catalogue data from a remote SQL Server into the local database through a linked
' server, and runs that pull by hand or on timers. btnrecv_Click first makes sure a linked server
' named linkedbtnrecv exists by calling linkedtoserver, which sets the shared flag mlinckok. If
' the link was not ready on entry, the click that creates it returns without receiving. On later
' calls it can bulk-copy the tables from parent to child, flushes SQL Server caches, then runs
' UPDATE and DELETE batches that read through the link and overwrite matching local rows. Errors
' go to txtmsgrecv or, through savrerr, to text files under c:\logs, and two timers call the send
' and receive handlers while their checkboxes are ticked.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Stream
Imports System.IO.File

Imports System.Security.Cryptography
Imports System.Data.OleDb

Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Called both by the button and by Timerrecv_Tick, which passes Nothing for sender and e;
    ''' neither is read. Every outcome is reported only through txtmsgrecv, which later steps also
    ''' read as the error flag.
    ''' </summary>
    Private Sub btnrecv_Click(sender As Object, e As EventArgs) Handles btnrecv.Click

        ' Proceeds only when the shared GchkremoveIDENTITY_INSERT flag is True. Otherwise a fixed
        ' message is shown and nothing in either database is touched.
        If GchkremoveIDENTITY_INSERT = False Then

            txtmsgrecv.Text = "استخدم قاعدة البيانات الفرع وضع منفصل"

            Exit Sub
        End If


        ' Cleared here so that the checks after each BulkCopyrecv call see only errors raised by
        ' this run.
        txtmsgrecv.Text = ""

        ' When no link is marked ready, this branch only builds it and returns even on success, so
        ' data is received on the next click or timer tick. linkedtoserver clears mlinckok first
        ' and sets it True only after every link step succeeds.
        If mlinckok = False Then

            linkedtoserver("btnrecv")

            ' Any failure ends with this message replacing whatever linkedtoserver wrote,
            ' including its text for the direct-network case.
            If mlinckok = False Then

                txtmsgrecv.Text = "خطأ فى الاتصال بالسيرفر"

                Exit Sub
            End If

            Exit Sub
        End If

        If chkusebulkrecv.Checked Then
            ' Any result other than the exact string "ok" aborts the receive before any table is
            ' copied, and no message is set here.
            Dim msg As String = createxportbranchremot()
            If msg <> "ok" Then
                Exit Sub
            End If

            updateexportbranchfirsrowkind()

            ' Bulk copies go from parent to child: kind, then main (keyed by idkind), maincolor
            ' (idname), mainsize (idcolor), mainfarz (idsize), maindet (idfarz), mainunits (iddet)
            ' and extracode (iddet, idunit). The last argument repeats each table's first listed
            ' column, and the fourth is built from Gidbranch, e.g. fexported3 for branch 3.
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


            ' BulkCopyrecv signals failure by writing to txtmsgrecv. A non-empty box stops the
            ' chain, so no child table is copied after its parent failed.
            If txtmsgrecv.Text <> "" Then Exit Sub


            BulkCopyrecv("main", "main", "idname
      ,idkind
      ,fname
      ,fEname
      ,fvis
      ,fsort
      ,iduser", "fexported" & Gidbranch, "", "", "idname")
            If txtmsgrecv.Text <> "" Then Exit Sub

            BulkCopyrecv("maincolor", "maincolor", "idcolor
      ,idname
      ,fcolor
      ,fEcolor
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idcolor")
            If txtmsgrecv.Text <> "" Then Exit Sub

            BulkCopyrecv("mainsize", "mainsize", "idsize
      ,idcolor
      ,fsize
      ,fEsize
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idsize")
            If txtmsgrecv.Text <> "" Then Exit Sub

            BulkCopyrecv("mainfarz", "mainfarz", "idfarz
      ,idsize
      ,ffarz
      ,fEfarz
      ,fvis
      ,fsort", "fexported" & Gidbranch, "", "", "idfarz")
            If txtmsgrecv.Text <> "" Then Exit Sub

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
            If txtmsgrecv.Text <> "" Then Exit Sub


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

            If txtmsgrecv.Text <> "" Then Exit Sub

            ' No check follows this last copy, so an extracode error stays in txtmsgrecv while the
            ' update batches below still run.
            BulkCopyrecv("extracode", "extracode", "id
,iddet
,idunit
,idextracode
,fcodeunit
,fusefortaxapi", "fexported" & Gidbranch, "", "", "id")

        End If

        ' An error in clearcachmem is only logged by savrerr, and the updates below still run.
        clearcachmem()


        ' Each batch gets its own connection and Try, so a failure in one is written to txtmsgrecv
        ' and the next batch still runs. A later failure overwrites the earlier message.
        Using scrq = New SqlConnection(localcomp)
            Try
                scrq.Open()
                Dim btxtinsert As SqlCommand = scrq.CreateCommand
                ' The timeout defaults to 300 seconds. A numeric override is truncated by Int, so
                ' "90.9" gives 90, and a negative one makes the setter throw, which the Catch
                ' reports.
                btxtinsert.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    btxtinsert.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                btxtinsert.Connection = scrq
                Dim msql As String = ""

                ' kind is always refreshed: every local row whose idkind exists remotely takes the
                ' remote names, sort, visibility and printer fields. Rows present on only one side
                ' are left untouched.
                msql += " 
                	  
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


                ' main rows match only when both idname and idkind agree, so a name moved to
                ' another kind remotely keeps its old local values.
                If chkrecvupdatemain.Checked Then
                    msql += " 
	  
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


                ' maindet likewise needs both iddet and idfarz to match. These batches never
                ' insert rows.
                If chkrecvmaindet.Checked Then
                    msql += " 
                	  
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


                If msql <> "" Then
                    ' @mdffrom becomes a four-part prefix on the linked server created by
                    ' linkedtoserver("btnrecv"). Any ] in the database name is doubled so the
                    ' bracketed identifier stays intact, e.g. ab]c becomes [ab]]c].
                    msql = msql.Replace("@mdffrom", "linkedbtnrecv.[" & Microsoft.VisualBasic.Strings.Replace(mdbimportexport, "]", "]]") & "]")
                    msql = msql.Replace("@idprogramitems", Gidprogramitems)
                    msql = msql.Replace("@idbranch", Gidbranch)

                    btxtinsert.CommandText = msql
                    msql = ""
                    btxtinsert.ExecuteNonQuery()
                End If

            Catch ex As Exception

                txtmsgrecv.Text = ex.Message & " " & ex.Source


            End Try


        End Using

        Using scrq = New SqlConnection(localcomp)
            Try
                scrq.Open()
                Dim btxtinsert As SqlCommand = scrq.CreateCommand
                btxtinsert.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    btxtinsert.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                btxtinsert.Connection = scrq
                Dim msql As String = ""

                ' mainunits is matched on id and iddet, and every listed column, including
                ' fexported and dateentry, is overwritten from the remote row.
                msql += " 
	  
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
                If GchkremoveIDENTITY_INSERT = True Then
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode OFF", "")

                    msql = msql.Replace("SET IDENTITY_INSERT mainitem ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")


                End If

                If msql <> "" Then
                    msql = msql.Replace("@mdffrom", "linkedbtnrecv.[" & Microsoft.VisualBasic.Strings.Replace(mdbimportexport, "]", "]]") & "]")

                    msql = msql.Replace("@idprogramitems", Gidprogramitems)
                    msql = msql.Replace("@idbranch", Gidbranch)

                    btxtinsert.CommandText = msql
                    msql = ""
                    btxtinsert.ExecuteNonQuery()
                End If

            Catch ex As Exception

                txtmsgrecv.Text = ex.Message & " " & ex.Source


            End Try


        End Using

        Using scrq = New SqlConnection(localcomp)
            Try
                scrq.Open()
                Dim btxtinsert As SqlCommand = scrq.CreateCommand
                btxtinsert.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    btxtinsert.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                btxtinsert.Connection = scrq
                Dim msql As String = ""

                ' Deletes local extracode rows whose fcodeunit has no remote counterpart; a local
                ' row with a NULL fcodeunit never matches and is deleted too. This runs before the
                ' extracode update, which also matches on fcodeunit, so only codes still present
                ' remotely are then refreshed.
                msql += " 
	  
DELETE e
FROM extracode AS e
LEFT JOIN @mdffrom.dbo.extracode AS f
    ON f.fcodeunit = e.fcodeunit
WHERE f.fcodeunit IS NULL;
"
                If GchkremoveIDENTITY_INSERT = True Then
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode OFF", "")

                    msql = msql.Replace("SET IDENTITY_INSERT mainitem ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")


                End If

                If msql <> "" Then
                    msql = msql.Replace("@mdffrom", "linkedbtnrecv.[" & Microsoft.VisualBasic.Strings.Replace(mdbimportexport, "]", "]]") & "]")

                    msql = msql.Replace("@idprogramitems", Gidprogramitems)
                    msql = msql.Replace("@idbranch", Gidbranch)

                    btxtinsert.CommandText = msql
                    msql = ""
                    btxtinsert.ExecuteNonQuery()
                End If

            Catch ex As Exception

                txtmsgrecv.Text = ex.Message & " " & ex.Source


            End Try


        End Using


        Using scrq = New SqlConnection(localcomp)
            Try
                scrq.Open()
                Dim btxtinsert As SqlCommand = scrq.CreateCommand
                btxtinsert.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    btxtinsert.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                btxtinsert.Connection = scrq
                Dim msql As String = ""

                ' Matches on fcodeunit alone and copies every column from the remote row, ids
                ' included.
                msql += " 
	  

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
                If GchkremoveIDENTITY_INSERT = True Then
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainunits OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT extracode OFF", "")

                    msql = msql.Replace("SET IDENTITY_INSERT mainitem ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainitem OFF", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s ON", "")
                    msql = msql.Replace("SET IDENTITY_INSERT mainpr_rforqu_s OFF", "")


                End If

                If msql <> "" Then
                    msql = msql.Replace("@mdffrom", "linkedbtnrecv.[" & Microsoft.VisualBasic.Strings.Replace(mdbimportexport, "]", "]]") & "]")

                    msql = msql.Replace("@idprogramitems", Gidprogramitems)
                    msql = msql.Replace("@idbranch", Gidbranch)

                    btxtinsert.CommandText = msql
                    msql = ""
                    btxtinsert.ExecuteNonQuery()
                End If

            Catch ex As Exception

                txtmsgrecv.Text = ex.Message & " " & ex.Source


            End Try


        End Using

        ' recv runs only after a bulk receive, and never when Gidprogramitems is 5.
        If chkusebulkrecv.Checked And Gidprogramitems <> 5 Then
            recv()
        End If

        ' An empty box means no step reported an error, so the button caption serves as the done
        ' indicator.
        If txtmsgrecv.Text = "" Then
            txtmsgrecv.Text = btnrecv.Text
        End If
    End Sub

    ''' <summary>
    ''' Recreates the local linked server named "linked" plus mfrom, pointing at
    ''' mipimportexport\Gserverinstant. It sets mlinckok True only when the drop, add and login
    ''' mapping all succeed, and every early exit leaves mlinckok False with a message in
    ''' txtmsgrecv.
    ''' </summary>
    Sub linkedtoserver(mfrom As String)
        Dim foundinstanserverp As Boolean = False

        ' A file named server in Gcurdir marks this install as running against the server
        ' directly.
        Dim fullPath As String = Gcurdir & "\server"

        If System.IO.File.Exists(fullPath) Then

            foundinstanserverp = True

        End If

        ' Reset before any check, so every early return below reports the link as not ready.
        mlinckok = False

        ' A UNC startup path (two leading backslashes) or the marker file means the program
        ' already runs over the network, so no link is built.
        If Mid(Application.StartupPath, 1, 2) = "\\" Or foundinstanserverp = True Then

            txtmsgrecv.Text = "البرنامج يعمل بالاتصال المباشر عبر الشبكة المحلية"

            Exit Sub
        End If

        ' Both the remote database name and the address must be loaded. If either is empty, the
        ' method stops.
        If mdbimportexport = "" Or mipimportexport = "" Then
            txtmsgrecv.Text = "Check file importexport"
            Exit Sub
        End If

        Try

            ' This test connection logs in as the link's remote user and runs before the local
            ' catalogue is touched. An unreachable server therefore leaves any existing link in
            ' place instead of dropping it.
            Using connection4 As New SqlConnection("server=" & mipimportexport & "\" & Gserverinstant & ";User ID=" & Gserverinstantiduser & ";Password=" & Gserverinstantpass & ";Connect Timeout=60")
                connection4.Open()

                connection4.Close()

            End Using


        Catch ec As Exception
            savrerr(Me.Name, ec.ToString)
            txtmsgrecv.Text = "Error Connection To server "
            Exit Sub
        End Try

        Using connection As New SqlConnection(localcomp)

            Try


                connection.Open()

                Dim cmd As SqlCommand = connection.CreateCommand
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If

                cmd.Connection = connection

                ' Looks up the link by name in sys.servers. The placeholder text equals the method
                ' name and is swapped for the real link name, e.g. linkedbtnrecv.
                Dim msql As String = "Select 1 Where Exists (Select [SERVER_ID] From sys.servers Where [Name]='linkedtoserver')"
                msql = msql.Replace("linkedtoserver", "linked" & mfrom)

                cmd.CommandText = msql
                Dim dareader As SqlDataReader
                dareader = cmd.ExecuteReader
                ' An existing link is dropped together with its login mappings, so the add below
                ' never collides with a stale definition. The reader is closed on both branches
                ' because the same connection runs the next commands.
                If dareader.HasRows Then
                    dareader.Close()

                    msql = "EXEC sp_dropserver @server=N'linkedtoserver', @droplogins='droplogins'"
                    msql = msql.Replace("linkedtoserver", "linked" & mfrom)

                    cmd.CommandText = msql

                    cmd.ExecuteNonQuery()

                Else

                    dareader.Close()
                End If


                ' Adds the link through the SQLNCLI11 OLE DB provider. The data source, built as
                ' address\instance, is passed as a parameter of the EXEC.
                msql = "EXEC sp_addlinkedserver @server = N'linkedtoserver', @srvproduct=N'', @provider=N'SQLNCLI11', @datasrc=@mipimportexport"
                msql = msql.Replace("linkedtoserver", "linked" & mfrom)


                cmd.CommandText = msql
                cmd.Parameters.AddWithValue("@mipimportexport", mipimportexport & "\" & Gserverinstant)

                cmd.ExecuteNonQuery()


                ' With @useself False and @locallogin NULL, every local login reaches the remote
                ' server as the configured remote user. Nothing values are sent as empty strings.
                msql = "EXEC sp_addlinkedsrvlogin @rmtsrvname=N'linkedtoserver',@useself=N'False',@locallogin=NULL,@rmtuser=@rmtuser,@rmtpassword=@rmtpassword"
                msql = msql.Replace("linkedtoserver", "linked" & mfrom)

                cmd.CommandText = msql
                ' Clearing the earlier @mipimportexport parameter keeps the command's parameter
                ' set matching this statement.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@rmtuser", If(Gserverinstantiduser, ""))
                cmd.Parameters.AddWithValue("@rmtpassword", If(Gserverinstantpass, ""))
                cmd.ExecuteNonQuery()
                ' Reached only when all three statements succeeded. Any exception skips it, logs
                ' the full exception and shows its message.
                mlinckok = True

            Catch ex As Exception

                savrerr(Me.Name, ex.ToString)


                txtmsgrecv.Text = "Error create linked  " & ex.Message & " " & ex.Source

            End Try

        End Using

    End Sub


    ''' <summary>
    ''' Appends one error text, preceded by a newline, to a file under c:\logs, creating the folder
    ''' on demand. The file name is the form name plus day_month_year hour_minute without zero
    ''' padding, so every error within the same minute lands in the same file. Being Shared, it
    ''' needs no form instance.
    ''' </summary>
    Shared Sub savrerr(mfrm As String, merrtxt As String)
        If (Not System.IO.Directory.Exists("c:\logs")) Then
            System.IO.Directory.CreateDirectory("c:\logs")
        End If
        File.AppendAllText("c:\logs\" & mfrm & " " & Date.Now.Day.ToString & "_" & Date.Now.Month.ToString & "_" & Date.Now.Year.ToString & " " & DateTime.Now.Hour.ToString & "_" & DateTime.Now.Minute.ToString & ".txt", String.Format("{0}{1}", System.Environment.NewLine, merrtxt))
    End Sub

    ''' <summary>
    ''' Runs a send on each tick while chkautosend is ticked. If the box is unticked, the timer is
    ''' switched off here, which also covers a change made without the mouse.
    ''' </summary>
    Private Sub Timersend_Tick(sender As Object, e As EventArgs) Handles Timersend.Tick
        If chkautosend.Checked = True Then
            Timersend.Enabled = True

        Else

            Timersend.Enabled = False

            Exit Sub

        End If

        ' Stopping the timer for the duration of the send and re-enabling it afterward restarts
        ' the countdown. The next send therefore starts a full interval after this one ends, plus
        ' the half-second pause, which blocks the UI thread.
        Timersend.Enabled = False
        btnsend_Click(Nothing, Nothing)
        Threading.Thread.Sleep(500)
        Timersend.Enabled = chkautosend.Checked

    End Sub

    ''' <summary>
    ''' Same cycle as Timersend_Tick, driven by chkautorcv and calling btnrecv_Click. A first tick
    ''' without a link only builds it, and the following tick receives.
    ''' </summary>
    Private Sub Timerrecv_Tick(sender As Object, e As EventArgs) Handles Timerrecv.Tick
        If chkautorcv.Checked = True Then
            Timerrecv.Enabled = True

        Else

            Timerrecv.Enabled = False

            Exit Sub

        End If

        Timerrecv.Enabled = False
        btnrecv_Click(Nothing, Nothing)
        Threading.Thread.Sleep(500)
        Timerrecv.Enabled = chkautorcv.Checked


    End Sub

    ''' <summary>
    ''' Escape clears all three message boxes, including the text btnrecv_Click leaves as its
    ''' completion mark.
    ''' </summary>
    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            txtmsgrecv.Text = ""
            txtmsgsend.Text = ""
            txtmsg.Text = ""

        End If
    End Sub

    ''' <summary>
    ''' Only a mouse release syncs the timer with the box. Other ways of changing Checked are picked
    ''' up by the Tick handler's own check.
    ''' </summary>
    Private Sub chkautosend_MouseUp(sender As Object, e As MouseEventArgs) Handles chkautosend.MouseUp
        Timersend.Enabled = chkautosend.Checked
    End Sub

    Private Sub chkautorcv_MouseUp(sender As Object, e As MouseEventArgs) Handles chkautorcv.MouseUp
        Timerrecv.Enabled = chkautorcv.Checked
    End Sub

    Private Sub txtinterevalrecv_LostFocus(sender As Object, e As EventArgs) Handles txtinterevalrecv.LostFocus
        ' The value is in milliseconds, so "60000" means one minute. Timer.Interval rejects 0 or
        ' negative values with an exception, so those are ignored.
        If IsNumeric(txtinterevalrecv.Text) AndAlso Val(txtinterevalrecv.Text) >= 1 Then Timerrecv.Interval = txtinterevalrecv.Text
    End Sub

    ''' <summary>
    ''' Same millisecond rule as the receive interval. The text converts implicitly to Integer with
    ''' rounding, so "1.6" sets 2.
    ''' </summary>
    Private Sub txtinterevalsend_LostFocus(sender As Object, e As EventArgs) Handles txtinterevalsend.LostFocus
        If IsNumeric(txtinterevalsend.Text) AndAlso Val(txtinterevalsend.Text) >= 1 Then Timersend.Interval = txtinterevalsend.Text
    End Sub

    ''' <summary>
    ''' Pins the window to the top-left corner of the screen once it is first shown.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Top = 0
        Me.Left = 0

    End Sub
    ''' <summary>
    ''' Flushes SQL Server caches on the server named by localserver, a different connection string
    ''' from the localcomp one used for the data. CHECKPOINT first writes dirty pages so that
    ''' DROPCLEANBUFFERS can empty the whole buffer pool. FREEPROCCACHE then discards cached plans,
    ''' so the following update batches compile fresh ones; both DBCC commands act on every database
    ''' of that instance.
    ''' </summary>
    Sub clearcachmem()

        Using connection As New SqlConnection(localserver)
            Dim msql As String = ""

            msql += " CHECKPOINT;
DBCC DROPCLEANBUFFERS;
DBCC FREEPROCCACHE; "

            Try
                connection.Open()
                Dim command As New SqlCommand(msql, connection)
                command.ExecuteNonQuery()
            Catch ex As Exception
                savrerr(Me.Name, ex.ToString)
            End Try


        End Using
    End Sub
End Class
