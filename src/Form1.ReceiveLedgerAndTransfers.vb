' Copies reference data and store-transfer data from a database reached through the linked server
' linkedbtnrecv into the local database opened with localcomp. recv builds and runs two SQL
' batches. The first adds missing cost groups, cost items, earn groups, earn items, stores and
' cash stores, and when the update option is ticked it first overwrites rows that already exist.
' The second adds missing accked rows and rebuilds the local transfer headers and lines that
' belong to the current program item but to other branches. Both batches get their placeholders
' filled by text replacement, and an error is written to txtmsgrecv rather than raised.
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pulls data from the linked source database into the local one in two ExecuteNonQuery calls
    ''' on one command, so the timeout set below applies to each batch on its own. The batches are
    ''' sent as plain text, and no transaction is opened here. Under SQL Server autocommit,
    ''' statements that finished before an error stay applied.
    ''' </summary>
    Sub recv()
        ' The Try sits inside the Using, so the connection is disposed whether or not the batches
        ' succeed, after the Catch has logged the error.
        Using connectionB As New SqlConnection(localcomp)
            Try
                connectionB.Open()
                Dim commandaccked As SqlCommand = connectionB.CreateCommand
                ' Starts at 300 seconds and is overridden by a numeric entry. Int truncates, so
                ' "120.7" gives 120. SqlCommand treats 0 as no limit and rejects a negative value,
                ' which the Catch below reports.
                commandaccked.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    commandaccked.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                commandaccked.Connection = connectionB
                Dim qrry As String
                qrry = ""


                ' chkupdaterecv controls every UPDATE block in this method. Each UPDATE is
                ' appended ahead of the INSERT for its table, so it only overwrites local rows
                ' that existed before this run, matched to the source by key.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " 
UPDATE costgroup SET
	   fcostgrouparb=fromcostgroup.fcostgrouparb
      ,fcostgroupeng=fromcostgroup.fcostgroupeng
      ,fvis=fromcostgroup.fvis
      ,fnote=fromcostgroup.fnote
      ,dateentry=fromcostgroup.dateentry
      ,fld=fromcostgroup.fld
      From @mdffrom.dbo.costgroup  fromcostgroup	 
	  inner JOIN costgroup ON costgroup.idcostgroup=fromcostgroup.idcostgroup 

"
                End If


                ' IDENTITY_INSERT lets the source idcostgroup values be copied as they are, so
                ' item rows that refer to a group still match it locally. NOT EXISTS means that
                ' running recv again adds no duplicates. SQL Server allows only one table per
                ' session to have IDENTITY_INSERT ON, so each ON is closed by its OFF before the
                ' next table's block.
                qrry = qrry & " 

SET IDENTITY_INSERT costgroup ON;

