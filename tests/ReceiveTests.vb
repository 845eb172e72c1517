''' <summary>Receive from head office (btnrecv).</summary>
Public Class ReceiveTests
    ''' <summary>
    ''' Head office gets one chain of ids from kind down to extracode, some of them with null
    ''' columns. One receive must copy every row as it stands. AddFlagColumns is not called, so the
    ''' closing fexported3 check can only pass if the receive itself gives the head office tables
    ''' that column and sets it.
    ''' </summary>
    <Fact>
    Public Sub ReceiveBringsHeadOfficeCatalogueAndFlagsIt()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            ' Kind 200 carries a date and kind 201 a null fvis, so both a datetime and a null bit
            ' are checked on the way across.
            Harness.Exec(ho, "insert into kind (idkind, fkind, fvis, dateentry) values (1, 'fixed', 1, null), (61, 'f61', 1, null), (200, 'k200', 1, '2024-05-06 07:08:09'), (201, 'k201', null, null)")
            Harness.Exec(ho, "insert into main (idname, idkind, fname) values (10, 200, 'm10'), (11, 201, null)")
            Harness.Exec(ho, "insert into maincolor (idcolor, idname, fcolor) values (20, 10, 'c20'), (21, 11, 'c21')")
            Harness.Exec(ho, "insert into mainsize (idsize, idcolor, fsize) values (30, 20, 's30'), (31, 21, 's31')")
            Harness.Exec(ho, "insert into mainfarz (idfarz, idsize, ffarz) values (40, 30, 'f40'), (41, 31, 'f41')")
            Harness.Exec(ho, "insert into maindet (iddet, idfarz, fmodel, ftaxp) values (50, 40, 'd50', 14), (51, 41, null, null)")
            Harness.Exec(ho, "insert into mainunits (id, iddet, idunit, fcodeunit, fpr_s) values (60, 50, 1, 'u60', 9.5), (61, 51, 2, 'u61', null)")
            Harness.Exec(ho, "insert into extracode (id, iddet, idunit, idextracode, fcodeunit) values (70, 50, 1, 1, 'x70'), (71, 51, 2, 2, 'x71')")
            ' The branch already holds kinds 1 and 61 under other names. The expected kinds below
            ' show them overwritten with head office's names, not kept or duplicated.
            Harness.Exec(h.Branch, "insert into kind (idkind, fkind) values (1, 'old'), (61, 'old61')")
            Dim f = h.Start()
            f.btnrecv.PerformClick()
            ' When a receive ends without error, the message box shows the button's own caption.
            ' The failing cases in these tests expect error text there instead.
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Dim b = h.Branch
            ' Cells prints booleans as True and dates in invariant culture. So 2024-05-06 07:08:09
            ' reads 05/06/2024 07:08:09, and a null bit or date reads null.
            Assert.Equal("1 fixed True null;61 f61 True null;200 k200 True 05/06/2024 07:08:09;201 k201 null null", Cells(b, "select idkind, fkind, fvis, dateentry from kind order by idkind"))
            Assert.Equal("10 200 m10;11 201 null", Cells(b, "select idname, idkind, fname from main order by idname"))
            Assert.Equal("20 10 c20;21 11 c21", Cells(b, "select idcolor, idname, fcolor from maincolor order by idcolor"))
            Assert.Equal("30 20 s30;31 21 s31", Cells(b, "select idsize, idcolor, fsize from mainsize order by idsize"))
            Assert.Equal("40 30 f40;41 31 f41", Cells(b, "select idfarz, idsize, ffarz from mainfarz order by idfarz"))
            Assert.Equal("50 40 d50 14;51 41 null null", Cells(b, "select iddet, idfarz, fmodel, ftaxp from maindet order by iddet"))
            Assert.Equal("60 50 u60 9.5;61 51 u61 null", Cells(b, "select id, iddet, fcodeunit, fpr_s from mainunits order by id"))
            Assert.Equal("70 50 x70;71 51 x71", Cells(b, "select id, iddet, fcodeunit from extracode order by id"))
            ' After the receive, no row in any of the eight head office tables may have fexported3
            ' null or 0, so each count must be "0".
            For Each t In {"kind", "main", "maincolor", "mainsize", "mainfarz", "maindet", "mainunits", "extracode"}
                Assert.Equal("0", Cells(ho, "select count(*) from " & t & " where fexported3 is null or fexported3 = 0"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The flag columns are added first so that some head office rows can already be marked as
    ''' sent. Only unmarked rows may reach the branch, and a second receive must bring just the row
    ''' added between the two.
    ''' </summary>
    <Fact>
    Public Sub OnlyUnflaggedRowsComeAndNothingComesTwice()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            AddFlagColumns(ho)
            ' Kind 200 is flagged 1, kind 300 null and kind 301 zero. Only 300 and 301 are
            ' expected at the branch, so both null and 0 count as not yet received.
            Harness.Exec(ho, "insert into kind (idkind, fkind, fexported3) values (200, 'k200', 1), (300, 'k300', null), (301, 'k301', 0)")
            Harness.Exec(ho, "insert into main (idname, idkind, fname, fexported3) values (10, 200, 'm10', 1), (11, 300, 'm11', null)")
            Dim f = h.Start()
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Assert.Equal("300 k300;301 k301", Cells(h.Branch, "select idkind, fkind from kind order by idkind"))
            Assert.Equal("11 m11", Cells(h.Branch, "select idname, fname from main"))
            ' Kind 302 is inserted after the first receive with its flag left null. The second
            ' receive must add only it, and not bring 300 or 301 again.
            Harness.Exec(ho, "insert into kind (idkind, fkind) values (302, 'k302')")
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Assert.Equal("300;301;302", Cells(h.Branch, "select idkind from kind order by idkind"))
            ' At the end all four kinds are flagged at head office, including 200, which was
            ' flagged before any receive ran.
            Assert.Equal("200 True;300 True;301 True;302 True", Cells(ho, "select idkind, fexported3 from kind order by idkind"))
        End Using
    End Sub

    ''' <summary>
    ''' A key clash must not lose rows. The receive flags what the branch already has and stops, and
    ''' later receives bring the rest one step at a time.
    ''' </summary>
    <Fact>
    Public Sub DuplicateKeyFlagsWhatTheBranchHasAndTheNextReceiveBringsTheRest()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            AddFlagColumns(ho)
            ' Main 10 exists on both sides, so inserting it at the branch clashes. Maincolor 20
            ' belongs to main 11, which the failed receive never reaches.
            Harness.Exec(ho, "insert into main (idname, fname) values (10, 'm10'), (11, 'm11')")
            Harness.Exec(ho, "insert into maincolor (idcolor, idname, fcolor) values (20, 11, 'c20')")
            ' Extracode 70 is already flagged and 71 is not. The branch already holds its own 71
            ' and an unrelated 90.
            Harness.Exec(ho, "insert into extracode (id, iddet, fcodeunit, fexported3) values (70, 50, 'x70', 1), (71, 51, 'x71', null)")
            Harness.Exec(h.Branch, "insert into main (idname, fname) values (10, 'old10')")
            Harness.Exec(h.Branch, "insert into extracode (id, iddet, fcodeunit) values (71, 1, 'old71'), (90, 1, 'x90')")
            Dim f = h.Start()
            ' main 10 clashes: syncreceivedrows flags it at head office, and the receive stops
            ' before maincolor.
            f.btnrecv.PerformClick()
            ' The clash's error text replaces the button caption in the message box.
            Assert.Contains("duplicate key", f.txtmsgrecv.Text)
            ' Main 10 becomes flagged at head office even though the branch keeps its own 'old10'.
            ' Main 11 stays null, so the next receive still fetches it.
            Assert.Equal("10 True;11 null", Cells(ho, "select idname, fexported3 from main order by idname"))
            Assert.Equal("10 old10", Cells(h.Branch, "select idname, fname from main"))
            ' Maincolor is still empty, so nothing after main was received once main failed.
            Assert.Equal("0", Cells(h.Branch, "select count(*) from maincolor"))
            ' Now main 11 and maincolor come; extracode 71 clashes: syncreceivedrows rebuilds
            ' the branch's extracode from the rows flagged at head office.
            f.btnrecv.PerformClick()
            ' This time main 11 and maincolor 20 arrive, and the clash moves on to extracode 71.
            Assert.Contains("duplicate key", f.txtmsgrecv.Text)
            Assert.Equal("10 old10;11 m11", Cells(h.Branch, "select idname, fname from main order by idname"))
            Assert.Equal("20", Cells(h.Branch, "select idcolor from maincolor"))
            ' The branch's extracode now holds only head office's row 70, which was the only one
            ' flagged there. Both the branch's own 71 and 90 are gone.
            Assert.Equal("70 50 x70", Cells(h.Branch, "select id, iddet, fcodeunit from extracode"))
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            ' Extracode 71 was still unflagged at head office, so the third receive brings it and
            ' ends without error.
            Assert.Equal("70 x70;71 x71", Cells(h.Branch, "select id, fcodeunit from extracode order by id"))
            Assert.Equal("0", Cells(ho, "select count(*) from extracode where fexported3 is null"))
        End Using
    End Sub

    ''' <summary>
    ''' Every head office row here is flagged before the first receive. The expectations show that
    ''' kind, mainunits and extracode are still brought into line with head office. Main and maindet
    ''' change only once their boxes are ticked.
    ''' </summary>
    <Fact>
    Public Sub ExistingRowsAreUpdatedAndExtraCodesGoneFromHeadOfficeDeleted()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            AddFlagColumns(ho)
            ' Kind 5 at head office replaces the branch's 'old5', and its fpr_rkind comes with it.
            Harness.Exec(ho, "insert into kind (idkind, fkind, fpr_rkind, fexported3) values (5, 'new5', 2.5, 1)")
            Harness.Exec(ho, "insert into main (idname, idkind, fname, fexported3) values (10, 5, 'newm10', 1), (11, 6, 'newm11', 1)")
            Harness.Exec(ho, "insert into maindet (iddet, idfarz, fmodel, ftaxp, fexported3) values (50, 40, 'newd', 14, 1)")
            Harness.Exec(ho, "insert into mainunits (id, iddet, fcodeunit, fpr_s, fexported3) values (60, 50, 'u-new', 9.5, 1)")
            Harness.Exec(ho, "insert into extracode (id, iddet, fcodeunit, fexported3) values (70, 50, 'x70', 1)")
            Dim b = h.Branch
            Harness.Exec(b, "insert into kind (idkind, fkind) values (5, 'old5')")
            Harness.Exec(b, "insert into main (idname, idkind, fname) values (10, 5, 'oldm10'), (11, 7, 'oldm11')")
            Harness.Exec(b, "insert into maindet (iddet, idfarz, fmodel) values (50, 40, 'oldd')")
            Harness.Exec(b, "insert into mainunits (id, iddet, fcodeunit, fpr_s) values (60, 50, 'u-old', 1)")
            ' Branch extracode 5 shares the code x70 with head office's row 70, while 6 and 7 have
            ' no counterpart there. After the receive only row 70, with head office's id and
            ' iddet, remains.
            Harness.Exec(b, "insert into extracode (id, iddet, fcodeunit) values (5, 1, 'x70'), (6, 1, 'gone'), (7, 1, null)")
            Dim f = h.Start()
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Assert.Equal("5 new5 2.5", Cells(b, "select idkind, fkind, fpr_rkind from kind"))
            ' With both boxes clear, main keeps the branch names, and maindet keeps 'oldd' with
            ' its null tax rate.
            Assert.Equal("10 oldm10;11 oldm11", Cells(b, "select idname, fname from main order by idname"))
            Assert.Equal("oldd null", Cells(b, "select fmodel, ftaxp from maindet"))
            ' Mainunits 60 takes head office's code and price without any box being ticked.
            Assert.Equal("60 u-new 9.5", Cells(b, "select id, fcodeunit, fpr_s from mainunits"))
            Assert.Equal("70 50 x70", Cells(b, "select id, iddet, fcodeunit from extracode"))
            ' Ticking these two boxes lets the next receive overwrite main and maindet.
            f.chkrecvupdatemain.Checked = True
            f.chkrecvmaindet.Checked = True
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            ' Main 11 keeps 'oldm11' even with the box ticked. Its idkind differs between head
            ' office (6) and branch (7), while main 10 has idkind 5 on both sides.
            Assert.Equal("10 newm10;11 oldm11", Cells(b, "select idname, fname from main order by idname"))
            Assert.Equal("newd 14", Cells(b, "select fmodel, ftaxp from maindet"))
        End Using
    End Sub

    ''' <summary>
    ''' Groups, items, stores and journal rows are checked twice. The first pass has chkupdaterecv
    ''' clear and the second has it ticked.
    ''' </summary>
    <Fact>
    Public Sub RecvAddsGroupsItemsStoresAndJournalAndUpdatesThemWhenTicked()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            Harness.Exec(ho, "insert into costgroup (idcostgroup, fcostgrouparb) values (1, 'cg1'), (2, 'cg2')")
            Harness.Exec(ho, "insert into costitems (idcostgroup, idcostitems, fcostitems) values (1, 10, 'ci10'), (2, 11, null)")
            Harness.Exec(ho, "insert into earngroup (idearngroup, fearngrouparb) values (1, 'eg1')")
            Harness.Exec(ho, "insert into earnitems (idearngroup, idearnitems, fearnitems) values (1, 20, 'ei20')")
            ' Both stores belong to program item 1 and branch 3, the values the harness writes to
            ' dataprog by default.
            Harness.Exec(ho, "insert into stor (idprogramitems, idbranch, idstor, fstor) values (1, 3, 1, 's1'), (1, 3, 2, 's2')")
            Harness.Exec(ho, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor) values (1, 3, 1, 'cs1')")
            ' Journal row 100 exists for branch 3 and for branch 2. The branch holds its own
            ' branch-3 row as 'old'.
            Harness.Exec(ho, "insert into accked (idprogramitems, idbranch, idaccked, faccked) values (1, 3, 100, 'k100'), (1, 2, 100, 'k2')")
            Dim b = h.Branch
            Harness.Exec(b, "insert into costgroup (idcostgroup, fcostgrouparb) values (1, 'old')")
            Harness.Exec(b, "insert into costitems (idcostgroup, idcostitems, fcostitems) values (1, 10, 'old')")
            Harness.Exec(b, "insert into stor (idprogramitems, idbranch, idstor, fstor) values (1, 3, 1, 'old')")
            Harness.Exec(b, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor) values (1, 3, 1, 'old')")
            Harness.Exec(b, "insert into accked (idprogramitems, idbranch, idaccked, faccked) values (1, 3, 100, 'old')")
            Dim f = h.Start()
            ' With the box clear, missing rows are added and existing ones keep 'old'. With it
            ' ticked, the existing rows take head office's values.
            For Each update In {False, True}
                f.chkupdaterecv.Checked = update
                f.btnrecv.PerformClick()
                Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
                Assert.Equal($"1 {If(update, "cg1", "old")};2 cg2", Cells(b, "select idcostgroup, fcostgrouparb from costgroup order by 1"))
                Assert.Equal($"10 {If(update, "ci10", "old")};11 null", Cells(b, "select idcostitems, fcostitems from costitems order by 1"))
                ' Earn group and item are missing at the branch. Exactly one joined row after both
                ' passes shows the second pass adds no duplicate.
                Assert.Equal("1 eg1 20 ei20", Cells(b, "select g.idearngroup, fearngrouparb, idearnitems, fearnitems from earngroup g, earnitems"))
                Assert.Equal($"1 {If(update, "s1", "old")};2 s2", Cells(b, "select idstor, fstor from stor order by 1"))
                Assert.Equal(If(update, "cs1", "old"), Cells(b, "select fcashstor from cashstor"))
                ' Journal entries are insert-only.
                Assert.Equal("2 k2;3 old", Cells(b, "select idbranch, faccked from accked order by 1"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Store transfers of other branches are replaced with head office's. The branch's own
    ''' transfers and those of other program items are left as they are.
    ''' </summary>
    <Fact>
    Public Sub RecvReplacesOtherBranchesStoreTransfers()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            ' Head office's branch-3 invoice 600 and program item 2's invoice 700 are both
            ' expected to stay away from the branch.
            Harness.Exec(ho, "insert into invo_transstorbranch (idprogramitems, idbranch, idno_s, fnote) values (1, 2, 500, 'new'), (1, 3, 600, 'own'), (2, 2, 700, 'other program')")
            Harness.Exec(ho, "insert into transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s, fquntity) values (1, 2, 1, 500, 5), (1, 2, 2, 500, null), (1, 2, 3, 999, 7), (1, 3, 4, 600, 8)")
            Dim b = h.Branch
            Harness.Exec(b, "insert into invo_transstorbranch (idprogramitems, idbranch, idno_s, fnote) values (1, 2, 400, 'old'), (1, 3, 601, 'mine')")
            Harness.Exec(b, "insert into transstorbranch (idprogramitems, idbranch, idtransstorbranch, idno_s, fquntity) values (1, 2, 1, 400, 1), (1, 3, 9, 601, 2)")
            ' Of these three edit markers, only the one for program item 1 and branch 2 is
            ' expected to be gone afterwards.
            Harness.Exec(b, "insert into editedtransstorbranch (idprogramitems, idbranch) values (1, 2), (1, 3), (2, 2)")
            Dim f = h.Start()
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Assert.Equal("1 2 500 new;1 3 601 mine", Cells(b, "select idprogramitems, idbranch, idno_s, fnote from invo_transstorbranch order by idbranch"))
            Assert.Equal("2 1 500 5;2 2 500 null;3 9 601 2", Cells(b, "select idbranch, idtransstorbranch, idno_s, fquntity from transstorbranch order by idbranch, idtransstorbranch"))
            Assert.Equal("1 3;2 2", Cells(b, "select idprogramitems, idbranch from editedtransstorbranch order by 1"))
        End Using
    End Sub

    ''' <summary>
    ''' The local connection strings point at a different address from the harness server, with a
    ''' two-second connect timeout. The test expects the receive to report the failure and write one
    ''' log file.
    ''' </summary>
    <Fact>
    Public Sub LocalServerGoneIsReportedAndLogged()
        Using h As New Harness()
            Dim f = h.Start()
            ' These fields are set after Start, so the form loads with its usual settings and only
            ' the receive uses the changed strings.
            For Each name In {"localcomp", "localserver"}
                GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, "server=127.0.0.2;User ID=sa;Password=x;Connect Timeout=2")
            Next
            f.btnrecv.PerformClick()
            ' The message box must name sub recv, and exactly one file must appear under the run
            ' folder's c:/logs.
            Assert.Contains(" sub recv ", f.txtmsgrecv.Text)
            Assert.Single(h.Logs())
        End Using
    End Sub

    ''' <summary>The branch's fexported3 columns at head office, as createxportbranchremot adds them.</summary>
    Private Shared Sub AddFlagColumns(ho As String)
        ' The bit column is nullable, so later inserts that omit it leave rows unflagged, which is
        ' the same as not yet received.
        For Each t In {"kind", "main", "maincolor", "mainsize", "mainfarz", "maindet", "mainunits", "extracode"}
            Harness.Exec(ho, "alter table " & t & " add fexported3 bit null")
        Next
    End Sub

    ''' <summary>A query's cells: values split by spaces, rows by semicolons, NULL as null.</summary>
    Private Shared Function Cells(db As String, sql As String) As String
        ' Values are printed in invariant culture so 9.5 and 2.5 read the same on any machine.
        ' DBNull becomes the word null, which keeps it apart from an empty string.
        Return String.Join(";", Harness.Query(db, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) If(IsDBNull(v), "null", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))))
    End Function
End Class
