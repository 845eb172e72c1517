Imports System.IO

''' <summary>The start; save options; automatic send and receive; Esc.</summary>
Public Class StartTests
    ''' <summary>
    ''' Pointing the harness at an address where no head-office server answers is expected to leave
    ''' the connection-error text in the receive box and write exactly one log entry.
    ''' </summary>
    <Fact>
    Public Sub UnreachableHeadOfficeShowsConnectionErrorAndLogs()
        Using h As New Harness(server:="127.0.0.2")
            Dim f = h.Start()
            Assert.Equal("خطأ فى الاتصال بالسيرفر", f.txtmsgrecv.Text)
            Assert.Single(h.Logs())
        End Using
    End Sub

    <Fact>
    Public Sub StartLinksServersLoadsPermissionsAndFlagsFixedKinds()
        Using h As New Harness()
            ' Only rows for user 7 under program item 1 should count: the user 8 row and the item
            ' 2 row leave their fields false. The duplicated mnusadr rows (one visible, one
            ' hidden) are still expected to yield true. A visible mnuresturant row also yields
            ' false.
            Harness.Exec(h.Branch, "insert into secmnu (iduser, idprogramitems, mnuname, mnuvis) values (7, 1, 'mnusadr', 1), (7, 1, 'mnusadr', 0), (7, 1, 'mnudefbank', 1), (7, 1, 'mnuward', 0), (7, 1, 'mnuresturant', 1), (8, 1, 'mnucost', 1), (7, 2, 'mnuearn', 1)")
            ' The flag column is added here so that Start has a column to set on the kind rows.
            Harness.Exec(h.HeadOffice, "alter table kind add fexported3 bit null")
            ' Of these five kinds, only 1, 61 and 103 are expected to end up flagged; 60 and 67
            ' stay unflagged.
            Harness.Exec(h.HeadOffice, "insert into kind (idkind, fkind) values (1, 'a'), (60, 'b'), (61, 'c'), (67, 'd'), (103, 'e')")
            Dim f = h.Start()
            ' Concatenating both message boxes and comparing with an empty string checks that
            ' neither received an error.
            Assert.Equal("", f.txtmsgrecv.Text & f.txtmsgsend.Text)
            ' The two linked servers that Start creates are looked up by name in the master
            ' database's sys.servers catalog.
            Dim links = Harness.Query("master", "select name from sys.servers").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
            Assert.Contains("linkedbtnrecv", links)
            Assert.Contains("linkedbtnsend", links)
            Assert.True(h.Field("mnusadr"))
            Assert.True(h.Field("mnudefbank"))
            Assert.False(h.Field("mnuward"))
            Assert.False(h.Field("mnuresturant"))
            Assert.False(h.Field("mnucost"))
            Assert.False(h.Field("mnuearn"))
            Dim flagged = Harness.Query(h.HeadOffice, "select idkind from kind where fexported3 = 1 order by idkind").Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)))
            Assert.Equal({1L, 61L, 103L}, flagged)
        End Using
    End Sub

    ''' <summary>
    ''' Only the row naming a menu decides that menu's field. A visible mnuward row must not make a
    ''' hidden mnusadr row count as visible.
    ''' </summary>
    <Fact>
    Public Sub AnotherMenusRightGivesNoSalesRight()
        Using h As New Harness()
            Harness.Exec(h.Branch, "insert into secmnu (iduser, idprogramitems, mnuname, mnuvis) values (7, 1, 'mnusadr', 0), (7, 1, 'mnuward', 1)")
            h.Start()
            Assert.True(h.Field("mnuward"))
            Assert.False(h.Field("mnusadr"))
        End Using
    End Sub
End Class
''' <summary>
''' Covers the saved option file, separate mode, the send and receive timers, and key handling on
''' the form.
''' </summary>
Public Class OptionTests
    <Fact>
    Public Sub SeparateModeStopsSendAndReceive()
        Using h As New Harness()
            ' A zero chkremoveidentity_insert bit puts the branch in separate mode. Both buttons
            ' then answer with the same refusal text instead of transferring data.
            Harness.Exec(h.Branch, "insert into secbit (iduser, idprogramitems, chkname, chkbit) values (7, 1, 'chkremoveidentity_insert', 0)")
            Dim f = h.Start()
            f.btnsend.PerformClick()
            f.btnrecv.PerformClick()
            Assert.Equal("استخدم قاعدة البيانات الفرع وضع منفصل", f.txtmsgsend.Text)
            Assert.Equal("استخدم قاعدة البيانات الفرع وضع منفصل", f.txtmsgrecv.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AutoReceiveSavedOnReloadsExtraCodeAtStart()
        Using h As New Harness()
            Harness.Exec(h.HeadOffice, "alter table extracode add fexported3 bit null")
            ' Rows 1 and 2 carry fexported3 = 1 and row 3 carries null. Only the flagged rows are
            ' expected to reach the branch.
            Harness.Exec(h.HeadOffice, "insert into extracode (id, iddet, idunit, idextracode, fcodeunit, fexported3) values (1, 10, 1, 5, 'a1', 1), (2, 11, 1, 6, 'b2', 1), (3, 12, 1, 7, 'c3', null)")
            ' This pre-existing branch row must be gone after Start, so the branch table is
            ' replaced rather than appended to.
            Harness.Exec(h.Branch, "insert into extracode (id, iddet, idunit, idextracode, fcodeunit) values (9, 90, 1, 9, 'old')")
            ' Values sit on the odd lines of the option file. The "1" at index 5 is what turns
            ' automatic receive on at start.
            File.WriteAllLines(h.Folder & "/optautosendtoserver", {"x", "0", "x", "0", "x", "1"})
            Dim f = h.Start()
            Assert.True(f.chkautorcv.Checked)
            Dim codes = Harness.Query(h.Branch, "select fcodeunit from extracode order by id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
            Assert.Equal({"a1", "b2"}, codes)
        End Using
    End Sub

    <Fact>
    Public Sub SavedOptionsComeBackOnNextStart()
        Using h As New Harness()
            Dim f = h.Start()
            f.chkrecvmaindet.Checked = True
            f.chkupdatesend.Checked = True
            f.optallsend.Checked = True
            f.txtinterevalrecv.Text = "2500"
            ' The non-numeric timeout and the 50 ms send interval are entered to see what the save
            ' and reload keep.
            f.txttimeoutsendrecv.Text = "abc"
            f.txtinterevalsend.Text = "50"
            ' Saving is expected to raise a message box. The assertion requires CloseNextBox to
            ' have dismissed it.
            Assert.True(h.CloseNextBox(Sub() f.cmdsaveopt.PerformClick()))
            Dim saved = File.ReadAllLines(h.Folder & "/optautosendtoserver")
            ' Index 13 holds the typed 2500, and index 15 holds 120 rather than the invalid "abc"
            ' text.
            Assert.Equal(26, saved.Length)
            Assert.Equal({"1", "0", "0", "0", "0", "1", "2500", "120"}, {saved(1), saved(3), saved(5), saved(7), saved(9), saved(11), saved(13), saved(15)})
            ' A second Start in the same harness reads the file that was just written.
            f = h.Start()
            Assert.True(f.chkrecvmaindet.Checked)
            Assert.True(f.chkupdatesend.Checked)
            Assert.True(f.optallsend.Checked)
            Assert.False(f.chkautosend.Checked)
            Assert.Equal("2500", f.txtinterevalrecv.Text)
            ' The 50 typed for the send interval comes back as 10000.
            Assert.Equal("10000", f.txtinterevalsend.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TickedBoxesRunSendAndReceiveOnTheirTimers()
        Using h As New Harness()
            Dim f = h.Start()
            f.txtinterevalsend.Text = "2000"
            ' Raising OnLostFocus copies each typed interval into its timer, as the assertion at
            ' 106 shows.
            Harness.Raise(f.txtinterevalsend, "OnLostFocus", EventArgs.Empty)
            f.txtinterevalrecv.Text = "2500"
            Harness.Raise(f.txtinterevalrecv, "OnLostFocus", EventArgs.Empty)
            Assert.Equal({2000, 2500}, {f.Timersend.Interval, f.Timerrecv.Interval})
            f.chkautosend.Checked = True
            ' Setting Checked alone does not start sending; the MouseUp raised afterwards is what
            ' enables the timer.
            Harness.Raise(f.chkautosend, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            f.chkautorcv.Checked = True
            Harness.Raise(f.chkautorcv, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            ' Each message box should eventually show its button's caption, which proves that the
            ' timers ran the send and the receive.
            Assert.True(Harness.PumpUntil(Function() f.txtmsgsend.Text = f.btnsend.Text AndAlso f.txtmsgrecv.Text = f.btnrecv.Text))
            Assert.True(f.Timersend.Enabled And f.Timerrecv.Enabled)
            f.chkautosend.Checked = False
            f.chkautorcv.Checked = False
            ' Clearing Checked without a MouseUp is still expected to disable both timers once
            ' messages are pumped.
            Assert.True(Harness.PumpUntil(Function() Not f.Timersend.Enabled And Not f.Timerrecv.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub EscClearsTheThreeMessageBoxes()
        Using h As New Harness()
            Dim f = h.Start()
            f.txtmsgrecv.Text = "a" : f.txtmsgsend.Text = "b" : f.txtmsg.Text = "c"
            ' Enter must leave all three boxes untouched; only Escape clears them.
            Harness.Raise(f, "OnKeyUp", New KeyEventArgs(Keys.Enter))
            Assert.Equal("abc", f.txtmsgrecv.Text & f.txtmsgsend.Text & f.txtmsg.Text)
            Harness.Raise(f, "OnKeyUp", New KeyEventArgs(Keys.Escape))
            Assert.Equal("", f.txtmsgrecv.Text & f.txtmsgsend.Text & f.txtmsg.Text)
        End Using
    End Sub
End Class
