''' <summary>Send to head office (btnsend).</summary>
Public Class SendTests
    ''' <summary>
    ''' One send copies branch 3's unsent bank, person, account, invoice and line rows to head
    ''' office. It then marks them at the branch: fexported for bank and sales, fglobal for person
    ''' and persondb.
    ''' </summary>
    <Fact>
    Public Sub SendCopiesRowsToHeadOfficeAndFlagsThem()
        Using h As New Harness()
            ' User 7 is the iduser the harness writes to dataprog. Only the bank and sales menus
            ' are switched on for program item 1.
            Menus(h.Branch, 1, "mnudefbank", "mnusadr")
            ' Bank 3 is already flagged and bank 4 belongs to branch 4. Neither is expected at
            ' head office, and bank 4's flag stays 0.
            Harness.Exec(h.Branch, "insert into bank (idprogramitems, idbranch, idbank, fbank, fphone1, dateentry, fexported) values (1, 3, 1, 'cairo', '0123', '2024-01-02 10:30:00', 0), (1, 3, 2, 'giza', null, null, 0), (1, 3, 3, 'sent', null, null, 1), (1, 4, 4, 'other', null, null, 0)")
            Harness.Exec(h.Branch, "insert into person (idprogramitems, idbranch, idperson, fperson, fpdiscountdb) values (1, 3, 10, 'ali', 2.5), (1, 3, 11, null, null)")
            Harness.Exec(h.Branch, "insert into persondb (idprogramitems, idbranch, idperson, idpersonaccount, fcodepersondb) values (1, 3, 10, 100, 'd10')")
            ' Only invoice 1 has fnew set, so only it is sent and flagged. Invoice 2 stays behind
            ' even though it is unflagged.
            Harness.Exec(h.Branch, "insert into invo_s (idprogramitems, idbranch, idno_s, fdate, famount, fnote, fnew) values (1, 3, 1, '2024-03-04', 150.5, null, 1), (1, 3, 2, '2024-03-05', 9, 'old', 0)")
            Harness.Exec(h.Branch, "insert into sadr (idprogramitems, idbranch, idsadr, idno_s, iddet, fquntity, fdet, fnew) values (1, 3, 1, 1, 50, 2, 'x', 1), (1, 3, 2, 1, 51, 0.5, null, 1), (1, 3, 3, 2, 52, 1, null, 1)")
            Dim f = h.Start()
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            ' Rows prints nulls as empty text and dates as yyyy-MM-dd HH:mm:ss. That is why bank
            ' 2, with no phone or date, reads "2|giza||".
            Assert.Equal({"1|cairo|0123|2024-01-02 10:30:00", "2|giza||"}, Rows(h.HeadOffice, "select idbank, fbank, fphone1, dateentry from bank order by idbank"))
            Assert.Equal({"10|ali|2.5", "11||"}, Rows(h.HeadOffice, "select idperson, fperson, fpdiscountdb from person order by idperson"))
            Assert.Equal({"10|100|d10"}, Rows(h.HeadOffice, "select idperson, idpersonaccount, fcodepersondb from persondb"))
            Assert.Equal({"1|2024-03-04 00:00:00|150.5|"}, Rows(h.HeadOffice, "select idno_s, fdate, famount, fnote from invo_s"))
            Assert.Equal({"1|50|2|x", "2|51|0.5|"}, Rows(h.HeadOffice, "select idsadr, iddet, fquntity, fdet from sadr order by idsadr"))
            Assert.Equal({"1|1", "2|1", "3|1", "4|0"}, Rows(h.Branch, "select idbank, fexported from bank order by idbank"))
            Assert.Equal({"10|1", "11|1"}, Rows(h.Branch, "select idperson, fglobal from person order by idperson"))
            Assert.Equal({"1"}, Rows(h.Branch, "select fglobal from persondb"))
            Assert.Equal({"1|1", "2|0"}, Rows(h.Branch, "select idno_s, fexported from invo_s order by idno_s"))
            Assert.Equal({"1|1", "2|1", "3|0"}, Rows(h.Branch, "select idsadr, fexported from sadr order by idsadr"))
        End Using
    End Sub

    ''' <summary>
    ''' Head office holds branch 3 and branch 4 rows plus edit markers for both. A default send only
    ''' adds the branch's new unsent rows. With optallsend ticked, branch 3's rows at head office
    ''' are replaced by the branch's full set and its markers are removed, while branch 4's are
    ''' kept.
    ''' </summary>
    <Fact>
    Public Sub InsertModeSendsNewRowsAndAllModeReplacesTheBranchRows()
        Using h As New Harness()
            Menus(h.Branch, 1, "mnusadr", "mnucost", "mnukedmulti")
            Harness.Exec(h.HeadOffice, "insert into invo_s (idprogramitems, idbranch, idno_s) values (1, 3, 7), (1, 4, 7)")
            Harness.Exec(h.HeadOffice, "insert into sadr (idprogramitems, idbranch, idsadr, idno_s) values (1, 3, 70, 7), (1, 4, 71, 7)")
            Harness.Exec(h.HeadOffice, "insert into cost (idprogramitems, idbranch, famount) values (1, 3, 99), (1, 4, 98)")
            Harness.Exec(h.HeadOffice, "insert into acckedmulti (idprogramitems, idbranch, idkedmulti) values (1, 3, 9), (1, 4, 9)")
            Harness.Exec(h.HeadOffice, "insert into editedsadr (idprogramitems, idbranch) values (1, 3), (1, 4)")
            Harness.Exec(h.HeadOffice, "insert into editedcost (idprogramitems, idbranch) values (1, 3), (1, 4)")
            Harness.Exec(h.HeadOffice, "insert into editedinvo_s (idprogramitems, idbranch) values (1, 3), (1, 4)")
            ' Invoice 1 is new but already sent, invoice 2 is new and unsent, and invoice 3 is not
            ' new. In insert mode only invoice 2 qualifies.
            Harness.Exec(h.Branch, "insert into invo_s (idprogramitems, idbranch, idno_s, fnew, fexported) values (1, 3, 1, 1, 1), (1, 3, 2, 1, 0), (1, 3, 3, 0, 0)")
            Harness.Exec(h.Branch, "insert into sadr (idprogramitems, idbranch, idsadr, idno_s, fexported) values (1, 3, 1, 1, 1), (1, 3, 2, 2, 0), (1, 3, 3, 3, 0)")
            ' The posted column plays the role of the sent flag for cost and acckedmulti. The
            ' unposted amount 20 and entry 2 are sent, then marked posted.
            Harness.Exec(h.Branch, "insert into cost (idprogramitems, idbranch, famount, posted) values (1, 3, 10, 1), (1, 3, 20, 0)")
            Harness.Exec(h.Branch, "insert into acckedmulti (idprogramitems, idbranch, idkedmulti, posted) values (1, 3, 1, 1), (1, 3, 2, 0)")
            Dim f = h.Start()
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"3|2", "3|7", "4|7"}, Rows(h.HeadOffice, "select idbranch, idno_s from invo_s order by idbranch, idno_s"))
            Assert.Equal({"3|2", "3|70", "4|71"}, Rows(h.HeadOffice, "select idbranch, idsadr from sadr order by idbranch, idsadr"))
            Assert.Equal({"3|20", "3|99", "4|98"}, Rows(h.HeadOffice, "select idbranch, famount from cost order by idbranch, famount"))
            Assert.Equal({"1|1", "2|1", "3|0"}, Rows(h.Branch, "select idno_s, fexported from invo_s order by idno_s"))
            Assert.Equal({"10|1", "20|1"}, Rows(h.Branch, "select famount, posted from cost order by famount"))
            Assert.Equal({"3|2", "3|9", "4|9"}, Rows(h.HeadOffice, "select idbranch, idkedmulti from acckedmulti order by idbranch, idkedmulti"))
            f.optallsend.Checked = True
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"3|1", "3|2", "3|3", "4|7"}, Rows(h.HeadOffice, "select idbranch, idno_s from invo_s order by idbranch, idno_s"))
            Assert.Equal({"3|1", "3|2", "3|3", "4|71"}, Rows(h.HeadOffice, "select idbranch, idsadr from sadr order by idbranch, idsadr"))
            Assert.Equal({"3|10", "3|20", "4|98"}, Rows(h.HeadOffice, "select idbranch, famount from cost order by idbranch, famount"))
            Assert.Equal({"3|1", "3|2", "4|9"}, Rows(h.HeadOffice, "select idbranch, idkedmulti from acckedmulti order by idbranch, idkedmulti"))
            ' Each edit table keeps only its branch 4 marker. Branch 3's markers are deleted in
            ' all three tables.
            Assert.Equal({"4", "4", "4"}, Rows(h.HeadOffice, "select idbranch from editedsadr union all select idbranch from editedcost union all select idbranch from editedinvo_s"))
            Assert.Equal({"1|1", "2|1", "3|1"}, Rows(h.Branch, "select idno_s, fexported from invo_s order by idno_s"))
            Assert.Equal({"1", "1", "1"}, Rows(h.Branch, "select fexported from sadr"))
        End Using
    End Sub

    ''' <summary>
    ''' Bank 1 exists at head office too, so the send fails on a duplicate key. The test then checks
    ''' what arrived before the failure and what waits for the next send.
    ''' </summary>
    <Fact>
    Public Sub LinesAndAccountsWaitWhileAStepFails()
        Using h As New Harness()
            Menus(h.Branch, 1, "mnudefbank", "mnusadr")
            Harness.Exec(h.HeadOffice, "insert into bank (idprogramitems, idbranch, idbank, fbank) values (1, 3, 1, 'there')")
            Harness.Exec(h.Branch, "insert into bank (idprogramitems, idbranch, idbank, fbank) values (1, 3, 1, 'here')")
            Harness.Exec(h.Branch, "insert into person (idprogramitems, idbranch, idperson) values (1, 3, 10)")
            Harness.Exec(h.Branch, "insert into persondb (idprogramitems, idbranch, idperson) values (1, 3, 10)")
            Harness.Exec(h.Branch, "insert into personcr (idprogramitems, idbranch, idperson) values (1, 3, 10)")
            Harness.Exec(h.Branch, "insert into invo_s (idprogramitems, idbranch, idno_s, fnew) values (1, 3, 1, 1)")
            Harness.Exec(h.Branch, "insert into sadr (idprogramitems, idbranch, idsadr, idno_s) values (1, 3, 1, 1)")
            Dim f = h.Start()
            f.btnsend.PerformClick()
            Assert.Contains("duplicate key", f.txtmsgsend.Text)
            ' After the clash, head office has person 10 and the invoice header but no accounts
            ' and no lines. At the branch only the invoice is flagged.
            Assert.Equal({"10|0|0|1"}, Rows(h.HeadOffice, "select (select idperson from person), (select count(*) from persondb), (select count(*) from personcr), (select count(*) from invo_s)"))
            Assert.Empty(Rows(h.HeadOffice, "select * from sadr"))
            Assert.Equal({"0|1|0"}, Rows(h.Branch, "select (select fexported from bank), (select fexported from invo_s), (select fexported from sadr)"))
            ' Once the clashing bank is removed, the next send ends without error. The waiting
            ' bank, accounts and line arrive and are marked at the branch.
            Harness.Exec(h.HeadOffice, "delete from bank")
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"here|1|1|1"}, Rows(h.HeadOffice, "select (select fbank from bank), (select count(*) from persondb), (select count(*) from personcr), (select count(*) from sadr)"))
            Assert.Equal({"1|1|1"}, Rows(h.Branch, "select (select fexported from bank), (select fglobal from persondb), (select fexported from sadr)"))
            ' The test expects a negative value in the timeout box to end the send with error text
            ' naming sub send.
            f.txttimeoutsendrecv.Text = "-5"
            f.btnsend.PerformClick()
            Assert.Contains(" sub send ", f.txtmsgsend.Text)
        End Using
    End Sub

    ''' <summary>
    ''' With program item 5, the send is expected to carry only item 5's person and its sales. Bank,
    ''' persondb, cost and receipt rows stay behind even though their menus are on, and item 1's
    ''' person stays behind too.
    ''' </summary>
    <Fact>
    Public Sub ProgramItemFiveSendsPersonsAndSalesOnly()
        Using h As New Harness(idprogramitems:=5)
            Menus(h.Branch, 5, "mnudefbank", "mnusadr", "mnucost")
            Harness.Exec(h.Branch, "insert into bank (idprogramitems, idbranch, idbank) values (5, 3, 1)")
            Harness.Exec(h.Branch, "insert into person (idprogramitems, idbranch, idperson, fperson) values (5, 3, 10, 'ali'), (1, 3, 11, 'item one')")
            Harness.Exec(h.Branch, "insert into persondb (idprogramitems, idbranch, idperson) values (5, 3, 10)")
            Harness.Exec(h.Branch, "insert into invo_s (idprogramitems, idbranch, idno_s, fnew) values (5, 3, 1, 1)")
            Harness.Exec(h.Branch, "insert into sadr (idprogramitems, idbranch, idsadr, idno_s, fquntity) values (5, 3, 1, 1, 4)")
            Harness.Exec(h.Branch, "insert into cost (idprogramitems, idbranch, famount) values (5, 3, 10)")
            Harness.Exec(h.Branch, "insert into no_recptin (idprogramitems, idbranch, idcashstor, idno_recpt) values (5, 3, 1, 1)")
            Dim f = h.Start()
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"5|10|ali"}, Rows(h.HeadOffice, "select idprogramitems, idperson, fperson from person"))
            Assert.Equal({"5|1|1|4"}, Rows(h.HeadOffice, "select invo_s.idprogramitems, invo_s.idno_s, idsadr, fquntity from invo_s join sadr on sadr.idno_s = invo_s.idno_s"))
            Assert.Equal({"0|0|0|0"}, Rows(h.HeadOffice, "select (select count(*) from bank), (select count(*) from persondb), (select count(*) from cost), (select count(*) from no_recptin)"))
        End Using
    End Sub

    ''' <summary>
    ''' Every branch row here is already flagged. With both boxes clear, existing head office rows
    ''' keep 'old' and only rows missing there are added. Ticking chkupdatesend and
    ''' chksenddatebranch lets the second send overwrite names and copy branch 3's period dates.
    ''' </summary>
    <Fact>
    Public Sub SendUpdatesAndInsertsThroughTheLinkedServer()
        Using h As New Harness()
            Menus(h.Branch, 1, "mnudefbank", "mnudefstor", "mnudefcashstor", "mnudefgroupperson", "mnukindperson")
            Harness.Exec(h.Branch, "insert into bank (idprogramitems, idbranch, idbank, fbank, fexported) values (1, 3, 1, 'new bank', 1)")
            Harness.Exec(h.Branch, "insert into stor (idprogramitems, idbranch, idstor, fstor, fexported) values (1, 3, 1, 'new stor', 1), (1, 3, 2, 'second', 1)")
            Harness.Exec(h.Branch, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor, fexported) values (1, 3, 8, 'new cash', 1)")
            Harness.Exec(h.Branch, "insert into groupperson (idprogramitems, idbranch, idgroupperson, fgroupperson, fexported) values (1, 3, 5, 'group', 1)")
            Harness.Exec(h.Branch, "insert into kindperson (idprogramitems, idbranch, idkindperson, fkindperson, fexported) values (1, 3, 6, 'new kind', 1)")
            Harness.Exec(h.Branch, "insert into person (idprogramitems, idbranch, idperson, fperson, fglobal) values (1, 3, 10, 'new ali', 1)")
            Harness.Exec(h.Branch, "insert into branch (id, idprogramitems, idbranch, fdatefrom, fdateto) values (1, 1, 3, '2024-01-01', '2024-12-31'), (2, 1, 4, '2030-01-01', null)")
            Harness.Exec(h.Branch, "insert into no_recptin (idprogramitems, idbranch, idcashstor, idno_recpt, fprinted) values (1, 3, 8, 100, 1), (1, 3, 8, 101, null)")
            Harness.Exec(h.Branch, "insert into no_recptout (idprogramitems, idbranch, idcashstor, idno_recpt) values (1, 3, 8, 200)")
            Harness.Exec(h.HeadOffice, "insert into bank (idprogramitems, idbranch, idbank, fbank) values (1, 3, 1, 'old')")
            Harness.Exec(h.HeadOffice, "insert into stor (idprogramitems, idbranch, idstor, fstor) values (1, 3, 1, 'old')")
            Harness.Exec(h.HeadOffice, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor) values (1, 3, 8, 'old')")
            Harness.Exec(h.HeadOffice, "insert into kindperson (idprogramitems, idbranch, idkindperson, fkindperson) values (1, 3, 6, 'old')")
            Harness.Exec(h.HeadOffice, "insert into person (idprogramitems, idbranch, idperson, fperson) values (1, 3, 10, 'old')")
            Harness.Exec(h.HeadOffice, "insert into branch (id, idprogramitems, idbranch) values (1, 1, 3), (2, 1, 4)")
            Harness.Exec(h.HeadOffice, "insert into no_recptin (idprogramitems, idbranch, idcashstor, idno_recpt, fprinted) values (1, 3, 8, 100, 0)")
            Dim f = h.Start()
            ' One row holds one name per table, and the store names are joined in idstor order. So
            ' "old,second" means store 1 was kept and store 2 was added.
            Dim names = "select (select fbank from bank), (select fcashstor from cashstor), (select fkindperson from kindperson), (select fperson from person), (select group_concat(fstor) from (select fstor from stor order by idstor)), (select group_concat(fgroupperson) from groupperson)"
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"old|old|old|old|old,second|group"}, Rows(h.HeadOffice, names))
            ' Receipt 100 keeps head office's fprinted 0, and receipt 101 is added with its null
            ' flag.
            Assert.Equal({"3|8|100|0", "3|8|101|"}, Rows(h.HeadOffice, "select idbranch, idcashstor, idno_recpt, fprinted from no_recptin order by idno_recpt"))
            Assert.Equal({"200"}, Rows(h.HeadOffice, "select idno_recpt from no_recptout"))
            Assert.Equal({"|", "|"}, Rows(h.HeadOffice, "select fdatefrom, fdateto from branch order by id"))
            f.chkupdatesend.Checked = True
            f.chksenddatebranch.Checked = True
            f.btnsend.PerformClick()
            Assert.Equal(f.btnsend.Text, f.txtmsgsend.Text)
            Assert.Equal({"new bank|new cash|new kind|new ali|new stor,second|group"}, Rows(h.HeadOffice, names))
            ' Only branch 3's own row gets its dates. Branch 4's row stays empty at head office
            ' even though the branch holds a date for it.
            Assert.Equal({"2024-01-01 00:00:00|2024-12-31 00:00:00", "|"}, Rows(h.HeadOffice, "select fdatefrom, fdateto from branch order by id"))
        End Using
    End Sub

    ''' <summary>Turns the user's menu flags on for a program item.</summary>
    Private Shared Sub Menus(db As String, item As Integer, ParamArray names() As String)
        ' Builds one multi-row insert with a (7, item, name, 1) tuple per menu name. 7 matches the
        ' iduser the harness writes to dataprog.
        Harness.Exec(db, "insert into secmnu (iduser, idprogramitems, mnuname, mnuvis) values " & String.Join(", ", names.Select(Function(n) "(7, " & item & ", '" & n & "', 1)")))
    End Sub

    ''' <summary>A query's rows, each as its values joined with |.</summary>
    Private Shared Function Rows(db As String, sql As String) As String()
        ' Booleans become 1 or 0 and dates become yyyy-MM-dd HH:mm:ss. DBNull goes through
        ' Convert.ToString, which gives empty text, so a null shows as nothing between bars.
        Return Harness.Query(db, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))).ToArray()
    End Function
End Class
