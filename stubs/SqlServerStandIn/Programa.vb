' Stand-in for SQL Server (not SQL Server): listens on 127.0.0.1 at the port given, speaks as much TDS 7.4 as
' SqlClient uses, and runs the T-SQL it receives on a PostgreSQL database of its own, created afresh at start
' and filled by the schema script given.
' Use: SqlServerStandIn <port> <schema.sql> [PostgreSQL connection string]
Module Programa
    Public Const BaseDatos As String = "sentcierrecaja"

    Sub Main(args As String())
        Dim puerto = Integer.Parse(args(0))
        Dim esquema = File.ReadAllText(args(1))
        Dim servidor As New NpgsqlConnectionStringBuilder(If(args.Length > 2, args(2), "Host=127.0.0.1;Username=sentcierre;Password=sentcierre;Database=postgres"))
        Using cnn As New NpgsqlConnection(servidor.ConnectionString)
            cnn.Open()
            Ejecutar(cnn, "DROP DATABASE IF EXISTS " & BaseDatos & " WITH (FORCE)")
            Ejecutar(cnn, "CREATE DATABASE " & BaseDatos)
            Ejecutar(cnn, "ALTER DATABASE " & BaseDatos & " SET DateStyle TO 'ISO, DMY'")
        End Using
        servidor.Database = BaseDatos
        Using cnn As New NpgsqlConnection(servidor.ConnectionString)
            cnn.Open()
            Ejecutar(cnn, TSql.Funciones)
            Ejecutar(cnn, TSql.APostgres(esquema))
        End Using
        TSql.LeerNombres(esquema)
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & puerto)
        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim sesion As New Sesion(cliente, servidor.ConnectionString)
            Call New Threading.Thread(AddressOf sesion.Atender) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Ejecutar(cnn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
