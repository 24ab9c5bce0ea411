' Stand-in for SQL Server and its Northwind database, for the XQuery programs on this machine.
' It is not SQL Server: it answers only the statements that those programs send (see Database.vb).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    ''' <summary>
    ''' SqlServerStandIn.exe PORT [DATAFILE]: listens on 127.0.0.1 at PORT. The data is read from
    ''' DATAFILE, by default Northwind.xml beside the program, and its changes last while it runs.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe PORT [DATAFILE]")
            Return 2
        End If
        Dim strData As String = If(args.Length > 1, args(1), _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Northwind.xml"))
        Dim db As New Database(strData)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, db)
            Dim thread As New Thread(AddressOf session.Run)
            thread.IsBackground = True
            thread.Start()
        Loop
    End Function

End Module
