' Stands in for SQL Server (part of the SQL Server stand-in): the entry point. Listens on 127.0.0.1 at
' the port the command line gives and serves each connection on its own thread until killed.
' Usage: dotnet SqlServer.dll <port> <dataFolder>
Option Strict On
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim folder As String = args(1)
        Directory.CreateDirectory(folder)
        Dim motor As IMotor = New Motor(folder)
        Dim slusalac As New TcpListener(IPAddress.Loopback, port)
        slusalac.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & port)
        Do
            Dim veza As New TdsVeza(slusalac.AcceptTcpClient(), motor)
            Dim nit As New Thread(AddressOf veza.Sluzi)
            nit.IsBackground = True
            nit.Start()
        Loop
    End Sub
End Module
