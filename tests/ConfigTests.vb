''' <summary>Receive branch configuration; delete persons.</summary>
Public Class ConfigTests
    ''' <summary>
    ''' Receives with both boxes ticked, then checks each table. Head office rows replace branch
    ''' rows with the same key and missing rows are added. Branch-only rows survive, except in the
    ''' user permission tables.
    ''' </summary>
    <Fact>
    Public Sub ReceiveConfigUpdatesAndAddsBranchDataUsersAndPermissions()
        Using h As New Harness()
            Dim ho = h.HeadOffice, br = h.Branch
            ' Branch 3 exists on both sides with different values, 5 only at head office and 8
            ' only at the branch, so afterwards 3 is overwritten, 5 is added and 8 is kept.
            Harness.Exec(ho, "insert into branchmain (idbranch, fbranch, fvis) values (3, 'main3', 1), (5, 'main5', null)")
            Harness.Exec(br, "insert into branchmain (idbranch, fbranch, fvis) values (3, 'old3', 0), (8, 'local8', 1)")
            Harness.Exec(ho, "insert into branch (id, idprogramitems, idbranch, fcodebranch) values (1, 1, 3, 'b3'), (2, 2, 5, 'b5')")
            Harness.Exec(br, "insert into branch (id, idprogramitems, idbranch, fcodebranch) values (1, 1, 3, 'old')")
            Harness.Exec(ho, "insert into stor (idprogramitems, idbranch, idstor, fstor, fexported) values (1, 3, 1, 's1', 1), (1, 5, 2, 's2', null), (2, 3, 1, 'p2', 0)")
            ' Row (1,3,9) has no head office counterpart and must remain after the receive.
            Harness.Exec(br, "insert into stor (idprogramitems, idbranch, idstor, fstor, fexported) values (1, 3, 1, 'old', 0), (1, 3, 9, 'mine', 0)")
            Harness.Exec(ho, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor) values (1, 3, 1, 'c1'), (1, 4, 1, 'c4')")
            Harness.Exec(br, "insert into cashstor (idprogramitems, idbranch, idcashstor, fcashstor) values (1, 3, 1, 'old')")
            Harness.Exec(ho, "insert into bank (idprogramitems, idbranch, idbank, fbank, fvis) values (1, 3, 1, 'k1', 1), (1, 6, 2, 'k2', null)")
            Harness.Exec(br, "insert into bank (idprogramitems, idbranch, idbank, fbank, fvis) values (1, 3, 1, 'old', 0)")
            Harness.Exec(ho, "insert into groupperson (idprogramitems, idbranch, idgroupperson, fgroupperson) values (1, 3, 1, 'g1'), (1, 5, 1, 'g5')")
            Harness.Exec(ho, "insert into kindperson (idprogramitems, idbranch, idkindperson, fkindperson) values (1, 3, 1, 'kp1'), (2, 3, 1, 'kp2')")
            Harness.Exec(br, "insert into kindperson (idprogramitems, idbranch, idkindperson, fkindperson) values (2, 3, 1, 'old')")
            Harness.Exec(ho, "insert into kind (idkind, fkind) values (2, 'k2'), (3, 'k3')")
            ' User 9 belongs to idprogramitems 2 and is not expected on the branch. User 6 exists
            ' only locally and is kept, and user 7 gets head office's password.
            Harness.Exec(ho, "insert into sec (idprogramitems, idbranch, iduser, fuser, fpass) values (1, 3, 7, 'ahmed', 'new'), (1, 3, 8, 'sami', 'p8'), (2, 3, 9, 'other', 'p9')")
            Harness.Exec(br, "insert into sec (idprogramitems, idbranch, iduser, fuser, fpass) values (1, 3, 7, 'ahmed', 'old'), (1, 3, 6, 'gone', 'p6')")
            Harness.Exec(ho, "insert into secbit (idprogramitems, idbranch, iduser, chkname, chkbit) values (1, 3, 7, 'a', 1), (1, 3, 7, 'b', 0), (2, 3, 7, 'c', 1)")
            Harness.Exec(br, "insert into secbit (idprogramitems, idbranch, iduser, chkname, chkbit) values (1, 3, 6, 'x', 1)")
            Harness.Exec(ho, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnucost', 1), (1, 3, 8, 'mnuearn', 1), (2, 3, 7, 'mnuward', 1)")
            Harness.Exec(br, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnuward', 1)")
            Harness.Exec(ho, "insert into secopt (idprogramitems, idbranch, iduser, fbkg1) values (1, 3, 7, 'h7'), (2, 3, 7, 'h9')")
            Harness.Exec(br, "insert into secopt (idprogramitems, idbranch, iduser, fbkg1) values (1, 3, 6, 'l6')")
            Dim f = h.Start()
            f.chkrcvdatebranch.Checked = True
            f.chk_recv_users.Checked = True
            f.btnrecvconfig.PerformClick()
            ' A successful receive writes the button's own caption into txtmsg.
            Assert.Equal(f.btnrecvconfig.Text, f.txtmsg.Text)
            ' Rows renders a null as an empty string, so 5 main5 with a null fvis appears as "5
            ' main5 " with a trailing space.
            Assert.Equal({"3 main3 True", "5 main5 ", "8 local8 True"}, Rows(br, "select idbranch, fbranch, fvis from branchmain order by idbranch"))
            Assert.Equal({"1 1 3 b3", "2 2 5 b5"}, Rows(br, "select id, idprogramitems, idbranch, fcodebranch from branch order by id"))
            ' Row (1,3,1) takes fstor s1 but shows fexported False, although head office holds 1.
            ' Inserted rows show head office's value, null or 0.
            Assert.Equal({"1 3 1 s1 False", "1 3 9 mine False", "1 5 2 s2 ", "2 3 1 p2 False"}, Rows(br, "select idprogramitems, idbranch, idstor, fstor, fexported from stor order by 1, 2, 3"))
            Assert.Equal({"3 c1", "4 c4"}, Rows(br, "select idbranch, fcashstor from cashstor order by 1"))
            Assert.Equal({"3 k1 True", "6 k2 "}, Rows(br, "select idbranch, fbank, fvis from bank order by 1"))
            Assert.Equal({"3 g1", "5 g5"}, Rows(br, "select idbranch, fgroupperson from groupperson order by 1"))
            ' kindperson is received only for idprogramitems 1: kp1 is added, while the branch
            ' keeps 'old' for the idprogramitems 2 key even though head office has kp2 there.
            Assert.Equal({"1 kp1", "2 old"}, Rows(br, "select idprogramitems, fkindperson from kindperson order by 1"))
            Assert.Equal({"2 k2", "3 k3"}, Rows(br, "select idkind, fkind from kind order by 1"))
            ' Each kind row sent to the branch is marked at head office by setting fexported3.
            Assert.Equal({"2 True", "3 True"}, Rows(ho, "select idkind, fexported3 from kind order by 1"))
            Assert.Equal({"6 gone p6", "7 ahmed new", "8 sami p8"}, Rows(br, "select iduser, fuser, fpass from sec order by iduser"))
            ' The three permission tables end up holding only head office rows of idprogramitems
            ' 1. Local rows such as secbit x for user 6 and secmnu mnuward for user 7 are gone,
            ' unlike in sec, where user 6 stays.
            Assert.Equal({"7 a True", "7 b False"}, Rows(br, "select iduser, chkname, chkbit from secbit order by chkname"))
            Assert.Equal({"7 mnucost True", "8 mnuearn True"}, Rows(br, "select iduser, mnuname, mnuvis from secmnu order by iduser"))
            Assert.Equal({"1 7 h7"}, Rows(br, "select idprogramitems, iduser, fbkg1 from secopt"))
            ' Field is true for mnucost, granted to user 7, and false for mnuearn, granted only to
            ' user 8.
            Assert.True(h.Field("mnucost"))
            Assert.False(h.Field("mnuearn"))
        End Using
    End Sub

    ''' <summary>
    ''' With both boxes clear the click only clears txtmsg. With branch data alone, tables are
    ''' copied but sec and secmnu are not, yet the branch's own secmnu rows become active.
    ''' </summary>
    <Fact>
    Public Sub NothingTickedReturnsAtOnceAndBranchDataAloneLeavesUsers()
        Using h As New Harness()
            Harness.Exec(h.HeadOffice, "insert into branchmain (idbranch, fbranch) values (3, 'main3')")
            Harness.Exec(h.HeadOffice, "insert into sec (idprogramitems, idbranch, iduser, fuser) values (1, 3, 8, 'sami')")
            Harness.Exec(h.HeadOffice, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnuearn', 1)")
            Dim f = h.Start()
            ' Inserted after Start, so the permission is absent from whatever Start loaded and
            ' stays off until a receive does work.
            Harness.Exec(h.Branch, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnucost', 1)")
            f.chkrcvdatebranch.Checked = False
            f.chk_recv_users.Checked = False
            f.txtmsg.Text = "x"
            f.btnrecvconfig.PerformClick()
            ' The "x" is replaced by an empty message even though nothing is received.
            Assert.Equal("", f.txtmsg.Text)
            Assert.Empty(Rows(h.Branch, "select * from branchmain"))
            Assert.False(h.Field("mnucost"))
            f.chkrcvdatebranch.Checked = True
            f.btnrecvconfig.PerformClick()
            Assert.Equal(f.btnrecvconfig.Text, f.txtmsg.Text)
            Assert.Equal({"3 main3"}, Rows(h.Branch, "select idbranch, fbranch from branchmain"))
            Assert.Empty(Rows(h.Branch, "select * from sec"))
            ' Head office's mnuearn row is not copied because users are not ticked, but the
            ' locally inserted mnucost row now counts as granted.
            Assert.Equal({"mnucost"}, Rows(h.Branch, "select mnuname from secmnu"))
            Assert.True(h.Field("mnucost"))
            Assert.False(h.Field("mnuearn"))
        End Using
    End Sub

    ''' <summary>
    ''' A send before the receive leaves head office's bank table untouched. Once the receive grants
    ''' mnudefbank, the next send pushes the branch's bank row for branch 3 only.
    ''' </summary>
    <Fact>
    Public Sub PermissionGivenAtHeadOfficeTakesEffectInNextSend()
        Using h As New Harness()
            Harness.Exec(h.HeadOffice, "insert into branchmain (idbranch, fbranch) values (3, 'main3')")
            Harness.Exec(h.HeadOffice, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnudefbank', 1), (1, 3, 8, 'mnudefstor', 1)")
            Harness.Exec(h.HeadOffice, "insert into bank (idprogramitems, idbranch, idbank, fbank) values (1, 3, 1, 'ho'), (1, 4, 1, 'ho4')")
            Harness.Exec(h.Branch, "insert into bank (idprogramitems, idbranch, idbank, fbank) values (1, 3, 1, 'mine'), (1, 4, 1, 'mine4')")
            Dim f = h.Start()
            f.chkupdatesend.Checked = True
            f.btnsend.PerformClick()
            ' Both head office bank rows are unchanged, so this send did not include bank.
            Assert.Equal({"ho", "ho4"}, Rows(h.HeadOffice, "select fbank from bank order by idbranch"))
            f.chkrcvdatebranch.Checked = False
            ' chk_recv_users is not touched here, yet the head office mnudefbank row for user 7
            ' takes effect, as the next assertions show.
            f.btnrecvconfig.PerformClick()
            Assert.Equal(f.btnrecvconfig.Text, f.txtmsg.Text)
            Assert.Empty(Rows(h.Branch, "select * from branchmain"))
            Assert.True(h.Field("mnudefbank"))
            Assert.False(h.Field("mnudefstor"))
            f.btnsend.PerformClick()
            ' Branch 3's row becomes the branch's 'mine' while branch 4 keeps 'ho4', although the
            ' branch also holds 'mine4'.
            Assert.Equal({"mine", "ho4"}, Rows(h.HeadOffice, "select fbank from bank order by idbranch"))
        End Using
    End Sub

    ''' <summary>
    ''' A missing head office table puts its error text in txtmsg, and an empty server file produces
    ''' the connection-error message.
    ''' </summary>
    <Fact>
    Public Sub ReceiveConfigFailuresShowTheirText()
        Using h As New Harness()
            Harness.Exec(h.HeadOffice, "insert into branchmain (idbranch, fbranch) values (3, 'main3')")
            Harness.Exec(h.HeadOffice, "drop table kindperson")
            Dim f = h.Start()
            Harness.Exec(h.Branch, "insert into secmnu (idprogramitems, idbranch, iduser, mnuname, mnuvis) values (1, 3, 7, 'mnucost', 1)")
            f.chkrcvdatebranch.Checked = True
            f.chk_recv_users.Checked = True
            f.btnrecvconfig.PerformClick()
            Assert.Contains("kindperson", f.txtmsg.Text)
            ' branchmain is received before the kindperson failure, and its rows stay.
            Assert.Equal({"3 main3"}, Rows(h.Branch, "select idbranch, fbranch from branchmain"))
            Assert.Equal({"mnucost"}, Rows(h.Branch, "select mnuname from secmnu"))
            ' secmnu was not replaced, yet the local mnucost row becomes active, so permissions
            ' are reloaded even when the receive fails.
            Assert.True(h.Field("mnucost"))
            ' After the file named server in the harness folder is emptied, the next click fails
            ' to connect and shows the fixed connection-error text.
            IO.File.WriteAllText(h.Folder & "/server", "")
            f.btnrecvconfig.PerformClick()
            Assert.Equal("خطأ فى الاتصال بالسيرفر", f.txtmsg.Text)
        End Using
    End Sub

    ''' <summary>
    ''' At the branch, every row of another branch is deleted regardless of idprogramitems. At head
    ''' office, only rows with idprogramitems 1 and branch 3 are deleted.
    ''' </summary>
    <Fact>
    Public Sub DeletePersonsRemovesOtherBranchesHereAndThisBranchAtHeadOffice()
        Using h As New Harness()
            Dim tables = {"person", "personcr", "persondb", "persondbother", "personcrother", "personcurrent", "personemp", "personpartners"}
            For Each t In tables
                For Each db In {h.Branch, h.HeadOffice}
                    Harness.Exec(db, "insert into " & t & " (idprogramitems, idbranch) values (1, 3), (1, 4), (2, 3), (2, 5)")
                Next
            Next
            Dim f = h.Start()
            Assert.False(f.btndelperson.Visible)
            ' The delete button stays hidden until lblnumupdatedversion is double-clicked; Raise
            ' invokes its OnDoubleClick handler directly.
            Harness.Raise(f.lblnumupdatedversion, "OnDoubleClick", EventArgs.Empty)
            Assert.True(f.btndelperson.Visible)
            f.btndelperson.PerformClick()
            ' Success shows a fixed prefix followed by the button caption.
            Assert.Equal("تمت عملية " & f.btndelperson.Text, f.txtmsgrecv.Text)
            For Each t In tables
                Assert.Equal({"1 3", "2 3"}, Rows(h.Branch, "select idprogramitems, idbranch from " & t & " order by 1, 2"))
                ' For the seeded (1,3), (1,4), (2,3), (2,5), rows (1,4) and (2,5) leave the branch
                ' while only (1,3) leaves head office.
                Assert.Equal({"1 4", "2 3", "2 5"}, Rows(h.HeadOffice, "select idprogramitems, idbranch from " & t & " order by 1, 2"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One failing table on each side yields one message line per side, and deletes that ran before
    ''' a failure are not undone.
    ''' </summary>
    <Fact>
    Public Sub DeletePersonsShowsBothErrorsAndKeepsWhatRan()
        Using h As New Harness()
            For Each db In {h.Branch, h.HeadOffice}
                Harness.Exec(db, "insert into personcr (idprogramitems, idbranch) values (1, 3), (1, 4)")
                Harness.Exec(db, "insert into person (idprogramitems, idbranch, idperson) values (1, 3, 1), (1, 4, 1)")
            Next
            ' Each database lacks a different table, so the branch error comes first and the head
            ' office error second.
            Harness.Exec(h.Branch, "drop table personemp")
            Harness.Exec(h.HeadOffice, "drop table personpartners")
            Dim f = h.Start()
            Harness.Raise(f.lblnumupdatedversion, "OnDoubleClick", EventArgs.Empty)
            f.btndelperson.PerformClick()
            Dim lines = f.txtmsgrecv.Text.Split({vbCrLf}, StringSplitOptions.None)
            Assert.Equal(2, lines.Length)
            Assert.Contains("personemp", lines(0))
            Assert.Contains("personpartners", lines(1))
            ' personcr was trimmed on both sides before the errors occurred.
            Assert.Equal({"1 3"}, Rows(h.Branch, "select idprogramitems, idbranch from personcr"))
            Assert.Equal({"1 4"}, Rows(h.HeadOffice, "select idprogramitems, idbranch from personcr"))
            ' person keeps both rows on each side, so its delete did not run once the failure
            ' occurred.
            Assert.Equal(2, Rows(h.Branch, "select * from person").Length)
            Assert.Equal(2, Rows(h.HeadOffice, "select * from person").Length)
            ' The timeout box value is used as the command timeout. A negative value fails on both
            ' sides, and every message line names CommandTimeout.
            f.txttimeoutsendrecv.Text = "-5"
            f.btndelperson.PerformClick()
            Assert.All(f.txtmsgrecv.Text.Split({vbCrLf}, StringSplitOptions.None), Sub(line) Assert.Contains("CommandTimeout", line))
        End Using
    End Sub

    ''' <summary>
    ''' Joins each row's values with single spaces using ToString, so bit columns read True or False
    ''' and nulls read as empty text.
    ''' </summary>
    Private Shared Function Rows(db As String, sql As String) As String()
        Return Harness.Query(db, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) v.ToString()))).ToArray()
    End Function
End Class
