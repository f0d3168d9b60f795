' SQL Server stand-in for this project: a small replacement for SQL Server, which these machines
' cannot have. It answers Mono's System.Data.SqlClient over TDS 7.4 and runs the statements on
' PostgreSQL 15 through Npgsql.
' This file: the entry point. It reads the settings (STANDIN_PORT, PG_HOST, PG_PORT), listens on
' 127.0.0.1 and gives every client TCP connection its own Session on its own thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Public PgHost As String
    Public PgPort As Integer

    Sub Main()
        ' Code page 932 (Shift_JIS) decodes the VarChar parameters sent under the Japanese collation.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port As Integer = CInt(Setting("STANDIN_PORT", "14330"))
        PgHost = Setting("PG_HOST", "127.0.0.1")
        PgPort = CInt(Setting("PG_PORT", "5432"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim worker As New Thread(AddressOf New Session(client).Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Function Setting(name As String, fallback As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function

    ''' <summary>One line on stderr per error.</summary>
    Public Sub LogError(message As String)
        Console.Error.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " SqlServerStandIn: " &
                                message.Replace(vbCr, " ").Replace(vbLf, " "))
    End Sub
End Module
