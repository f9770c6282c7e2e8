' A stand-in for SQL Server, for running the program where SQL Server can't be had: it listens
' on 127.0.0.1 TCP 1433 and answers the SQL Server Browser on UDP 1434 for any instance name,
' speaks the TDS protocol that System.Data.SqlClient speaks, and runs the statements on MariaDB,
' where each SQL Server database is the MariaDB database of the same name.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    ''' <summary>How the stand-in reaches MariaDB; SQLSTANDIN_MARIADB overrides it.</summary>
    Public MariaDb As String = "Server=127.0.0.1;Port=3306;User ID=sqlstandin;Password=sqlstandin"

    ''' <summary>The linked servers that sys.servers shows: name, then data source.</summary>
    Public ReadOnly LinkedServers As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main()
        Dim fromEnv = Environment.GetEnvironmentVariable("SQLSTANDIN_MARIADB")
        If Not String.IsNullOrEmpty(fromEnv) Then MariaDb = fromEnv
        MariaDb &= ";AllowUserVariables=True;ConvertZeroDateTime=True"
        Dim browser As New Thread(AddressOf Browse) With {.IsBackground = True}
        browser.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433, browser on udp 1434")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Session(client)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>The SQL Server Browser: every instance name asked for is on port 1433.</summary>
    Sub Browse()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            Do
                Dim from As IPEndPoint = Nothing
                Dim request = udp.Receive(from)
                If request.Length < 1 OrElse request(0) <> 4 Then Continue Do
                Dim instance = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                Dim text = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & instance &
                                                   ";IsClustered;No;Version;15.0.2000.5;tcp;1433;;")
                Dim answer(text.Length + 2) As Byte
                answer(0) = 5
                answer(1) = CByte(text.Length And &HFF)
                answer(2) = CByte(text.Length >> 8)
                text.CopyTo(answer, 3)
                udp.Send(answer, answer.Length, from)
            Loop
        End Using
    End Sub
End Module
