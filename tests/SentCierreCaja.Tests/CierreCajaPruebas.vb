' Pruebas de CierreCaja contra el sustituto de SQL Server (stubs/SqlServerStandIn): cada prueba pone sus filas,
' llama a CierreCaja como el programa (New CierreCaja, la funcion) y borra las filas al terminar.
Public Class CierreCajaPruebas
    Implements IDisposable

    Private Shared ReadOnly Dia As New Date(2026, 12, 16)
    ''' <summary>
    ''' Filter fragments handed to CierreCaja as its date conditions for income, expenses and
    ''' deposits; they use the aliases CI, CE and CR, so they only fit a query that gives its tables
    ''' those aliases.
    ''' </summary>
    Private Const Ingresos As String = " AND CI.FECHAPROCESO = '16/12/2026'"
    Private Const Egresos As String = " AND CE.FECHAPROCESO = '16/12/2026'"
    Private Const Depositos As String = " AND CR.FECHA = '16/12/2026'"
    ''' <summary>
    ''' These are the keys of the four TIPOFORMACOBRO rows the constructor inserts, passed as the
    ''' forma argument of the movement helpers.
    ''' </summary>
    Private Const EFE = 1, CHE = 2, TAR = 3, NC = 4
    ''' <summary>
    ''' These are the tables a test may fill; Dispose empties them in this order.
    ''' </summary>
    Private Shared ReadOnly Tablas As String() = {"CAJA", "COBRADOR", "MONEDA", "COTIZACION", "CLIENTES", "VENTAS", "TIPOEGRESO",
        "TIPOFORMACOBRO", "CAJAINGRESOS", "CAJAEGRESOS", "CAJAFACTURASCOBRADAS", "COBRANZAS", "CAJAFACTURASCREDITO", "CAJAFORMACOBRO",
        "TIPOTARJETA", "CAJATARJETAS", "BANCO", "CAJACHEQUESRECIBIDOS", "CAJANOTACREDITO", "TARJETA", "CHEQUERECIBIDO", "NOTACREDITO",
        "TIPOCREDITO", "CUENTABANCARIA", "CREDITOS", "CAJACIERRE", "CAJASALDO"}

    Public Sub New()
        ' xUnit builds a new instance for each test and disposes it afterwards; clearing first as
        ' well removes rows left by an earlier run that stopped halfway, so each test starts from
        ' the same base rows.
        Dispose()
        Insertar("CAJA", 1, "001", 1)
        Insertar("COBRADOR", 1)
        Insertar("MONEDA", 1, 1, "GS", "GUARANIES")
        Insertar("CLIENTES", 1, "PEREZ", "JUAN")
        Insertar("TIPOFORMACOBRO", EFE, "EFE", "EFECTIVO")
        Insertar("TIPOFORMACOBRO", CHE, "CHE", "CHEQUE")
        Insertar("TIPOFORMACOBRO", TAR, "TAR", "TARJETA")
        Insertar("TIPOFORMACOBRO", NC, "NC", "NOTA DE CREDITO")
        Insertar("TIPOEGRESO", 1, "GAS", "GASTOS", False)
        Insertar("TIPOEGRESO", 2, "NOA", "NO AFECTA ARQUEO", True)
        Insertar("BANCO", 1, "BANCO UNO")
        Insertar("CUENTABANCARIA", "100", 1, 1, 1)
        Insertar("TIPOCREDITO", 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each tabla In Tablas
            Ejecutar("DELETE FROM " & tabla)
        Next
    End Sub

    ' Una sentencia con sus valores como parametros @p0, @p1..., por la conexion del programa (BD.ABD).
    Private Shared Sub Ejecutar(sql As String, ParamArray valores() As Object)
        ' Each statement opens and closes its own connection from the "BD" connection string, so
        ' nothing stays open between inserts.
        Using cnn = New BD.ABD().Abrir(), cmd As New SqlClient.SqlCommand(sql, cnn)
            For i = 0 To valores.Length - 1
                ' Nothing becomes DBNull.Value because SqlClient does not send a parameter whose
                ' value is Nothing, and the statement would then fail on the missing @p name.
                cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Una fila, con sus valores en el orden de las columnas de Esquema.sql.
    Private Shared Sub Insertar(tabla As String, ParamArray valores() As Object)
        ' Values are positional, so each call lists every column in order; for example,
        ' Insertar("BANCO", 1, "BANCO UNO") runs INSERT INTO BANCO VALUES (@p0, @p1).
        Ejecutar("INSERT INTO " & tabla & " VALUES (" & String.Join(", ", valores.Select(Function(v, i) "@p" & i)) & ")", valores)
    End Sub

    ' Movimientos de la caja 1 de la empresa 1, en guaranies.
    Private Shared Sub Venta(cod As Integer, importe As Decimal)
        ' The income row, its CAJAFACTURASCOBRADAS link and the VENTAS row all share the code cod,
        ' which ties the sale to its cash income.
        Ingreso(cod, 0, EFE, importe)
        Insertar("CAJAFACTURASCOBRADAS", cod, cod)
        Insertar("VENTAS", cod, 1, "F" & cod, importe, 0D, 0D, 0D, 1D)
    End Sub

    Private Shared Sub Ingreso(cod As Integer, tipoIngreso As Integer, forma As Integer, importe As Decimal, Optional tipoEgreso As Object = Nothing)
        Insertar("CAJAINGRESOS", cod, 1, 1, tipoIngreso, 1, tipoEgreso, forma, Dia, Dia, "INGRESO", importe, 1D)
    End Sub

    Private Shared Sub Egreso(cod As Integer, forma As Integer, importe As Decimal, Optional tipoEgreso As Object = Nothing,
                              Optional proceso As Date = Nothing, Optional cotizacion As Object = 1D)
        ' A Date argument cannot default to a real date, so Nothing (1 January of year 1) means
        ' "not given" and becomes Dia; cotizacion defaults to 1 and can be passed as Nothing to
        ' store NULL.
        Insertar("CAJAEGRESOS", cod, 1, 1, 1, tipoEgreso, forma, If(proceso = Nothing, Dia, proceso), Dia, Dia, "EGRESO", importe, cotizacion)
    End Sub

    Private Shared Sub Deposito(efectivo As Decimal, Optional cheques As Decimal = 0D)
        ' This is a deposit into account "100" dated Dia, with the cash and cheque amounts kept in
        ' separate columns.
        Insertar("CREDITOS", "100", 1, 1, 1, 55, Dia, Dia, Dia, efectivo, cheques, 1D)
    End Sub

    Private Shared Sub Cierre(Optional usuarioEnvio As Object = Nothing)
        ' This is a closing of caja 1 on Dia; usuarioEnvio is the value that
        ' DsRecorrerFormasCobroCierre later returns as USU1, and the test with Cierre(7) expects
        ' 7.
        Insertar("CAJACIERRE", 1, 1, 1, Dia, usuarioEnvio, Dia, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ' La conexion que la ultima llamada dejo en CierreCaja (su campo cnn) queda cerrada.
    Private Shared Sub ConexionCerrada(caja As CierreCaja)
        ' This reads CierreCaja's private field cnn by reflection; a renamed field gives Nothing
        ' from GetField, and an unassigned one gives Nothing from GetValue, and either way the
        ' test fails with a NullReferenceException.
        Dim cnn As SqlClient.SqlConnection = GetType(CierreCaja).GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(caja)
        Assert.Equal(ConnectionState.Closed, cnn.State)
    End Sub

    Private Shared Function CierreEnCero(Optional decimales As Integer = 0) As Boolean
        Return New CierreCaja().verificarCierreEnCero(1, Ingresos, Egresos, Depositos, decimales)
    End Function

    <Fact>
    Public Sub CierreEnCero_cuando_la_venta_se_deposita_entera()
        Venta(1, 1000D)
        Deposito(1000D)
        Dim caja As New CierreCaja
        ' A sale of 1000 and a deposit of 1000 balance to zero; replacing the deposit with one of
        ' 600 leaves 400 over, so the same check turns false.
        Assert.True(caja.verificarCierreEnCero(1, Ingresos, Egresos, Depositos, 0))
        ConexionCerrada(caja)
        Ejecutar("DELETE FROM CREDITOS")
        Deposito(600D)
        Assert.False(CierreEnCero())
    End Sub

    <Fact>
    Public Sub CierreFecha_se_encuentra_con_igual_y_no_con_mayor()
        Cierre()
        ' With the only closing dated on that day, the "=" comparison finds it and ">" finds none.
        Assert.True(New CierreCaja().VerificarCierreFecha(1, 1, "16/12/2026", "="))
        Assert.False(New CierreCaja().VerificarCierreFecha(1, 1, "16/12/2026", ">"))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_da_la_ultima_de_cada_moneda()
        ' There are two rates for the same currency on consecutive days, and only the later pair,
        ' 7350 and 7450, is expected back.
        Insertar("COTIZACION", 1, Dia.AddDays(-1), 7300D, 7400D)
        Insertar("COTIZACION", 1, Dia, 7350D, 7450D)
        Dim caja As New CierreCaja
        Using dr = caja.RecorrerCotizacion(1)
            Assert.True(dr.Read())
            ' FECHA is compared as the text 16/12/2026, so the reader has to return the date
            ' already formatted day first.
            Assert.Equal({"GUARANIES", "7350", "7450", "16/12/2026"}, {dr("DESMONEDA"), CInt(dr("FACTORCOBRO")).ToString(), CInt(dr("FACTORVENTA")).ToString(), dr("FECHA")})
            Assert.False(dr.Read())
        End Using
        ConexionCerrada(caja)
    End Sub

    <Fact>
    Public Sub FormasCobroCierre_da_el_saldo_de_cada_forma_y_moneda()
        Cierre(7)
        Insertar("CAJASALDO", 1, EFE, 1, 1D, 1D, 1000D)
        Insertar("CAJASALDO", 1, CHE, 1, 1D, 1D, 500D)
        Dim filas As New List(Of String)
        Dim caja As New CierreCaja
        Using dr = caja.DsRecorrerFormasCobroCierre(1, 1, "16/12/2026")
            While dr.Read()
                filas.Add(String.Join(" ", dr("NUMFORCOBRO"), dr("MONEDA"), CInt(dr("IMPORTE")), dr("USU1"), dr("FECHA1"), dr("USU2"), "[" & dr("FECHA2") & "]"))
            End While
        End Using
        ConexionCerrada(caja)
        ' The reader's row order is not fixed, so rows are sorted before comparing; the expected 0
        ' and empty brackets are what the reader gives for the columns Cierre leaves null.
        filas.Sort()
        Assert.Equal({"CHE GS 500 7 16/12/2026 0 []", "EFE GS 1000 7 16/12/2026 0 []"}, filas)
    End Sub

    <Fact>
    Public Sub CierreEnCeroParaInformeNuevo_da_el_saldo_del_dia()
        Venta(1, 1000D)
        Egreso(1, EFE, 300D)
        Dim caja As New CierreCaja
        ' Income of 1000 less a cash expense of 300 gives 700.
        Assert.Equal(700D, caja.verificarCierreEnCeroParaInformeNuevo(1, "001", "16/12/2026"))
        ConexionCerrada(caja)
    End Sub

    <Fact>
    Public Sub CierreEnCeroParaInformeNuevo_ALT06062022_cuenta_los_egresos_por_fecha_de_movimiento()
        Venta(1, 1000D)
        ' The expense's process date is the day before, while its movement dates are Dia: the
        ' ALT06062022 function counts it (1000 - 200 = 800), and the older one, checked by the
        ' last assert, does not (1000).
        Egreso(1, CHE, 200D, proceso:=Dia.AddDays(-1))
        Dim caja As New CierreCaja
        Assert.Equal(800D, caja.verificarCierreEnCeroParaInformeNuevo_ALT06062022(1, "001", "16/12/2026"))
        ConexionCerrada(caja)
        Assert.Equal(1000D, New CierreCaja().verificarCierreEnCeroParaInformeNuevo(1, "001", "16/12/2026"))
    End Sub

    <Fact>
    Public Sub CierreEnCeroParaInforme_da_ingresos_menos_egresos_y_depositos()
        Venta(1, 1000D)
        Egreso(1, EFE, 300D)
        Deposito(200D)
        Dim caja As New CierreCaja
        ' Income of 1000, less 300 of expenses and 200 deposited, gives 500.
        Assert.Equal(500D, caja.verificarCierreEnCeroParaInforme(1, Ingresos, Egresos, Depositos))
        ConexionCerrada(caja)
    End Sub

    <Fact>
    Public Sub Movimiento_solo_en_un_dia_con_movimientos()
        Venta(1, 1000D)
        Dim caja As New CierreCaja
        Assert.True(caja.verificarMovimiento(1, Ingresos, Egresos, Depositos))
        ConexionCerrada(caja)
        ' With all three filters moved to the 17th, a day with no rows, no movement is found.
        Assert.False(New CierreCaja().verificarMovimiento(1, Ingresos.Replace("16/12", "17/12"), Egresos.Replace("16/12", "17/12"), Depositos.Replace("16/12", "17/12")))
    End Sub

    ' Cada clase de MOVIMIENTO en su lado: 1, 2 y 4 ingresan; 5, 9, 10, 11 y 13 egresan. Cada caso se cierra en cero.
    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(4)>
    <InlineData(5)>
    <InlineData(9)>
    <InlineData(10)>
    <InlineData(11)>
    Public Sub CierreEnCero_cuenta_cada_movimiento_en_su_lado(movimiento As Integer)
        ' Each case builds a day whose income and outgoings match, so the single assert below must
        ' hold for every movement class tested.
        Select Case movimiento
            Case 1 ' venta contado (1) depositada en efectivo y cheques (13)
                Venta(1, 1000D)
                Deposito(600D, 400D)
            Case 2 ' cobranza de credito depositada
                Ingreso(1, 1, EFE, 1000D)
                Insertar("CAJAFACTURASCREDITO", 1, 1, 1, EFE)
                Insertar("COBRANZAS", 1, 1, 1, EFE, 1, "R1", 1000D, 1D)
                Deposito(1000D)
            Case 4 ' ingreso directo depositado
                Ingreso(1, 1, EFE, 1000D)
                Deposito(1000D)
            Case 5 ' venta contado pagada en efectivo por la caja
                Venta(1, 1000D)
                ' The last argument files the expense under TIPOEGRESO 1, the type created with
                ' the flag False.
                Egreso(1, EFE, 1000D, 1)
            Case 9 ' venta contado cobrada con tarjeta
                Venta(1, 1000D)
                Insertar("CAJAFORMACOBRO", 1, 1, TAR, 1000D, 1D)
                Insertar("TIPOTARJETA", 1, "VISA")
                Insertar("CAJATARJETAS", 1, 1, 1, "4500")
            Case 10 ' venta contado cobrada con nota de credito
                Venta(1, 1000D)
                Insertar("CAJAFORMACOBRO", 1, 1, NC, 1000D, 1D)
                Insertar("CAJANOTACREDITO", 1, 1, NC, "0001", 1000D, 1D)
            Case 11 ' cheque recibido en la caja: ingreso directo (4) que sale como valor (11)
                ' This is a cheque income with TIPOEGRESO 1; the expected True means that its
                ' income and its outflow as a value cancel out.
                Ingreso(1, 1, CHE, 1000D, 1)
        End Select
        Assert.True(CierreEnCero())
    End Sub

    <Fact>
    Public Sub CierreEnCero_redondea_cada_importe_a_los_decimales()
        Venta(1, 1000.4D)
        Deposito(1000D)
        ' At 0 decimals 1000.4 rounds to 1000 and matches the deposit; at 2 decimals 1000.40
        ' against 1000 leaves 0.40 over, so the check fails.
        Assert.True(CierreEnCero(0))
        Assert.False(CierreEnCero(2))
    End Sub

    <Fact>
    Public Sub CierreEnCero_deja_fuera_los_egresos_que_no_afectan_el_arqueo()
        Venta(1, 1000D)
        Deposito(1000D)
        ' The 400 expense has TIPOEGRESO 2, created with the flag True, and is expected not to
        ' count, so 1000 against 1000 still closes at zero.
        Egreso(1, EFE, 400D, 2)
        Assert.True(CierreEnCero())
    End Sub

    <Fact>
    Public Sub CierreEnCeroParaInforme_cuenta_como_cero_un_importe_nulo()
        Venta(1, 1000D)
        ' With a null cotizacion, the expense of 300 is expected to count as zero, which leaves
        ' 1000.
        Egreso(1, EFE, 300D, cotizacion:=Nothing)
        Assert.Equal(1000D, New CierreCaja().verificarCierreEnCeroParaInforme(1, Ingresos, Egresos, Depositos))
    End Sub

    <Fact>
    Public Sub Fecha_Nothing_es_sin_fecha()
        Cierre()
        Insertar("CAJASALDO", 1, EFE, 1, 1D, 1D, 1000D)
        ' A Nothing date must find neither the closing nor its balances, even though both exist
        ' for Dia.
        Assert.False(New CierreCaja().VerificarCierreFecha(1, 1, Nothing, "="))
        Using dr = New CierreCaja().DsRecorrerFormasCobroCierre(1, 1, Nothing)
            Assert.False(dr.HasRows)
        End Using
    End Sub
End Class
