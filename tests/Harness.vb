Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts Form1 as the program does, from a run folder of its own (lower case, with its own
''' branch database named by an al*.mdf file and its own head office database), against the SQL
''' Server stand-in that the test command starts on this machine.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Branch As String
    Public ReadOnly HeadOffice As String
    Public Form As Form1

    Public Sub New(Optional server As String = "127.0.0.1", Optional idbranch As Integer = 3, Optional idprogramitems As Integer = 1, Optional iduser As String = "7")
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Folder = "/tmp/autosendtoserver-tests/" & id
        Directory.CreateDirectory(Folder & "/c:/logs")
        File.WriteAllText(Folder & "/al.mdf", "")
        ' The name the program gives a database from its al*.mdf file: the path less its first
        ' character and ".mdf".
        Branch = Folder.Substring(1) & "/al"
        HeadOffice = "ho" & id
        File.WriteAllText(Folder & "/importexport", server & vbLf & HeadOffice & vbLf)
        File.WriteAllText(Folder & "/dataprog", idbranch & vbLf & "1" & vbLf & idprogramitems & vbLf & "1" & vbLf & iduser & vbLf)
    End Sub

    Public Function Start() As Form1
        Environment.CurrentDirectory = Folder
        If Form IsNot Nothing Then Form.Dispose()
        Form = New Form1()
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ''' <summary>Lets the form's timers run until the condition holds or ten seconds pass.</summary>
    Public Shared Function PumpUntil(condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Public Function Logs() As String()
        Return Directory.GetFiles(Folder & "/c:/logs")
    End Function

    Public Shared Sub Exec(database As String, sql As String)
        Using con As New SqlConnection("server=127.0.0.1;database=" & database & ";User ID=sa;Password=x")
            con.Open()
            Dim cmd As New SqlCommand(sql, con)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Query(database As String, sql As String) As DataTable
        Using con As New SqlConnection("server=127.0.0.1;database=" & database & ";User ID=sa;Password=x")
            Dim table As New DataTable()
            Dim adapter As New SqlDataAdapter(sql, con)
            adapter.Fill(table)
            Return table
        End Using
    End Function

    ''' <summary>Runs an action that opens a modal box, closes the box, and tells whether one opened.</summary>
    Public Function CloseNextBox(action As Action) As Boolean
        Dim closed As Boolean = False
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot Form)
                                   If box IsNot Nothing Then timer.Stop() : closed = True : box.Close()
                               End Sub
        timer.Start()
        action()
        timer.Stop()
        Return closed
    End Function

    ''' <summary>A private field of Form1, such as a permission flag.</summary>
    Public Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form)
    End Function

    ''' <summary>Raises a control's event as Windows Forms does, through its On... method.</summary>
    Public Shared Sub Raise(target As Control, method As String, args As EventArgs)
        GetType(Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {args})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        Environment.CurrentDirectory = "/tmp"
    End Sub
End Class
