' Pulls branch, store, cash-box, bank, person-group and person-kind setup from a database reached
' through the linked-server prefix linkedbtnrecv into the local database opened with localcomp,
' and can also pull user accounts with their permission and option rows. The click handler checks
' the two checkboxes, calls linkedtoserver and reads mlinckok. It then builds one large T-SQL
' batch for each checked group by string concatenation and runs each batch with a single
' ExecuteNonQuery. Each table is brought over as an upsert: an UPDATE joined on the key refreshes
' rows that already exist locally, then an INSERT guarded by NOT EXISTS adds the missing ones.
' Placeholders in the SQL text are replaced with real names and values just before execution, and
' on the normal path reloadoptfromdb runs after the connection closes.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs the receive in up to two stages: setup data when chkrcvdatebranch is checked and user
    ''' data when chk_recv_users is checked. Both stages share one open connection and one
    ''' SqlCommand, and either can run without the other.
    ''' </summary>
    Private Sub btnrecvconfig_Click(sender As Object, e As EventArgs) Handles btnrecvconfig.Click
        ' Clears the status box first so a stale message never survives an early return; in this
        ' method only the server-error path, the final success line or the Catch write it again.
        txtmsg.Text = ""
        ' With neither box checked there is nothing to receive, so the handler returns before
        ' touching the linked server or the local database.
        If Not chkrcvdatebranch.Checked And Not chk_recv_users.Checked Then
            Exit Sub
        End If

        ' The linked server must be reachable before any SQL below runs, because every source
        ' table is addressed as linkedbtnrecv.<database>.dbo.<table>. mlinckok is read right after
        ' this call as its success flag.
        linkedtoserver("btnrecv")
        If Not mlinckok Then
            ' Shows an Arabic server-connection error and stops; no local connection has been
            ' opened yet, so nothing needs cleanup.
            txtmsg.Text = "خطأ فى الاتصال بالسيرفر"
            Exit Sub
        End If

        ' The Using block disposes the local connection on every way out, including the Exit Sub
        ' in the user stage and a caught exception.
        Using cn As New SqlConnection(localcomp)
            Try
                cn.Open()
                Dim cmd As SqlCommand = cn.CreateCommand
                ' Large cross-server batches can outlast the 30-second ADO.NET default, so the
                ' timeout starts at 300 seconds.
                cmd.CommandTimeout = 300
                ' A numeric entry overrides the default after Int truncates it: "120.7" gives 120
                ' seconds, and "0" lets the command wait without limit. A negative number makes
                ' the CommandTimeout setter throw, which the Catch below reports in txtmsg.
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = cn

                ' Collects every statement of one stage into a single batch; each block below is
                ' appended with sqlc &, so its position in the string is its execution order.
                Dim sqlc As String = ""

                If chkrcvdatebranch.Checked Then

                    ' Refreshes every local branchmain row whose idbranch also exists in the
                    ' source; unlike the store and cash tables later, this UPDATE has no
                    ' idprogramitems filter.
                    sqlc = "
                	   Update branchmain SET
                       fbranch=frombranchmain.fbranch
                      ,fadres=frombranchmain.fadres
                      ,fvis=frombranchmain.fvis
                      ,fnote=frombranchmain.fnote
                      ,deleted=frombranchmain.deleted
                      ,datedeleted=frombranchmain.datedeleted
                      ,dateentry=frombranchmain.dateentry
                      From @mdffrom.dbo.branchmain  frombranchmain	 
                	  inner JOIN branchmain ON branchmain.idbranch=frombranchmain.idbranch
                "

                    ' IDENTITY_INSERT is switched on so the source idbranch values are copied
                    ' unchanged and local ids match source ids; only source rows whose idbranch is
                    ' absent locally are inserted. SQL Server allows IDENTITY_INSERT ON for only
                    ' one table per session at a time, so it must be turned OFF before the branch
                    ' block turns it on.
                    sqlc = sqlc & " 
                
                SET IDENTITY_INSERT dbo.branchmain ON;

INSERT INTO dbo.branchmain (
    [idbranch],
    [fbranch],
    [fadres],
    [fvis],
    [fnote],
    [deleted],
    [datedeleted],
    [dateentry]
)
SELECT
    src.[idbranch],
    src.[fbranch],
    src.[fadres],
    src.[fvis],
    src.[fnote],
    src.[deleted],
    src.[datedeleted],
    src.[dateentry]
FROM @mdffrom.dbo.branchmain AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.branchmain AS dest
    WHERE dest.idbranch = src.idbranch
);

SET IDENTITY_INSERT dbo.branchmain OFF;

                
                "

                    ' Same update-then-insert pattern for branch, keyed on its id column; running
                    ' the update first means it refreshes only rows that already existed locally,
                    ' and freshly inserted rows are not rewritten.
                    sqlc = sqlc & " 
                	  
                UPDATE branch SET
                       idprogramitems=frombranch.idprogramitems
                      ,idbranch=frombranch.idbranch
                      ,iddefcurrancy=frombranch.iddefcurrancy
                      ,fcodebranch=frombranch.fcodebranch
                      ,fadres=frombranch.fadres
                      ,fvis=frombranch.fvis
                      ,fnote=frombranch.fnote
                      ,fprogdatefrom=frombranch.fprogdatefrom
                      ,fprogdateend=frombranch.fprogdateend
                      ,fdateclosed=frombranch.fdateclosed
                      ,fdatefrom=frombranch.fdatefrom
                      ,fdateto=frombranch.fdateto
                      ,deleted=frombranch.deleted
                      ,datedeleted=frombranch.datedeleted
                      ,dateentry=frombranch.dateentry
                      From @mdffrom.dbo.branch  frombranch	 
                	  inner JOIN branch ON branch.id=frombranch.id
                "

                    ' Explicit id values again need IDENTITY_INSERT, which is switched OFF at the
                    ' end so the session does not carry it into the store, cash and bank inserts
                    ' that follow in this batch.
                    sqlc = sqlc & " 
                SET IDENTITY_INSERT dbo.branch ON;

INSERT INTO dbo.branch (
    [id],
    [idprogramitems],
    [idbranch],
    [iddefcurrancy],
    [fcodebranch],
    [fadres],
    [fvis],
    [fnote],
    [fprogdatefrom],
    [fprogdateend],
    [fdateclosed],
    [fdatefrom],
    [fdateto],
    [deleted],
    [datedeleted],
    [dateentry]
)
SELECT
    src.[id],
    src.[idprogramitems],
    src.[idbranch],
    src.[iddefcurrancy],
    src.[fcodebranch],
    src.[fadres],
    src.[fvis],
    src.[fnote],
    src.[fprogdatefrom],
    src.[fprogdateend],
    src.[fdateclosed],
    src.[fdatefrom],
    src.[fdateto],
    src.[deleted],
    src.[datedeleted],
    src.[dateentry]
FROM @mdffrom.dbo.branch AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.branch AS dest
    WHERE dest.id = src.id
);

SET IDENTITY_INSERT dbo.branch OFF;

                
                "

                    ' Stores are keyed by idprogramitems, idbranch and idstor together. The update
                    ' touches only local rows whose idprogramitems equals the substituted value;
                    ' with Gidprogramitems = 3 the text becomes WHERE tostor.idprogramitems=3.
                    sqlc = sqlc & " 

UPDATE stor 
	  SET 
       fstor=fromstor.fstor
      ,fmalek=fromstor.fmalek
      ,fvis=fromstor.fvis
      ,fclosed=fromstor.fclosed
      ,fnote=fromstor.fnote
      ,fprinter=fromstor.fprinter
      ,fnew=fromstor.fnew
      ,dateentry=fromstor.dateentry
      From @mdffrom.dbo.stor fromstor
	  inner JOIN stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor
	  WHERE tostor.idprogramitems=@idprogramitems 


	  "

                    ' The insert side has no idprogramitems filter, so any source store row whose
                    ' three-part key is missing locally is added whatever its idprogramitems, and
                    ' no IDENTITY_INSERT is set for stor.
                    sqlc = sqlc & " 

	   INSERT INTO dbo.stor (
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
    [fnew],
    [fexported],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idstor],
    src.[idcentercost],
    src.[fstor],
    src.[fmalek],
    src.[fvis],
    src.[fclosed],
    src.[fnote],
    src.[fprinter],
    src.[fnew],
    src.[fexported],
    src.[dateentry]
FROM @mdffrom.dbo.stor AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.stor AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idstor = src.idstor
);

"

                    ' Cash boxes and banks are refreshed in one appended block, each joined on
                    ' idprogramitems, idbranch and its own id, and limited to the current
                    ' idprogramitems on the local side.
                    sqlc = sqlc & " 

UPDATE cashstor 
	  SET 
      fcashstor=fromcashstor.fcashstor
      ,fvis=fromcashstor.fvis
      ,fnote=fromcashstor.fnote
      ,dateentry=fromcashstor.dateentry
      FROM @mdffrom.dbo.cashstor fromcashstor
	  inner JOIN cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems 

UPDATE bank 
	  SET 
      idcentercost=frombank.idcentercost
      ,fno_bank=frombank.fno_bank
      ,fvisbank=frombank.fvisbank
      ,fbank=frombank.fbank
      ,fbransh=frombank.fbransh
      ,fackind=frombank.fackind
      ,fphone1=frombank.fphone1
      ,fphone2=frombank.fphone2
      ,fphone3=frombank.fphone3
      ,fphone4=frombank.fphone4
      ,fmail=frombank.fmail
      ,fnotebank=frombank.fnotebank
      ,faddres=frombank.faddres
      ,fvisa=frombank.fvisa
      ,dateentry=frombank.dateentry
      ,fvis=frombank.fvis
      FROM @mdffrom.dbo.bank frombank
	  inner JOIN bank tobank ON 
	  tobank.idprogramitems=frombank.idprogramitems AND tobank.idbranch=frombank.idbranch AND tobank.idbank=frombank.idbank
	  WHERE tobank.idprogramitems=@idprogramitems 


	  "

                    ' The matching inserts for cashstor and bank follow the updates, so rows just
                    ' refreshed are not touched again. As with stor, source rows are filtered only
                    ' by absence of the three-part key, not by idprogramitems.
                    sqlc = sqlc & " 

	  INSERT INTO dbo.cashstor (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idcentercost],
    [fcashstor],
    [fvis],
    [fnote],
    [dateentry],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idcentercost],
    src.[fcashstor],
    src.[fvis],
    src.[fnote],
    src.[dateentry],
    src.[fexported]
    
FROM @mdffrom.dbo.cashstor AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.cashstor AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idcashstor = src.idcashstor
);







	  INSERT INTO dbo.bank (
    [idprogramitems],
    [idbranch],
    [idbank],
    [idcentercost],
    [fno_bank],
    [fvisbank],
    [fbank],
    [fbransh],
    [fackind],
    [fphone1],
    [fphone2],
    [fphone3],
    [fphone4],
    [fmail],
    [fnotebank],
    [faddres],
    [fvisa],
    [dateentry],
    [fvis],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idbank],
    src.[idcentercost],
    src.[fno_bank],
    src.[fvisbank],
    src.[fbank],
    src.[fbransh],
    src.[fackind],
    src.[fphone1],
    src.[fphone2],
    src.[fphone3],
    src.[fphone4],
    src.[fmail],
    src.[fnotebank],
    src.[faddres],
    src.[fvisa],
    src.[dateentry],
    src.[fvis],
    src.[fexported]
FROM @mdffrom.dbo.bank AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.bank AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idbank = src.idbank
);



      "

                    ' Person groups follow the same composite-key update, limited to local rows of
                    ' the current idprogramitems.
                    sqlc = sqlc & " 

UPDATE groupperson 
	  SET 
       fcodegroupperson=fromgroupperson.fcodegroupperson
	  ,fgroupperson=fromgroupperson.fgroupperson
      ,fnew=fromgroupperson.fnew
      ,dateentry=fromgroupperson.dateentry
      From @mdffrom.dbo.groupperson fromgroupperson
	  inner JOIN groupperson togroupperson ON 
	  togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems 

	  "

                    ' Adds source person groups missing locally and carries fexported from the
                    ' source; the update above does not copy fexported, so an existing row keeps
                    ' its local value.
                    sqlc = sqlc & " 

	  INSERT INTO dbo.groupperson (
    [idprogramitems],
    [idbranch],
    [idgroupperson],
    [fcodegroupperson],
    [fgroupperson],
    [fnew],
    [fexported],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idgroupperson],
    src.[fcodegroupperson],
    src.[fgroupperson],
    src.[fnew],
    src.[fexported],
    src.[dateentry]
FROM @mdffrom.dbo.groupperson AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.groupperson AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idgroupperson = src.idgroupperson
);




"
                    ' Person kinds use the same pattern; only fkindperson, dateentry and fvis are
                    ' refreshed on existing rows.
                    sqlc = sqlc & " 

      UPDATE kindperson 
	  SET
	  fkindperson=fromkindperson.fkindperson
      ,dateentry=fromkindperson.dateentry
      ,fvis=fromkindperson.fvis
	  From @mdffrom.dbo.kindperson fromkindperson
	  inner JOIN kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems 

	   	  "
                    ' Last block of the setup batch; nothing is sent to the server until the whole
                    ' string is complete.
                    sqlc = sqlc & " 

INSERT INTO dbo.kindperson (
    [idprogramitems],
    [idbranch],
    [idkindperson],
    [fkindperson],
    [dateentry],
    [fvis],
    [fexported]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idkindperson],
    src.[fkindperson],
    src.[dateentry],
    src.[fvis],
    src.[fexported]
FROM @mdffrom.dbo.kindperson AS src
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.kindperson AS dest
    WHERE dest.idprogramitems = src.idprogramitems
      AND dest.idbranch = src.idbranch
      AND dest.idkindperson = src.idkindperson
);

      "

                    ' Placeholders are plain text replacements done in order. @mdffrom becomes
                    ' linkedbtnrecv. followed by mdbimportexport, so if that held salesdb,
                    ' @mdffrom.dbo.stor reads linkedbtnrecv.salesdb.dbo.stor, a four-part
                    ' linked-server name. @idprogramitems is replaced by the text of
                    ' Gidprogramitems.
                    If sqlc <> "" Then
                        sqlc = sqlc.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        sqlc = sqlc.Replace("@idprogramitems", Gidprogramitems)
                        sqlc = sqlc.Replace("@idbranch", Gidbranch)
                        cmd.CommandText = sqlc
                        ' Emptying sqlc right after handing it to the command matters because the
                        ' user stage below also builds with sqlc & ...; without this the whole
                        ' setup batch would be prefixed to it and run a second time.
                        sqlc = ""
                        ' The whole setup batch runs in one round trip; an error that throws here
                        ' jumps to the Catch, so the user stage is skipped.
                        cmd.ExecuteNonQuery()

                    End If


                End If

                ' The user stage runs after the setup stage when both boxes are checked, reusing
                ' the same command and its timeout.
                If chk_recv_users.Checked Then

                    ' Any result other than the exact string "ok" abandons the user stage. The
                    ' Exit Sub also skips the status line and the reloadoptfromdb call at the end
                    ' of the method.
                    If createxportbranchremot() <> "ok" Then
                        Exit Sub
                    End If
                    updateexportbranchfirsrowkind()

                    ' Copies kind rows through BulkCopyrecv before the sec batch is built. This
                    ' runs as its own step, separate from the command below, with idkind passed as
                    ' the last argument.
                    BulkCopyrecv("kind", "kind",
                                 "idkind
                      ,idprogramitems
                      ,fkind
                      ,fEkind
                      ,fvis
                      ,fsort
                      ,iduser
                      ,dateentry
                      ,fresturant 
                      ,freportprinter" _
                                 , "fexported" & Gidbranch, "", "", "idkind")

                    ' Refreshes local users matched on idprogramitems, idbranch and iduser; this
                    ' update has no idprogramitems filter, while the sec insert that follows does.
                    sqlc = sqlc & " 
	  
  	   UPDATE sec SET
       idperson=fromsec.idperson
      ,idkind=fromsec.idkind
      ,idcurrancy=fromsec.idcurrancy
      ,idstorin=fromsec.idstorin
      ,idstorout=fromsec.idstorout
      ,idcashstor=fromsec.idcashstor
      ,iduserup=fromsec.iduserup
      ,fadmin=fromsec.fadmin
      ,fuser=fromsec.fuser
      ,fjob=fromsec.fjob
      ,fpass=fromsec.fpass
      ,flastdate=fromsec.flastdate
      ,fcount=fromsec.fcount
      ,fdamag=fromsec.fdamag
      ,flang=fromsec.flang
      ,dateentry=fromsec.dateentry
      ,idpcname=fromsec.idpcname
      ,idstormanf=fromsec.idstormanf
      From @mdffrom.dbo.sec  fromsec	 
	  inner JOIN sec ON sec.idprogramitems=fromsec.idprogramitems AND sec.idbranch=fromsec.idbranch AND sec.iduser=fromsec.iduser 
"

                    ' The three DELETE statements have no WHERE clause, so secbit, secmnu and
                    ' secopt are emptied for every program and branch. The NOT EXISTS checks on
                    ' those tables later in this batch therefore find nothing, and every source
                    ' row of the current idprogramitems is inserted. sec itself is not cleared, so
                    ' only users missing locally are added.
                    sqlc = sqlc & "
-- First, clear related security tables
DELETE FROM secbit;
DELETE FROM secmnu;
DELETE FROM secopt;

-- Now insert new security records
INSERT INTO dbo.sec (
    [idprogramitems],
    [idbranch],
    [iduser],
    [idperson],
    [idkind],
    [idcurrancy],
    [idstorin],
    [idstorout],
    [idcashstor],
    [iduserup],
    [fadmin],
    [fuser],
    [fjob],
    [fpass],
    [flastdate],
    [fcount],
    [fdamag],
    [flang],
    [dateentry],
    [idpcname],
    [idstormanf]
)
SELECT
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[idperson],
    s.[idkind],
    s.[idcurrancy],
    s.[idstorin],
    s.[idstorout],
    s.[idcashstor],
    s.[iduserup],
    s.[fadmin],
    s.[fuser],
    s.[fjob],
    s.[fpass],
    s.[flastdate],
    s.[fcount],
    s.[fdamag],
    s.[flang],
    s.[dateentry],
    s.[idpcname],
    s.[idstormanf]
FROM @mdffrom.dbo.sec AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.sec AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );

"

                    ' secbit and secmnu are refilled from source rows of the current
                    ' idprogramitems; the NOT EXISTS test is on the user key only, so all rows of
                    ' a user come across together. secopt is refilled the same way, with the
                    ' source option columns listed in the same order as the target columns.
                    sqlc = sqlc & " 

	  INSERT INTO dbo.secbit (
    [idprogramitems],
    [idbranch],
    [iduser],
    [chkbit],
    [chkname]
)
SELECT 
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[chkbit],
    s.[chkname]
FROM @mdffrom.dbo.secbit AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.secbit AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );

INSERT INTO dbo.secmnu (
    [idprogramitems],
    [idbranch],
    [iduser],
    [idlang],
    [mnutxt],
    [mnuname],
    [mnuvis],
    [btnprint],
    [btnexport],
    [groupseek],
    [mnutask],
    [btnhiderow],
    [btnsaveconfiggrdonscreen],
    [cmdsave],
    [cmdeditrow],
    [cmddelet],
    [mnulevel1],
    [mnulevel2],
    [mnulevel3],
    [mnulevel4],
    [idprogram],
    [mnusort],
    [formbackcolor]
)
SELECT 
    s.[idprogramitems],
    s.[idbranch],
    s.[iduser],
    s.[idlang],
    s.[mnutxt],
    s.[mnuname],
    s.[mnuvis],
    s.[btnprint],
    s.[btnexport],
    s.[groupseek],
    s.[mnutask],
    s.[btnhiderow],
    s.[btnsaveconfiggrdonscreen],
    s.[cmdsave],
    s.[cmdeditrow],
    s.[cmddelet],
    s.[mnulevel1],
    s.[mnulevel2],
    s.[mnulevel3],
    s.[mnulevel4],
    s.[idprogram],
    s.[mnusort],
    s.[formbackcolor]
FROM @mdffrom.dbo.secmnu AS s
WHERE s.idprogramitems = @idprogramitems
  AND NOT EXISTS (
      SELECT 1
      FROM dbo.secmnu AS d
      WHERE d.idprogramitems = s.idprogramitems
        AND d.idbranch = s.idbranch
        AND d.iduser = s.iduser
  );


	  
      
	  

     
	  INSERT INTO secopt (
    [idprogramitems],[idbranch],[iduser],
    [fdaysallowexpdate],[fmoreunit],[fbkg1],[fbkg2],[fbkg3],
    [ffirstunit_w],[ffirstunit_s],[fsearchnamesbyname],[fsearchnamesbycode],
    [fnumnames],[fwidthkind],[fwidthname],[fwidthcolor],[fwidthsize],[fwidthfarz],
    [fnumdim],[fnum],[fdep],[fwid],[fhig],[fdarb],[fprnum],
    [fcelingconvertquntitytonum],[frecordgardactin],[frecordprgardact],[fpr_spolicy],
    [fmaneronlosssale],[fdecqu],[fcelingdecqu],[fdecpr],[fcelingdecpr],[fdecnum],[fcelingdecnum],
    [fdecprcent],[fcelingdecprcent],[fdectot],[fcelingdectot],
    [fpr_byqu_s_dis_or_pr_r],[fautocalcunitspr_r],[finputpr_s],[finputpr_r],[ftaxp],
    [fdeliverypward],[fdeliverypsadr],[fdiscountpward],[fdiscountpsadr],
    [fdiscountoverpward],[fdiscountoverpsadr],[fnpr_r],[fpr_rpolicy],
    [fratpr_r1],[fratpr_r2],[fratpr_r3],[fratpr_r4],[fratpr_r5],
    [frat_gomhor],[frat_mandob],[fsalfromnpr_r],[fshownpr_rforgomhoronsadr],
    [fefect_s],[fpdis_s1],[fpdis_s2],[fpdis_s3],[fpdis_s4],[fpdis_s5],
    [fpotherdis_s],[fpdis_w],[fefect_w],[fpotherdis_w],
    [fsearchpersonbyname],[fallowchangmandobbeforesal],[fallowchangmandobaftersal],
    [ffixnamesindef],[ffixkindindef],[ffixkindinward],[ffixkindinsadr],
    [ffixcolorindef],[ffixcolorinward],[ffixcolorinsadr],
    [foptprinteznward],[foptprinteznsadr],[fdbwarn],
    [fgrdheaderfont],[fgrdfooterfont],[fgroupcolor],[fgrdcolor1],[fgrdcolor2],
    [fgrdprcolor1],[fgrdprcolor2],[fgrdheaderColor],[fgrdfooterColor],
    [fcombin],[fshowtoolshort],[fchangstorinmanf],[fmergnotewithname],[fserviceprestsadr],
    [fwidthflowkind],[fwidthflowname],[fwidthflowcolor],[fwidthflowsize],
    [fwidthbtn],[fhigflowkind],[fhigflowname],[fhigflowcolor],[fhigflowsize],[fhigbtn],
    fsadrfirstidno_s,fcompanyemail,fcompanyemailhost,fcompanyemailpass,fadminemail,
    fwritedimfromsanfno,fbackupfoldernetwork,fbackupeveryminute,fmaxnumininvo,
    fpasscloseshift,foptreportformdef,fhigbtnkindname,fwidthbtnkindname,
    ftaxp_w,ftaxp_s,foptsavegardact,foptbarcodeformdef,fpersonautowriteinsadr,
    fdecquun2,fdecprcurrancy
)
SELECT 
    fromsecopt.[idprogramitems],fromsecopt.[idbranch],fromsecopt.[iduser],
    fromsecopt.[fdaysallowexpdate],fromsecopt.[fmoreunit],fromsecopt.[fbkg1],fromsecopt.[fbkg2],fromsecopt.[fbkg3],
    fromsecopt.[ffirstunit_w],fromsecopt.[ffirstunit_s],fromsecopt.[fsearchnamesbyname],fromsecopt.[fsearchnamesbycode],
    fromsecopt.[fnumnames],fromsecopt.[fwidthkind],fromsecopt.[fwidthname],fromsecopt.[fwidthcolor],fromsecopt.[fwidthsize],fromsecopt.[fwidthfarz],
    fromsecopt.[fnumdim],fromsecopt.[fnum],fromsecopt.[fdep],fromsecopt.[fwid],fromsecopt.[fhig],fromsecopt.[fdarb],fromsecopt.[fprnum],
    fromsecopt.[fcelingconvertquntitytonum],fromsecopt.[frecordgardactin],fromsecopt.[frecordprgardact],fromsecopt.[fpr_spolicy],
    fromsecopt.[fmaneronlosssale],fromsecopt.[fdecqu],fromsecopt.[fcelingdecqu],fromsecopt.[fdecpr],fromsecopt.[fcelingdecpr],
    fromsecopt.[fdecnum],fromsecopt.[fcelingdecnum],fromsecopt.[fdecprcent],fromsecopt.[fcelingdecprcent],
    fromsecopt.[fdectot],fromsecopt.[fcelingdectot],
    fromsecopt.[fpr_byqu_s_dis_or_pr_r],fromsecopt.[fautocalcunitspr_r],fromsecopt.[finputpr_s],fromsecopt.[finputpr_r],fromsecopt.[ftaxp],
    fromsecopt.[fdeliverypward],fromsecopt.[fdeliverypsadr],fromsecopt.[fdiscountpward],fromsecopt.[fdiscountpsadr],
    fromsecopt.[fdiscountoverpward],fromsecopt.[fdiscountoverpsadr],fromsecopt.[fnpr_r],fromsecopt.[fpr_rpolicy],
    fromsecopt.[fratpr_r1],fromsecopt.[fratpr_r2],fromsecopt.[fratpr_r3],fromsecopt.[fratpr_r4],fromsecopt.[fratpr_r5],
    fromsecopt.[frat_gomhor],fromsecopt.[frat_mandob],fromsecopt.[fsalfromnpr_r],fromsecopt.[fshownpr_rforgomhoronsadr],
    fromsecopt.[fefect_s],fromsecopt.[fpdis_s1],fromsecopt.[fpdis_s2],fromsecopt.[fpdis_s3],fromsecopt.[fpdis_s4],fromsecopt.[fpdis_s5],
    fromsecopt.[fpotherdis_s],fromsecopt.[fpdis_w],fromsecopt.[fefect_w],fromsecopt.[fpotherdis_w],
    fromsecopt.[fsearchpersonbyname],fromsecopt.[fallowchangmandobbeforesal],fromsecopt.[fallowchangmandobaftersal],
    fromsecopt.[ffixnamesindef],fromsecopt.[ffixkindindef],fromsecopt.[ffixkindinward],fromsecopt.[ffixkindinsadr],
    fromsecopt.[ffixcolorindef],fromsecopt.[ffixcolorinward],fromsecopt.[ffixcolorinsadr],
    fromsecopt.[foptprinteznward],fromsecopt.[foptprinteznsadr],fromsecopt.[fdbwarn],
    fromsecopt.[fgrdheaderfont],fromsecopt.[fgrdfooterfont],fromsecopt.[fgroupcolor],fromsecopt.[fgrdcolor1],fromsecopt.[fgrdcolor2],
    fromsecopt.[fgrdprcolor1],fromsecopt.[fgrdprcolor2],fromsecopt.[fgrdheaderColor],fromsecopt.[fgrdfooterColor],
    fromsecopt.[fcombin],fromsecopt.[fshowtoolshort],fromsecopt.[fchangstorinmanf],fromsecopt.[fmergnotewithname],fromsecopt.[fserviceprestsadr],
    fromsecopt.[fwidthflowkind],fromsecopt.[fwidthflowname],fromsecopt.[fwidthflowcolor],fromsecopt.[fwidthflowsize],
    fromsecopt.[fwidthbtn],fromsecopt.[fhigflowkind],fromsecopt.[fhigflowname],fromsecopt.[fhigflowcolor],fromsecopt.[fhigflowsize],fromsecopt.[fhigbtn],
    fromsecopt.fsadrfirstidno_s,fromsecopt.fcompanyemail,fromsecopt.fcompanyemailhost,fromsecopt.fcompanyemailpass,fromsecopt.fadminemail,
    fromsecopt.fwritedimfromsanfno,fromsecopt.fbackupfoldernetwork,fromsecopt.fbackupeveryminute,fromsecopt.fmaxnumininvo,
    fromsecopt.fpasscloseshift,fromsecopt.foptreportformdef,fromsecopt.fhigbtnkindname,fromsecopt.fwidthbtnkindname,
    fromsecopt.ftaxp_w,fromsecopt.ftaxp_s,fromsecopt.foptsavegardact,fromsecopt.foptbarcodeformdef,fromsecopt.fpersonautowriteinsadr,
    fromsecopt.fdecquun2,fromsecopt.fdecprcurrancy
FROM @mdffrom.dbo.secopt AS fromsecopt
WHERE fromsecopt.idprogramitems = @idprogramitems
AND NOT EXISTS (
    SELECT 1
    FROM secopt AS t
    WHERE t.idprogramitems = fromsecopt.idprogramitems
      AND t.idbranch = fromsecopt.idbranch
      AND t.iduser = fromsecopt.iduser
);
 "

                    ' The user batch gets the same placeholder substitution; Gidprogramitems is
                    ' inlined into several WHERE clauses, so the sec, secbit, secmnu and secopt
                    ' inserts take only rows with that value.
                    If sqlc <> "" Then
                        sqlc = sqlc.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                        sqlc = sqlc.Replace("@idprogramitems", Gidprogramitems)
                        sqlc = sqlc.Replace("@idbranch", Gidbranch)
                        cmd.CommandText = sqlc
                        ' Cleared again so the shared string is empty once this stage has been
                        ' sent.
                        sqlc = ""
                        cmd.ExecuteNonQuery()
                    End If

                End If
                ' On success the status box shows the button's own caption.
                txtmsg.Text = btnrecvconfig.Text

            Catch ex As Exception
                ' Any exception from opening the connection, setting the timeout or running either
                ' batch lands here, and its message and Source are shown.
                txtmsg.Text = ex.Message & " " & ex.Source
            End Try
        End Using

        ' Runs after the connection is disposed, on success and after a caught error alike, but
        ' not after either early Exit Sub above.
        reloadoptfromdb()
    End Sub


End Class
