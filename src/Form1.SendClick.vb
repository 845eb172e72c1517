' Copies a fixed set of database tables in bulk through BulkCopysend when the send button is
' clicked. The click handler first checks two shared flags, then clears a cache and the status
' box, and then issues a long, ordered series of copies. Each copy names a table, its column list,
' flag columns, an optional join and an optional key. Master data goes before the rows that refer
' to it, and each invoice header goes before its line table. The status box carries state between
' steps: any text written into it holds back the line-table copies that follow, and an empty box
' at the end is replaced by the button caption.
Imports System.Data.SqlClient


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each step is a BulkCopysend call taking, in order: the table the rows hang off (the copied
    ''' table itself when there is no parent), the table being copied, a comma-separated column
    ''' list, a flag column, an optional second flag column, an optional join clause and an optional
    ''' key column. Which tables go depends on Gidprogramitems and on the mnu* Boolean flags.
    ''' txtmsgsend is both the text the user sees at the end and the signal that later dependent
    ''' steps read.
    ''' </summary>
    Private Sub btnsend_Click(sender As Object, e As EventArgs) Handles btnsend.Click
        ' When GchkremoveIDENTITY_INSERT is False, nothing is copied. The status box gets a fixed
        ' text and the handler returns before it touches the cache, the connection flag or any
        ' table.
        If Not GchkremoveIDENTITY_INSERT Then
            ' This status text is the only feedback for this case; no dialog is shown and no
            ' exception is raised here.
            txtmsgsend.Text = "استخدم قاعدة البيانات الفرع وضع منفصل"
            Exit Sub
        End If
        ' mlinckok is shared form state that is checked before any copy. When it is False, one
        ' attempt is made through linkedtoserver, which is passed the button's name as a string.
        If mlinckok = False Then
            linkedtoserver("btnsend")
            ' mlinckok is read a second time because linkedtoserver may have set it; the failure
            ' text is written only if it is still False after that attempt.
            If mlinckok = False Then
                txtmsgsend.Text = "خطأ فى الاتصال بالسيرفر"
            End If
            ' The handler returns whether or not the retry succeeded. A click that first has to
            ' establish the link therefore copies nothing, and a second click performs the
            ' transfer.
            Exit Sub
        End If
        ' clearcachmem runs once per click, and only after both the mode check and the link check
        ' have passed, so a rejected click leaves the cache as it was.
        clearcachmem()
        ' Emptying the status box here is required for the steps below. Every line-table copy runs
        ' only while this text is still empty, and the final step replaces an empty text with the
        ' button caption. A stale message left from an earlier click would hold back those copies
        ' and would also become the final message.
        txtmsgsend.Text = ""
        ' Program type 5 takes a short path. From the master data, only the person table is
        ' copied. The invo_s and invo_return_s blocks after this If still run, and the jump at the
        ' type-5 check below then skips everything else.
        If Gidprogramitems = 5 Then
            ' person is passed as both the parent and the copied table, with fglobal as flag
            ' column, no second flag, no join and idperson as key. The column list is a single
            ' multi-line literal, so line breaks and indentation sit between the names.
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

            ' In this branch each master table has its own menu flag, and a False flag simply
            ' skips that table. bank, stor, cashstor and groupperson use fexported as flag column
            ' and their own id column as key. None of them has a parent or a join.
            If mnudefbank Then
                ' bank leads the master data. Its list includes fvisa and fvis but not fexported,
                ' although fexported is named as its flag column argument.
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

            ' stor is copied with its own id as key. Its list carries fnew and fexported alongside
            ' fclosed and fprinter.
            If mnudefstor Then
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

            ' cashstor follows the same pattern with idcashstor as key. Its list is short and ends
            ' at dateentry.
            If mnudefcashstor Then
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
            ' groupperson is sent before person, whose column list carries idgroupperson.
            If mnudefgroupperson Then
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
            ' kindperson is also sent ahead of person, which carries idkindperson. Like the others
            ' it names fexported as flag column, although its list has no fexported column.
            If mnukindperson Then
                BulkCopysend("kindperson", "kindperson", "idprogramitems
      ,idbranch
      ,idkindperson
      ,fkindperson
      ,dateentry
      ,fvis", "fexported", "", "", "idkindperson")
            End If


            ' person is copied unconditionally in this branch, with exactly the same arguments as
            ' the type-5 call, including fglobal rather than fexported as flag column. It comes
            ' before persondb and personcr, whose copies join back to it.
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


            ' The two account tables are copied only if nothing has written to the status box
            ' since it was cleared. Any text left by the master or person copies holds both of
            ' them back.
            If txtmsgsend.Text = "" Then
                ' persondb rows are read through a LEFT JOIN to person on idperson, idprogramitems
                ' and idbranch, so person is named as the parent and idperson as key. Every column
                ' carries the persondb. prefix because both tables have columns such as idperson
                ' and fglobal, which would otherwise be ambiguous in the joined query.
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
                ' personcr has the same shape as persondb and joins person on the same three
                ' columns. It is issued even if the persondb copy wrote to the status box, because
                ' a single emptiness check covers both calls.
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

            ' send runs only in the non-type-5 branch, after the masters and persons and before
            ' any transaction table. It takes no arguments, so anything it uses must come from
            ' form or shared state.
            send()




        End If


        ' This block sits outside the Gidprogramitems If/Else, so invo_s is sent in type 5 as well
        ' whenever mnusadr is set.
        If mnusadr Then
            ' Invoice headers pass fexported and fnew as the two flag columns, no join and idno_s
            ' as key. The same argument shape is used for every invo_* header below and for
            ' restinvo. This list is the longest header list and ends with idno_suser and
            ' fprintedorder.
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

            ' Lines are sent only if the status box is still empty at this point. Any text written
            ' by the header copy, or by an earlier step, holds back the sadr rows.
            If txtmsgsend.Text = "" Then
                ' sadr is copied with invo_s as parent. The LEFT JOIN ties each line to its header
                ' on idprogramitems, idbranch and idno_s, and idno_s is passed as key although
                ' sadr has its own idsadr column.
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


        ' Like the invo_s block, this block runs for type 5 too, because the type-5 jump comes
        ' only after it.
        If mnureturn_s Then
            ' The header list matches the invo_s list in content but stops at idno_suser, without
            ' fprintedorder. The flag and key arguments are the same as for invo_s.
            BulkCopysend("invo_return_s", "invo_return_s",
                         "idprogramitems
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

            ' The same emptiness gate applies. Text written by the invo_return_s copy, or left
            ' over from the invo_s steps above it, holds back these lines.
            If txtmsgsend.Text = "" Then
                ' return_s joins invo_return_s on idprogramitems, idbranch and idno_s. Compared
                ' with sadr, its list has no fquntityprintedsarf column.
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

        ' For type 5 the transfer ends here. The jump goes straight to the final status update, so
        ' none of the flags tested below have any effect in that mode.
        If Gidprogramitems = 5 Then
            GoTo lastsend
        End If
        ' invo_gard uses the shorter header list that ends at firstked. It has none of the
        ' transdate through idno_suser columns sent for invo_s, and it names fcoststepsdateclosed
        ' before fvisa.
        If mnuinputgard Then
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
            ' These lines are held back if any step so far has written to the status box, not only
            ' the invo_gard copy.
            If txtmsgsend.Text = "" Then
                ' gard rows join invo_gard on the usual three columns and take idno_s as key.
                ' Their column list mirrors return_s, with idgard as the row id.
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


        ' This block and the two after it copy single tables with no line table. Each passes
        ' posted as flag column, an empty second flag, no join and no key column.
        If mnufirstkedperson Then
            ' dbcr is enabled by mnufirstkedperson. Its rows carry idperson, idpersonaccount and
            ' fdbcr together with an amount and a currency rate.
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
        ' cashstorrased is enabled by mnufirstkedcashstor and uses the same posted-flag, no-key
        ' shape as dbcr.
        If mnufirstkedcashstor Then

            ' The list pairs idcashstor with a currency, a rate, a date and an amount.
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
        ' bankrased has the same shape as cashstorrased, with idbank in place of idcashstor.
        If mnufirstkedbank Then


            ' The column literal ends with a line break and spaces after dateentry, as it also
            ' does for banktrans and branchbank_s, so trailing whitespace reaches BulkCopysend.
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


        ' invo_w returns to the invoice pattern: the header first with fexported and fnew flags,
        ' then its lines behind the status check.
        If mnuward Then
            ' The header list ends at firstked, like invo_gard, but names fvisa before
            ' fcoststepsdateclosed.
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
            ' The ward lines go only while the status box is empty.
            If txtmsgsend.Text = "" Then
                ' ward joins invo_w on the three shared key columns. Its list is the widest line
                ' list here: it adds fquntityprintedsarf and ends with fquntitybefdis and
                ' fpdisquntity.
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


        ' invo_sarf_w and its lines are enabled together by mnusarf_w.
        If mnusarf_w Then
            ' This header list is the invo_w list plus a trailing famana column.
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
            ' The same gate applies: any status text written so far holds back these lines.
            If txtmsgsend.Text = "" Then
                ' sarf_w joins invo_sarf_w on idprogramitems, idbranch and idno_s, with idsarf_w
                ' as the row id and idno_s as key.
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


        ' invo_sarf_s mirrors the invo_sarf_w pair under its own flag.
        If mnusarf_s Then
            ' This header also ends with famana, but names fmoto and fmotop before fprcurrancy
            ' rather than after fdeliveryp.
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
            ' The lines are held back if the status box holds any text at this point.
            If txtmsgsend.Text = "" Then
                ' sarf_s joins invo_sarf_s on the usual three columns. Its list has the same
                ' fields as sarf_w.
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
        ' Store transfers are enabled by mnutransstor, with the header copied first and the lines
        ' copied second.
        If mnutransstor Then


            ' This header list is the shorter invoice list plus a final ftranssanftosanf column.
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
            ' As with the other line tables, the lines are copied only while the status box is
            ' empty.
            If txtmsgsend.Text = "" Then

                ' trans rows join invo_trans on the three key columns. Beyond the usual line
                ' fields, they carry a second cost centre (idcentercost2), a target store
                ' (idstortrans), iddettrans and fquntitytrans.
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


        ' Return headers and lines are enabled by mnureturn_w.
        If mnureturn_w Then
            ' This list places iduser before idcurrancyinvo and fprcurrancyinvo, an order that
            ' differs from the other headers. The content matches the invo_w header.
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
            ' The return_w lines depend on the status box still being empty.
            If txtmsgsend.Text = "" Then
                ' return_w joins invo_return_w on the three shared columns, with idreturn_w as the
                ' row id and idno_s as key.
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


        ' The restaurant block copies three tables: the restinvo header, its restsadr lines when
        ' the status box is empty, and restcostsdad in any case.
        If mnuresturant Then

            ' restinvo carries shift and table columns (idcloseshift, idfloor, idtable,
            ' idtakeaway) in addition to the invoice fields, and uses the same
            ' fexported/fnew/idno_s arguments as the other headers.
            BulkCopysend("restinvo", "restinvo",
              "idprogramitems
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
            ' The restsadr lines are held back by any text in the status box, while the
            ' restcostsdad copy after this If is not.
            If txtmsgsend.Text = "" Then
                ' The join adds idcloseshift as a fourth condition beyond idno_s, idprogramitems
                ' and idbranch, so lines match headers within the same shift. Its list has no
                ' fpr_c, fnumdim or fdarb columns but adds the restshow ids.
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

            ' restcostsdad runs whenever mnuresturant is set, whatever the status box holds. It
            ' passes fexported as flag but, unlike the headers, no second flag and no key column.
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

        ' Either of two flags enables cost. Because they share one If, the table is copied once
        ' even when both flags are set.
        If mnucost Or mnucostbranch Then


            ' cost takes the posted flag, no join and no key. Its list includes idbranchtrans and
            ' the endperiod branch columns.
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
        ' earn mirrors cost under mnuearn or mnuearnbranch, with idearnitems in place of
        ' idcostitems.
        If mnuearn Or mnuearnbranch Then


            ' The arguments and column order are the same as for cost apart from that one column.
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
        ' sdad_s is a single-table copy with posted as flag and no key.
        If mnusdad_s Then


            ' Compared with sdad_w, this list ends with idmandob and fp_mandob.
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
        ' sdad_w uses the same shape without the two trailing mandob columns.
        If mnusdad_w Then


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
        ' dis_s and dis_w have identical column lists and arguments under separate flags.
        If mnudis_s Then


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
        ' dis_w is copied only when its own flag is set, independently of dis_s.
        If mnudis_w Then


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
        ' branchbank_w is enabled by mnutransfrombranch. Both branch bank tables carry
        ' idbranchtrans, idbanktrans and the two endperiod branch columns.
        If mnutransfrombranch Then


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


        ' branchbank_s is enabled by mnutranstobranch. Its literal ends with a line break after
        ' the last column name.
        If mnutranstobranch Then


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
        ' Four separate flags share the single bankinout table, so it is copied once if any one of
        ' them is set.
        If mnuinbank Or mnuoutbank Or mnutransfromcashstortrans Or mnutranstocashstortrans Then


            ' The literal starts with trailing spaces after the opening quote. The list mixes
            ' bank, cash-store, person, cost-item and earn-item columns, matching the four flags
            ' that lead here.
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
        ' banktrans holds paired columns (idbank/idbank2, idcurrancy/idcurrancy2,
        ' fprcurrancy/fprcurrancy2, famount/famount2), one of each for both sides of a row.
        If mnubanktrans Then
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


        ' cashstortrans follows the same paired layout with cash stores, and also carries
        ' idcloseshift and fclosed.
        If mnucashstortrans Then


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
        ' The branch sdad tables share one column list and are copied under separate flags.
        If mnusdad_wbranch Then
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
        ' branchsdad_s has the same posted-flag, no-key arguments as branchsdad_w.
        If mnusdad_sbranch Then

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
        ' acckedmulti is the only posted-flag table given a key column, idkedmulti. The other
        ' single-table copies pass an empty key.
        If mnukedmulti Then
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

' This label is reached in two ways: by falling through after the last block, or by the type-5
' jump that skips all blocks after the invo_return_s block.
lastsend:
        ' If no step wrote to the status box, the button caption is shown as the outcome.
        ' Otherwise, the last text written during the run stays as the final message.
        If txtmsgsend.Text = "" Then
            txtmsgsend.Text = btnsend.Text
        End If
    End Sub

End Class
