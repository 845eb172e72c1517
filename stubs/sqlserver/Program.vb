' A stand-in for SQL Server, not SQL Server. It lets autosendtoserver and Mono's
' System.Data.SqlClient run unchanged on a machine without SQL Server: it speaks enough TDS on
' TCP 127.0.0.1:1433 (Tds.vb), answers the SQL Server Browser on UDP 127.0.0.1:1434, and keeps
' every database in a SQLite file of the data folder (Engine.vb).
' Usage: sqlserver <dataFolder> <schemaFile>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: sqlserver <dataFolder> <schemaFile>")
            Return 2
        End If
        Dim dataFolder = Path.GetFullPath(args(0))
        Dim schemaFile = Path.GetFullPath(args(1))
        Directory.CreateDirectory(dataFolder)

        Dim listener As TcpListener
        Dim udp As UdpClient
        Try
            listener = New TcpListener(IPAddress.Loopback, 1433)
            listener.Start()
            udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Catch ex As SocketException
            Console.Error.WriteLine("sqlserver: cannot listen: " & ex.Message)
            Return 1
        End Try

        Dim browser As New Thread(Sub() Browse(udp))
        browser.IsBackground = True
        browser.Start()

        Console.WriteLine("ready")
        Console.Out.Flush()

        ' one thread per connection
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim conn As New TdsConnection(client, dataFolder, schemaFile)
            Dim t As New Thread(AddressOf conn.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ''' <summary>SQL Server Browser: a request 0x04 + instance name gets 0x05, a 2-byte length and
    ''' the instance's description with its TCP port. Every instance is this one server.</summary>
    Sub Browse(udp As UdpClient)
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim req As Byte()
            Try
                req = udp.Receive(from)
            Catch ex As SocketException
                Continue Do
            End Try
            If req.Length < 1 OrElse req(0) <> &H4 Then Continue Do
            Dim instance = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd(ChrW(0)).ToUpperInvariant()
            Dim text = "ServerName;" & Environment.MachineName & ";InstanceName;" & instance &
                ";IsClustered;No;Version;15.0.2000.5;tcp;1433;;"
            Dim body = Encoding.ASCII.GetBytes(text)
            Dim answer(body.Length + 2) As Byte
            answer(0) = &H5
            answer(1) = CByte(body.Length And &HFF)
            answer(2) = CByte(body.Length >> 8)
            Array.Copy(body, 0, answer, 3, body.Length)
            Try
                udp.Send(answer, answer.Length, from)
            Catch ex As SocketException
            End Try
        Loop
    End Sub
End Module