INSERT INTO costgroup (
    [idcostgroup],
    [fcostgrouparb],
    [fcostgroupeng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromcostgroup.[idcostgroup],
    fromcostgroup.[fcostgrouparb],
    fromcostgroup.[fcostgroupeng],
    fromcostgroup.[fvis],
    fromcostgroup.[fnote],
    fromcostgroup.[dateentry],
    fromcostgroup.[fld]
FROM @mdffrom.dbo.costgroup AS fromcostgroup
WHERE NOT EXISTS (
    SELECT 1
    FROM costgroup AS t
    WHERE t.idcostgroup = fromcostgroup.idcostgroup
);

SET IDENTITY_INSERT costgroup OFF;


"

                ' Cost items are matched on both idcostgroup and idcostitems. The group rows are
                ' appended earlier in the same batch, so parent groups arrive before the items
                ' that refer to them.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " 
UPDATE costitems SET
       fcostitems=fromcostitems.fcostitems
      ,fcostitemseng=fromcostitems.fcostitemseng
      ,fvis=fromcostitems.fvis
      ,fnote=fromcostitems.fnote
      ,dateentry=fromcostitems.dateentry
      ,fld=fromcostitems.fld
      From @mdffrom.dbo.costitems  fromcostitems	 
	  inner JOIN costitems ON costitems.idcostgroup=fromcostitems.idcostgroup AND costitems.idcostitems=fromcostitems.idcostitems
"
                End If

                ' The existence test looks only at idcostitems. Take a source row with idcostitems
                ' 5 under group 1 when local item 5 sits under group 2. The INSERT skips that row,
                ' and the two-key UPDATE join does not match it either, so it is left unchanged.
                qrry = qrry & " 

SET IDENTITY_INSERT costitems ON;

INSERT INTO costitems (
    [idcostgroup],
    [idcostitems],
    [fcostitems],
    [fcostitemseng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromcostitems.[idcostgroup],
    fromcostitems.[idcostitems],
    fromcostitems.[fcostitems],
    fromcostitems.[fcostitemseng],
    fromcostitems.[fvis],
    fromcostitems.[fnote],
    fromcostitems.[dateentry],
    fromcostitems.[fld]
FROM @mdffrom.dbo.costitems AS fromcostitems
WHERE NOT EXISTS (
    SELECT 1
    FROM costitems AS t
    WHERE t.idcostitems = fromcostitems.idcostitems
);

SET IDENTITY_INSERT costitems OFF;








"
                ' Same pattern as cost groups, applied to earngroup and keyed on idearngroup.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " 
	  
UPDATE earngroup SET
	   fearngrouparb=fromearngroup.fearngrouparb
      ,fearngroupeng=fromearngroup.fearngroupeng
      ,fvis=fromearngroup.fvis
      ,fnote=fromearngroup.fnote
      ,dateentry=fromearngroup.dateentry
      ,fld=fromearngroup.fld
      From @mdffrom.dbo.earngroup  fromearngroup	 
	  inner JOIN earngroup ON earngroup.idearngroup=fromearngroup.idearngroup 
"
                End If

                ' Inserts earn groups missing locally, keeping the source idearngroup values
                ' through IDENTITY_INSERT, and appends them before earn items for the same
                ' parent-first order.
                qrry = qrry & " 

SET IDENTITY_INSERT earngroup ON;

INSERT INTO earngroup (
    [idearngroup],
    [fearngrouparb],
    [fearngroupeng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromearngroup.[idearngroup],
    fromearngroup.[fearngrouparb],
    fromearngroup.[fearngroupeng],
    fromearngroup.[fvis],
    fromearngroup.[fnote],
    fromearngroup.[dateentry],
    fromearngroup.[fld]
FROM @mdffrom.dbo.earngroup AS fromearngroup
WHERE NOT EXISTS (
    SELECT 1
    FROM earngroup AS t
    WHERE t.idearngroup = fromearngroup.idearngroup
);

SET IDENTITY_INSERT earngroup OFF;

"

                ' Earn items are matched on the pair idearngroup and idearnitems, like cost items.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " 
	  
UPDATE earnitems SET
       fearnitems=fromearnitems.fearnitems
      ,fearnitemseng=fromearnitems.fearnitemseng
      ,fvis=fromearnitems.fvis
      ,fnote=fromearnitems.fnote
      ,dateentry=fromearnitems.dateentry
      ,fld=fromearnitems.fld
      From @mdffrom.dbo.earnitems  fromearnitems	 
	  inner JOIN earnitems ON earnitems.idearngroup=fromearnitems.idearngroup AND earnitems.idearnitems=fromearnitems.idearnitems
"
                End If

                ' As with cost items, only idearnitems decides whether a row counts as already
                ' present.
                qrry = qrry & " 

SET IDENTITY_INSERT earnitems ON;

INSERT INTO earnitems (
    [idearngroup],
    [idearnitems],
    [fearnitems],
    [fearnitemseng],
    [fvis],
    [fnote],
    [dateentry],
    [fld]
)
SELECT
    fromearnitems.[idearngroup],
    fromearnitems.[idearnitems],
    fromearnitems.[fearnitems],
    fromearnitems.[fearnitemseng],
    fromearnitems.[fvis],
    fromearnitems.[fnote],
    fromearnitems.[dateentry],
    fromearnitems.[fld]
FROM @mdffrom.dbo.earnitems AS fromearnitems
WHERE NOT EXISTS (
    SELECT 1
    FROM earnitems AS t
    WHERE t.idearnitems = fromearnitems.idearnitems
);

SET IDENTITY_INSERT earnitems OFF;

"


                ' When the global flag is set, the IDENTITY_INSERT statements are removed from the
                ' text. The trailing semicolons stay behind as empty statements, which T-SQL
                ' accepts. The match is by exact text, so the strings above must keep this
                ' spelling and single spacing. This step runs after the four identity tables are
                ' appended and before stor and cashstor, which have no such statements.
                If GchkremoveIDENTITY_INSERT Then
                    qrry = qrry.Replace("SET IDENTITY_INSERT costgroup ON", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT costgroup OFF", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT costitems ON", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT costitems OFF", "")

                    qrry = qrry.Replace("SET IDENTITY_INSERT earngroup ON", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT earngroup OFF", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT earnitems ON", "")
                    qrry = qrry.Replace("SET IDENTITY_INSERT earnitems OFF", "")

                End If

                ' Stores are matched on idprogramitems, idbranch and idstor together. The three
                ' key columns are also in the SET list, where they receive the values they were
                ' joined on.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " 
                	  
                UPDATE stor SET
                       idprogramitems=fromstor.idprogramitems
                      ,idbranch=fromstor.idbranch
                      ,idstor=fromstor.idstor
                      ,idcentercost=fromstor.idcentercost
                      ,fstor=fromstor.fstor
                      ,fmalek=fromstor.fmalek
                      ,fvis=fromstor.fvis
                      ,fclosed=fromstor.fclosed
                      ,fnote=fromstor.fnote
                      ,fprinter=fromstor.fprinter
                      ,iduser=fromstor.iduser
                      ,fnew=fromstor.fnew
                      ,fexported=fromstor.fexported
                      ,dateentry     =fromstor.dateentry      
                      From @mdffrom.dbo.stor  fromstor	 
                	  inner JOIN stor ON stor.idprogramitems=fromstor.idprogramitems AND stor.idbranch=fromstor.idbranch AND stor.idstor=fromstor.idstor
                "
                End If

                ' Stores are inserted with no IDENTITY_INSERT. A row counts as present when the
                ' three-column key already exists.
                qrry = qrry & " 
                
                INSERT INTO stor (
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
    [iduser],
    [fnew],
    [fexported],
    [dateentry]
)
SELECT
    fromstor.[idprogramitems],
    fromstor.[idbranch],
    fromstor.[idstor],
    fromstor.[idcentercost],
    fromstor.[fstor],
    fromstor.[fmalek],
    fromstor.[fvis],
    fromstor.[fclosed],
    fromstor.[fnote],
    fromstor.[fprinter],
    fromstor.[iduser],
    fromstor.[fnew],
    fromstor.[fexported],
    fromstor.[dateentry]
FROM @mdffrom.dbo.stor AS fromstor
WHERE NOT EXISTS (
    SELECT 1
    FROM stor AS t
    WHERE t.idprogramitems = fromstor.idprogramitems
      AND t.idbranch = fromstor.idbranch
      AND t.idstor = fromstor.idstor
);
 
                
                
                
                
                
                
                "

                ' Cash stores follow the store pattern, keyed on idprogramitems, idbranch and
                ' idcashstor.
                If chkupdaterecv.Checked Then
                    qrry = qrry & " UPDATE cashstor SET
                       idprogramitems=fromcashstor.idprogramitems
                      ,idbranch=fromcashstor.idbranch
                      ,idcashstor=fromcashstor.idcashstor
                      ,idcentercost=fromcashstor.idcentercost
                      ,fcashstor=fromcashstor.fcashstor
                      ,fvis=fromcashstor.fvis
                      ,fnote=fromcashstor.fnote
                      ,iduser=fromcashstor.iduser
                      ,dateentry=fromcashstor.dateentry
                      From @mdffrom.dbo.cashstor  fromcashstor	 
                	  inner JOIN cashstor ON cashstor.idprogramitems=fromcashstor.idprogramitems AND cashstor.idbranch=fromcashstor.idbranch AND cashstor.idcashstor=fromcashstor.idcashstor
                "
                End If

                ' Inserts cash stores whose three-column key is not yet local. This is the last
                ' statement of the first batch.
                qrry = qrry & " 
INSERT INTO cashstor (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idcentercost],
    [fcashstor],
    [fvis],
    [fnote],
    [iduser],
    [dateentry]
)
SELECT
    fromcashstor.[idprogramitems],
    fromcashstor.[idbranch],
    fromcashstor.[idcashstor],
    fromcashstor.[idcentercost],
    fromcashstor.[fcashstor],
    fromcashstor.[fvis],
    fromcashstor.[fnote],
    fromcashstor.[iduser],
    fromcashstor.[dateentry]
FROM @mdffrom.dbo.cashstor AS fromcashstor
WHERE NOT EXISTS (
    SELECT 1
    FROM cashstor AS c
    WHERE c.idprogramitems = fromcashstor.idprogramitems
      AND c.idbranch = fromcashstor.idbranch
      AND c.idcashstor = fromcashstor.idcashstor
);

                "


                ' Adds the linked server and database prefix. For example, if mdbimportexport is
                ' dbx, then @mdffrom.dbo.costgroup becomes linkedbtnrecv.dbx.dbo.costgroup, a
                ' four-part name resolved through the linked server.
                If qrry <> "" Then
                    qrry = qrry.Replace("@mdffrom", "linkedbtnrecv." & Me.mdbimportexport)

                    ' The values are spliced in as raw text, so Gidprogramitems and Gidbranch must
                    ' already read as valid SQL literals.
                    qrry = qrry.Replace("@idprogramitems", Gidprogramitems)
                    qrry = qrry.Replace("@idbranch", Gidbranch)

                    commandaccked.CommandText = qrry
                    ' Cleared here because the second batch below is built by appending to qrry.
                    ' Without this reset, every first-batch statement would run a second time.
                    qrry = ""
                    ' If this batch throws, control jumps to the Catch, and the accked and
                    ' transfer batch is never built or run.
                    commandaccked.ExecuteNonQuery()
                End If


                ' accked rows are only ever inserted when their three-column key is missing.
                ' Unlike the tables above, they get no UPDATE, even when chkupdaterecv is ticked.
                qrry = qrry & "
INSERT INTO dbo.accked (
   [idprogramitems],
   [idbranch],
   [idaccked],
   [facckedcode],
   [fdate],
   [fld],
   [facckedshort],
   [faccked],
   [facckedmanual],
   [autoked],
   [posted],
   [iduser],
   [dateentry],
   [printedcount],
   [iduserprinted],
   [dateeprinted],
   [deleted],
   [iduserdeleted],
   [datedeleted]
)
SELECT
   f.[idprogramitems],
   f.[idbranch],
   f.[idaccked],
   f.[facckedcode],
   f.[fdate],
   f.[fld],
   f.[facckedshort],
   f.[faccked],
   f.[facckedmanual],
   f.[autoked],
   f.[posted],
   f.[iduser],
   f.[dateentry],
   f.[printedcount],
   f.[iduserprinted],
   f.[dateeprinted],
   f.[deleted],
   f.[iduserdeleted],
   f.[datedeleted]
FROM @mdffrom.dbo.accked AS f
WHERE NOT EXISTS (
    SELECT 1
    FROM dbo.accked AS t
    WHERE t.idprogramitems = f.idprogramitems
      AND t.idbranch = f.idbranch
      AND t.idaccked = f.idaccked
);
	   
    "
                ''start update invo_transstorbranch
                qrry = qrry & "
    DELETE from editedtransstorbranch WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch
    DELETE from transstorbranch FROM transstorbranch 
	  left join invo_transstorbranch on invo_transstorbranch.idprogramitems=transstorbranch.idprogramitems AND invo_transstorbranch.idbranch=transstorbranch.idbranch AND invo_transstorbranch.idno_s=transstorbranch.idno_s
	  WHERE invo_transstorbranch.idprogramitems=@idprogramitems AND invo_transstorbranch.idbranch<>@idbranch
	  DELETE from invo_transstorbranch WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch

	  INSERT INTO invo_transstorbranch (
[idprogramitems]
      ,[idbranch]
      ,[idno_s]
      ,[idcentercost]
      ,[idaccked]
      ,[posted]
      ,[idperson]
      ,[idpersonaccount]
      ,[idmandob]
      ,[fmostalem]
      ,[fno_i]
      ,[fdate]
      ,[fnote]
      ,[idcashstor]
      ,[idcurrancy]
      ,[idcustdy]
      ,[idpersonaccountcustdy]
      ,[idno_recpt]
      ,[famount]
      ,[famountback]
      ,[fprcurrancy]
      ,[fdiscountp]
      ,[fdiscount]
      ,[fdiscountoverp]
      ,[fdiscountover]
      ,[fdelivery]
      ,[fdeliveryp]
      ,[fmoto]
      ,[fmotop]
      ,[fprinted]
      ,[idcurrancyinvo]
      ,[fprcurrancyinvo]
      ,[iduser]
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[idbank]
      ,[famountvisa]
      ,[idcurrancyvisa]
      ,[fprcurrancyvisa]
      ,[fvisa]
      ,[fcoststepsdateclosed]
      ,[runperiod]
      ,[ftaxp]
      ,[ftax]
      ,[fclosed]
      ,[firstked]
) 
      
      SELECT
	 [idprogramitems]
      ,[idbranch]
      ,[idno_s]
      ,[idcentercost]
      ,[idaccked]
      ,[posted]
      ,[idperson]
      ,[idpersonaccount]
      ,[idmandob]
      ,[fmostalem]
      ,[fno_i]
      ,[fdate]
      ,[fnote]
      ,[idcashstor]
      ,[idcurrancy]
      ,[idcustdy]
      ,[idpersonaccountcustdy]
      ,[idno_recpt]
      ,[famount]
      ,[famountback]
      ,[fprcurrancy]
      ,[fdiscountp]
      ,[fdiscount]
      ,[fdiscountoverp]
      ,[fdiscountover]
      ,[fdelivery]
      ,[fdeliveryp]
      ,[fmoto]
      ,[fmotop]
      ,[fprinted]
      ,[idcurrancyinvo]
      ,[fprcurrancyinvo]
      ,[iduser]
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[idbank]
      ,[famountvisa]
      ,[idcurrancyvisa]
      ,[fprcurrancyvisa]
      ,[fvisa]
      ,[fcoststepsdateclosed]
      ,[runperiod]
      ,[ftaxp]
      ,[ftax]
      ,[fclosed]
      ,[firstked]
	 FROM @mdffrom.dbo.invo_transstorbranch frominvo_transstorbranch
	 WHERE idprogramitems=@idprogramitems AND idbranch<>@idbranch
	  
	  INSERT INTO transstorbranch (
[idprogramitems]
      ,[idbranch]
      ,[idtransstorbranch]
      ,[idcentercost]
      ,[idcentercost2]
      ,[idno_s]
      ,[idstor]
      ,[idbranchtrans]
      ,[idstortrans]
      ,[iddet]
      ,[idunit]
      ,[idexpdate]
      ,[fbkg]
      ,[fwight]
      ,[fnumdim]
      ,[fnum]
      ,[fdep]
      ,[fwid]
      ,[fhig]
      ,[fdarb]
      ,[fprnum]
      ,[fquntity]
      ,[fbouns]
      ,[fqtow]
      ,[fpr_items]
      ,[fpr_c]
      ,[fpr_sd]
      ,[fefect]
      ,[fpdis]
      ,[fpotherdis]
      ,[fpr_s]
      ,[fpr_s2]
      ,[fp_mandob]
      ,[fcomation_mandob]
      ,[fpvtax]
      ,[fvtax]
      ,[fprinted]
      ,[fclosed]
      ,[fdatein]
      ,[fdateout]
      ,[fdet]
      ,[iduser]
      ,[fnew]
      ,[fexported]
      ,[dateentry]
      ,[fbkgun1]
      ,[fbkgun2]
      ,[fbkgun3]
      ,[deleted]
      ,[iduserdeleted]
      ,[datedeleted]
      ,[fratpr_c]
      ,[fprward]
      ,[firstked]
      ,[fflow]
      ,[notificationadd]
      ,[notificationedited]
      ,[endperiodidbranch]
      ,[endperiodidbranchtrans]
) 
      
      SELECT
	  fromtransstorbranch.idprogramitems
      ,fromtransstorbranch.idbranch
      ,[idtransstorbranch]
      ,fromtransstorbranch.idcentercost
      ,[idcentercost2]
      ,fromtransstorbranch.idno_s
      ,[idstor]
      ,[idbranchtrans]
      ,[idstortrans]
      ,[iddet]
      ,[idunit]
      ,[idexpdate]
      ,[fbkg]
      ,[fwight]
      ,[fnumdim]
      ,[fnum]
      ,[fdep]
      ,[fwid]
      ,[fhig]
      ,[fdarb]
      ,[fprnum]
      ,[fquntity]
      ,[fbouns]
      ,[fqtow]
      ,[fpr_items]
      ,[fpr_c]
      ,[fpr_sd]
      ,[fefect]
      ,[fpdis]
      ,[fpotherdis]
      ,[fpr_s]
      ,[fpr_s2]
      ,[fp_mandob]
      ,[fcomation_mandob]
      ,[fpvtax]
      ,[fvtax]
      ,fromtransstorbranch.fprinted
      ,fromtransstorbranch.fclosed
      ,[fdatein]
      ,[fdateout]
      ,[fdet]
      ,fromtransstorbranch.iduser
      ,fromtransstorbranch.fnew
      ,fromtransstorbranch.fexported
      ,fromtransstorbranch.dateentry
      ,[fbkgun1]
      ,[fbkgun2]
      ,[fbkgun3]
      ,fromtransstorbranch.deleted
      ,fromtransstorbranch.iduserdeleted
      ,fromtransstorbranch.datedeleted
      ,[fratpr_c]
      ,[fprward]
      ,fromtransstorbranch.firstked
      ,[fflow]
      ,[notificationadd]
      ,[notificationedited]
      ,[endperiodidbranch]
      ,[endperiodidbranchtrans]
      FROM @mdffrom.dbo.transstorbranch fromtransstorbranch
	  left join invo_transstorbranch on invo_transstorbranch.idprogramitems=fromtransstorbranch.idprogramitems AND invo_transstorbranch.idbranch=fromtransstorbranch.idbranch AND invo_transstorbranch.idno_s=fromtransstorbranch.idno_s
	  WHERE invo_transstorbranch.idprogramitems=@idprogramitems AND invo_transstorbranch.idbranch<>@idbranch "
                ''end update invo_transstorbranch

                qrry = qrry.Replace("@mdffrom", "linkedbtnrecv." & Me.mdbimportexport)

                ' The transfer part of this batch is meant to run in a set order. Edited rows and
                ' then lines are deleted before headers, because the line DELETE finds its rows
                ' through a join to the local invo_transstorbranch. Headers are inserted before
                ' lines, because the line INSERT joins source lines to the local headers just
                ' inserted. Columns shared by both tables in that join are qualified with
                ' fromtransstorbranch to avoid ambiguity.
                qrry = qrry.Replace("@idprogramitems", Gidprogramitems)
                ' For example, if Gidbranch is 2, then every idbranch<>@idbranch becomes
                ' idbranch<>2. Transfer data of the current program item is replaced for branches
                ' 1 and 3, while branch 2's own rows are left as they are.
                qrry = qrry.Replace("@idbranch", Gidbranch)

                ' In the DELETE and INSERT of lines, the WHERE tests columns of the left-joined
                ' invo_transstorbranch, so only lines whose header matches locally are deleted or
                ' copied. Source lines with no matching header are skipped.
                commandaccked.CommandText = qrry


                ' This second batch uses the same command and timeout as the first.
                commandaccked.ExecuteNonQuery()
            Catch ex As Exception
                ' The error text is appended to what txtmsgrecv already shows and is not raised
                ' again, so the caller gets no signal that recv failed.
                txtmsgrecv.Text += " sub recv " & ex.Message & " " & ex.Source
            End Try
        End Using
    End Sub

End Class
