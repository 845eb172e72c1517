' Sets up the form at startup from small text files in the lower-cased current directory. The
' importexport file gives the remote connection, optautosendtoserver sets the checkboxes and
' intervals, instant gives SQL Server instance settings, and dataprog gives the branch, program
' and user ids plus the local database. Any missing essential value shows a message box and ends
' the program. Only after that does it test the server link for receive and then for send,
' optionally receiving rows in between, before reloading options and updating the export branch.
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Defaults used until the instant file, read further down, replaces them.
        Gserverinstant = "SQLINSTANCE"
        Gserverinstantpass = "YOUR_SQL_PASSWORD"
        Gserverinstantiduser = "sa"
        Gserverinstantdatabase = ""
        ' The timers take their intervals from the text boxes as they stand now, so values that
        ' the options file later writes into these boxes do not reach the timers here; non-numeric
        ' text raises an exception outside the Try.
        Timersend.Interval = CInt(txtinterevalsend.Text)
        Timerrecv.Interval = CInt(txtinterevalrecv.Text)
        Gcurdir = LCase(CurDir())
        mipimportexport = "" : mdbimportexport = ""
        Try
            ' The file needs at least two lines, the remote server and then the database; with
            ' fewer, indexing throws, the Catch logs it, and both fields stay empty so the check
            ' below ends the program.
            If IO.File.Exists(Gcurdir & "\importexport") Then
                Dim mydataimportexport() As String = IO.File.ReadAllLines(Gcurdir & "\importexport")
                mipimportexport = mydataimportexport(0) : mdbimportexport = mydataimportexport(1)
                ' The remote string uses the user and password held at this point, which are the
                ' defaults, because the instant file has not been read yet.
                remotecomp = "server=" & mipimportexport & ";database=" & mdbimportexport & ";User ID=" & Gserverinstantiduser & ";Password=" & Gserverinstantpass & ";Connect Timeout=120"
            End If
        Catch ex As Exception
            savrerr(Name, ex.ToString)
            txtmsgrecv.Text = ex.Message & " " & ex.Source : txtmsgsend.Text = ex.Message & " " & ex.Source
        End Try
        If mipimportexport = "" Or mdbimportexport = "" Then MsgBox("Error in " & Gcurdir & "\" & "importexport") : End
        If IO.File.Exists(Gcurdir & "\" & "optautosendtoserver") Then
            Dim myopt() As String = IO.File.ReadAllLines(Gcurdir & "\" & "optautosendtoserver")
            Dim mino As Integer = 2
            If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkrecvmaindet.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkrecvupdatemain.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkautorcv.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkautosend.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then optallrecv.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then optallsend.Checked = Trim(myopt(mino - 1))
            ' Intervals are taken only when numeric and at least 100, so 50 keeps the current
            ' text.
            mino += 2 : If myopt.Count >= mino AndAlso IsNumeric(Trim(myopt(mino - 1))) AndAlso Val(Trim(myopt(mino - 1))) >= 100 Then txtinterevalrecv.Text = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso IsNumeric(Trim(myopt(mino - 1))) AndAlso Val(Trim(myopt(mino - 1))) >= 100 Then txttimeoutsendrecv.Text = Trim(myopt(mino - 1))

            mino += 2
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkupdaterecv.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chkupdatesend.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso (Trim(myopt(mino - 1)) = 0 Or Trim(myopt(mino - 1)) = 1) Then chksenddatebranch.Checked = Trim(myopt(mino - 1))
            mino += 2 : If myopt.Count >= mino AndAlso IsNumeric(Trim(myopt(mino - 1))) AndAlso Val(Trim(myopt(mino - 1))) >= 100 Then txtinterevalsend.Text = Trim(myopt(mino - 1))

        End If
        ' Up to four lines: instance, password, user and database, and a blank line falls back to
        ' the default.
        If IO.File.Exists(Gcurdir & "\instant") Then
            Dim mydataserverdb() As String = IO.File.ReadAllLines(Gcurdir & "\instant")
            If mydataserverdb.Count >= 1 Then
                Gserverinstant = mydataserverdb(0)
                If Trim(Gserverinstant) = "" Then Gserverinstant = "SQLINSTANCE"
            End If
            If mydataserverdb.Count >= 2 Then
                Gserverinstantpass = mydataserverdb(1)
                If Trim(Gserverinstantpass) = "" Then Gserverinstantpass = "YOUR_SQL_PASSWORD"
            End If
            If mydataserverdb.Count >= 3 Then
                Gserverinstantiduser = mydataserverdb(2)
                If Trim(Gserverinstantiduser) = "" Then Gserverinstantiduser = "sa"
            End If
            If mydataserverdb.Count >= 4 Then
                Gserverinstantdatabase = mydataserverdb(3) : If Trim(Gserverinstantdatabase) = "" Then Gserverinstantdatabase = ""
                ' A named database here is the only thing that sets Grunweb.
                If Gserverinstantdatabase <> "" Then Grunweb = True
            End If
        End If

        If IO.File.Exists(Gcurdir & "\" & "dataprog") Then
            Dim mydataprog() As String = IO.File.ReadAllLines(Gcurdir & "\" & "dataprog")
            ' Five lines are required; a shorter file throws, and this part is not inside a Try.
            Gidbranch = mydataprog(0) : idbranch.Text = mydataprog(0) : Gidprogram = mydataprog(1) : Gidprogramitems = mydataprog(2)
            mlastdataprogidprgramitems = Gidprogramitems : mlastdataprogidbranch = Gidbranch
            Dim mtemp As String = mydataprog(3)
            If IsNumeric(mtemp) Then
                ' Any numeric value other than 2 becomes 1, so "3" gives 1.
                moptlangstart = CInt(mtemp) : If moptlangstart <> 2 Then moptlangstart = 1
            Else
                moptlangstart = 1
            End If
            mlastdataprogiduser = mydataprog(4)
            ' Only the first al*.mdf match is used. Its path loses its first character, ".mdf",
            ' backslashes, dots, colons and spaces: "c:\app\al data.mdf" becomes "appaldata".
            Dim mydatabase() As String = Directory.GetFiles(Gcurdir, "al*.mdf")
            Dim myentry As String = ""
            For Each myentry In mydatabase
                Gdatabasewithfolder = ""
                Gdatabasewithfolder = Mid(myentry, 2)
                Gdatabasewithfolder = Replace(LCase(Gdatabasewithfolder), ".mdf", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace("\", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(".", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(":", "")
                Gdatabasewithfolder = Gdatabasewithfolder.Replace(" ", "")
                Exit For
            Next
            If Gdatabasewithfolder = "" And InStr(Gcurdir, "autosendtoserver") > 0 Then Gdatabasewithfolder = "ready902sampledb"
            If Gdatabasewithfolder = "" Then MsgBox("Error in not Databasewithfolder " & Gcurdir) : End
            If mlastdataprogiduser = "" Then MsgBox("Error in not mlastdataprogiduser in data prog " & Gcurdir) : End
            ' Both strings target the named instance on the local machine, and localserver leaves
            ' out the database.
            localcomp = "server=.\" & Gserverinstant & ";database=" & Gdatabasewithfolder & ";User ID=" & Gserverinstantiduser & ";Password=" & Gserverinstantpass & ";Connect Timeout=120"
            localserver = "server=.\" & Gserverinstant & ";User ID=" & Gserverinstantiduser & ";Password=" & Gserverinstantpass & ";Connect Timeout=120"
        End If
        ' Runs even without a dataprog file, so ids still at 0 end the program.
        If Gidbranch = 0 Or Gidprogramitems = 0 Or Gidprogram = 0 Then MsgBox("Error in " & Gcurdir & "\" & "dataprog") : End
        ' mlinckok is read after each link test, and a failure stops loading with a message, so
        ' the auto-receive, reloadoptfromdb and updateexportbranchfirsrowkind run only when the
        ' links succeed.
        linkedtoserver("btnrecv")
        If Not mlinckok Then txtmsgrecv.Text = "خطأ فى الاتصال بالسيرفر" : Exit Sub
        If chkautorcv.Checked Then syncreceivedrows("extracode")
        linkedtoserver("btnsend")
        If Not mlinckok Then txtmsgsend.Text = "خطأ فى الاتصال بالسيرفر" : Exit Sub
        reloadoptfromdb()
        updateexportbranchfirsrowkind()
    End Sub

End Class
