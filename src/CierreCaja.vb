Imports System.Data.SqlClient
Imports System.Management
''' <summary>
''' Gathers the cash-register closing checks for a given company code. The methods answer several
''' questions: whether a day's ingresos and outflows net to zero, whether a closing exists for a
''' date, what the latest quote per currency is, what balances a closing saved, and what signed net
''' balance a report should show. Every public method builds its SQL into the shared sql field and
''' takes a connection from ser. It then either reads the rows itself or hands an open reader back
''' to the caller. Since sql, cnn and dr are instance fields rewritten on every call, one instance
''' must not run two of these methods at the same time.
''' </summary>
Public Class CierreCaja
#Region "InstanciasLocales"
    ''' <summary>
    ''' Connection source for every query. Each method replaces cnn with ser.Abrir(). The methods
    ''' that read their own rows give the connection back through ser.Cerrar in a Finally block.
    ''' RecorrerCotizacion and DsRecorrerFormasCobroCierre instead leave it to the reader they
    ''' return.
    ''' </summary>
    Private ser As New BD.ABD
    ''' <summary>
    ''' Field initializers that use New run each time a CierreCaja is constructed, so every instance
    ''' carries its own Funcion.Funcion objects and its own auditoria helper.
    ''' </summary>
    Private max As New Funcion.Funcion
    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria

#End Region
#Region "Variables"
    ''' <summary>
    ''' Holds the text of the statement most recently built. Every method clears it and then assigns
    ''' its full query before executing it, so after a call it still holds that call's SQL. Any
    ''' later call on the same instance overwrites it.
    ''' </summary>
    Private sql As String
    Private myTrans As SqlClient.SqlTransaction
    ''' <summary>
    ''' Every method declares a local cmd that shadows this field, so the commands created below are
    ''' never stored here.
    ''' </summary>
    Private cmd As SqlClient.SqlCommand
    Private ds As DataSet
    ''' <summary>
    ''' Reader shared by verificarCierreEnCero and verificarMovimiento, which declare no local
    ''' reader of their own; both close it after summing. The other methods work with local readers
    ''' and do not touch this field.
    ''' </summary>
    Private dr As SqlClient.SqlDataReader
    Private da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Replaced on each call by the connection from ser.Abrir(). After RecorrerCotizacion or
    ''' DsRecorrerFormasCobroCierre it points at the connection owned by the reader those methods
    ''' returned, so it must not be closed or reused while the caller is still reading.
    ''' </summary>
    Private cnn As SqlClient.SqlConnection
    Private strFecha As String
    ''' <summary>
    ''' Paraguayan Spanish culture. The True argument lets the current user's regional overrides
    ''' from the operating system apply on top of the standard es-PY settings.
    ''' </summary>
    Private formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha As Date
    Private b As Date
    Private cotizacion1 As String
    Private cotizacion2 As String
    Private importe As String
    Private moneda As String
    Private i As Integer


#End Region

    ''' <summary>
    ''' Returns True when the movements selected by the three condition fragments cancel out. Every
    ''' row's IMPORTEINFORME is rounded to decimales places. Ingreso rows (MOVIMIENTO 1, 2 and 4)
    ''' are summed into salida, outflow and deposit rows (5, 9, 10, 11 and 13) into entrada, and the
    ''' two totals must be exactly equal. Several branches drop rows whose TIPOEGRESO is flagged
    ''' NOAFECTAARQUEO = 1, and the deferred-cheque branches keep only cheques due after
    ''' FECHAPROCESO. Any reading failure also gives False, for instance a negative decimales, which
    ''' Math.Round rejects.
    ''' </summary>
    Public Function verificarCierreEnCero(ByVal empCodigo As Long, _
                                          ByVal condicionesIngreso As String, _
                                          ByVal condicionesEgreso As String, _
                                          ByVal condicionesDepositos As String, _
                                          ByVal decimales As Integer) As Boolean
        ' Local command that shadows the cmd field and lives only for this call.
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        ' The connection returned by ser.Abrir() is kept in the shared cnn field until ser.Cerrar
        ' releases it in the Finally of the second Try.
        cnn = ser.Abrir()
        ' This first Try covers only building and executing the query. A failure is reported in a
        ' message box, and execution continues into the reading Try below rather than leaving the
        ' function.
        Try
            ' The three condiciones arguments are pasted into the text exactly as given, right
            ' after each CODEMPRESA test. Each must therefore be empty or start with AND, and may
            ' name only aliases that every branch of its kind defines: CI, C and M for ingresos,
            ' CE and C for egresos, and CR, CB, M, B, TC and C for deposits. In the collections
            ' branch the fragment lands before GROUP BY, so it filters collection lines before
            ' they are summed.
            Me.sql = ""

            ' One UNION ALL whose branches are told apart by MOVIMIENTO. 1: cash-sale invoices
            ' (exenta + gravada + IVA − descuento). 2: credit collections summed per CODCOBRANZA.
            ' 4: direct ingresos linked to no invoice. 5: cash egresos. 9: non-cash egresos plus
            ' the card, deferred-cheque, retention and other values received. 10: credit notes.
            ' 11: cheque ingresos without payment-form rows. 13: bank deposits. In every branch
            ' IMPORTEINFORME is an amount times a COTIZACION1. All branches must keep one column
            ' list in one order, because UNION ALL matches columns by position.
            Me.sql = "/*INGRESOS */ " & vbCrLf & _
                    "/*FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                    "SELECT 1 AS MOVIMIENTO,  CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & vbCrLf & _
                    "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                    "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                    "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                    "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                    "'' AS TIPO , V.NUMVENTA AS CONCEPTO, " & vbCrLf & _
                    "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                    "(V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) AS IMPORTE, (V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) * V.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                    " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                    " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                    " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                    " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                    " '' AS DESBANCO1, " & vbCrLf & _
                    " '' AS DESBANCO2, " & vbCrLf & _
                    " '' AS LIBRADOR1, " & vbCrLf & _
                    " '' AS LIBRADOR2, " & vbCrLf & _
                    " '' AS NUMCHEQUE1, " & vbCrLf & _
                    " '' AS NUMCHEQUE2, " & vbCrLf & _
                    " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                    "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                    "CLIENTES CL " & vbCrLf & _
                    "WHERE  CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                    "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                    "AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                    "AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                    "AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                    "AND CI.TIPOINGRESO = 0 " & vbCrLf & _
                    "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                    "UNION ALL " & vbCrLf & _
                    "/*INGRESOS */ " & vbCrLf & _
                    "/*INGRESOS  POR COBRANZAS CREDITOS*/ " & vbCrLf & _
                    "/*modificado en fecha 02/11/2010*/ " & vbCrLf & _
                    " SELECT 2 AS MOVIMIENTO, MAX(CI.CODINGRESO) AS CODIGO, " & vbCrLf & _
                    " MAX(CO.NUMCOMPROBANTE) AS OBSERVACION, " & vbCrLf & _
                    " CONVERT(VARCHAR(10), MAX(CI.FECHAPROCESO), 103) AS FECHA, " & vbCrLf & _
                    " CAST(MAX(CI.FECHAPROCESO) AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                    " CAST(MAX(CI.FECGRA) AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                    " MAX(C.NUMCAJA) AS NUMCAJA, RTRIM(MAX(C.NUMEROCAJA)) AS CAJA, " & vbCrLf & _
                    " RTRIM(MAX(TE.NUMTIPOEGRESO)) AS TIPO , RTRIM(MAX(TE.DESTIPOEGRESO)) AS CONCEPTO, " & vbCrLf & _
                    " MAX(CI.CODMONEDA) AS CODMONEDA, RTRIM(MAX(M.NUMMONEDA)) AS NUMMONEDA, " & vbCrLf & _
                    " SUM(CO.IMPORTECOBRO) AS IMPORTE, SUM(CO.IMPORTECOBRO * CI.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf & _
                    "  0 AS IMPORTECHEQUE1, " & vbCrLf & _
                    "  0 AS IMPORTECHEQUE2, " & vbCrLf & _
                    "  0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                    "  0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                    " '' AS DESBANCO1, " & vbCrLf & _
                    " '' AS DESBANCO2, " & vbCrLf & _
                    " '' AS LIBRADOR1, " & vbCrLf & _
                    " '' AS LIBRADOR2, " & vbCrLf & _
                    " '' AS NUMCHEQUE1, " & vbCrLf & _
                    " '' AS NUMCHEQUE2, " & vbCrLf & _
                    "  0 AS NUMBOLETA, '' AS DESBANCO" & vbCrLf & _
                    " FROM CAJAINGRESOS CI" & vbCrLf & _
                    "  INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & vbCrLf & _
                    "  LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                    "  INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA" & vbCrLf & _
                    "  INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                    "  INNER JOIN CAJAFACTURASCREDITO CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                    "  INNER JOIN COBRANZAS CO ON" & vbCrLf & _
                    " CO.CODCOBRANZA = CFC.CODCOBRANZA And CO.MON_CODMONEDA = CFC.MON_CODMONEDA And CO.CODFORCOBRO = CFC.CODFORCOBRO" & vbCrLf & _
                    " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                    " AND ISNULL(TE.NUMTIPOEGRESO, '') NOT IN (SELECT NUMTIPOEGRESO FROM TIPOEGRESO WHERE NOAFECTAARQUEO = 1)" & vbCrLf & _
                    " GROUP BY CO.CODCOBRANZA" & vbCrLf & vbCrLf & _
                     "UNION ALL" & vbCrLf & _
                     "/*INGRESOS DIRECTOS */ " & vbCrLf & _
                     "SELECT 4 AS MOVIMIENTO,  CI.CODINGRESO AS CODIGO, CI.OBSERVACION AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO , RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI " & vbCrLf & _
                     " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                     " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                     "WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                     "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                     " AND ISNULL(TE.NUMTIPOEGRESO, '') NOT IN (SELECT NUMTIPOEGRESO FROM TIPOEGRESO WHERE NOAFECTAARQUEO = 1)" & vbCrLf & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) = 0 " & vbCrLf & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = CI.CODINGRESO) = 0 " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS EFECTIVO */ " & vbCrLf & _
                     "SELECT 5 AS MOVIMIENTO,  CE.CODEGRESO AS CODIGO, CE.OBSERVACION AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CE.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CE.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CE.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf & _
                     "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CE.IMPORTE AS IMPORTE, CE.IMPORTE * CE.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAEGRESOS CE " & vbCrLf & _
                     " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                     " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                     " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
                     " WHERE TF.NUMFORCOBRO = 'EFE' " & vbCrLf & _
                     " AND ISNULL(TE.NUMTIPOEGRESO, '') NOT IN (SELECT NUMTIPOEGRESO FROM TIPOEGRESO WHERE NOAFECTAARQUEO = 1)" & vbCrLf & _
                     " AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS OTROS VALORES */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CE.CODEGRESO AS CODIGO, CE.OBSERVACION AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CE.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CE.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CE.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf & _
                     "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CE.IMPORTE AS IMPORTE, CE.IMPORTE * CE.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAEGRESOS CE " & vbCrLf & _
                     " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                     " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                     " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
                     " WHERE TF.NUMFORCOBRO <> 'EFE' " & vbCrLf & _
                     " AND ISNULL(TE.NUMTIPOEGRESO, '') NOT IN (SELECT NUMTIPOEGRESO FROM TIPOEGRESO WHERE NOAFECTAARQUEO = 1)" & vbCrLf & _
                     " AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO TARJETA */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, TT.DESTARJETA AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO, CT.NUMTARJETA AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                     "CAJAFORMACOBRO CF, CAJATARJETAS CT, TIPOTARJETA TT, " & vbCrLf & _
                     "TIPOFORMACOBRO TF " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                     "AND CT.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & vbCrLf & _
                     "AND CT.CODTARJETA = TT.CODTARJETA " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUE DIFERIDO */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, TT.DESBANCO AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO, RTRIM(CT.NUMCHEQUE) + ' / Vcto. ' + CONVERT(VARCHAR(10),CT.FECHAVCTO,103) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                     "CAJAFORMACOBRO CF, CAJACHEQUESRECIBIDOS CT, BANCO TT, " & vbCrLf & _
                     "TIPOFORMACOBRO TF " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                     "AND CT.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & vbCrLf & _
                     "AND CT.CODBANCO = TT.CODBANCO " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'CHE' AND CT.FECHAVCTO > CI.FECHAPROCESO AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUE */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE PAGO EXPRESS EN CAJA */ " & vbCrLf & _
                     "SELECT 11 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, CI.OBSERVACION AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                     "TIPOFORMACOBRO TF, TIPOEGRESO TE " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                     "AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'CHE' AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFORMACOBRO) AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFACTURASCREDITO) " & vbCrLf & _
                     "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     " AND ISNULL(TE.NUMTIPOEGRESO, '') NOT IN (SELECT NUMTIPOEGRESO FROM TIPOEGRESO WHERE NOAFECTAARQUEO = 1)" & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO 15/12/2011 -GOMEZ-*/ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                     "SELECT 10 AS MOVIMIENTO,  " & vbCrLf & _
                     " MAX(CI.CODINGRESO) AS CODIGO, MAX(RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE)) AS OBSERVACION, " & vbCrLf & _
                     "MAX(CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103)) AS FECHA, " & vbCrLf & _
                     "MAX(CAST(CI.FECHAPROCESO AS DATETIME)) AS FECHAORDEN, " & vbCrLf & _
                     "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & vbCrLf & _
                     "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA)) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , RTRIM(CNC.NUMNOTACREDITO) AS CONCEPTO, " & vbCrLf & _
                     "MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & vbCrLf & _
                     "MAX(CNC.IMPORTE) AS IMPORTE, MAX(CNC.IMPORTE * CNC.COTIZACION1) AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                     "CAJAFORMACOBRO CF, " & vbCrLf & _
                     "TIPOFORMACOBRO TF, CAJANOTACREDITO CNC, CLIENTES CL " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                     "AND CNC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                     "AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     " GROUP BY CNC.CODINGRESO, CNC.NUMNOTACREDITO " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO RETENCION */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                     "CAJAFORMACOBRO CF, " & vbCrLf & _
                     "TIPOFORMACOBRO TF, CLIENTES CL " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                     "AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'RET' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO OTRAS FORMAS DISTINTAS A EFE,CHE,NC,TAR,RET */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                     "CAJAFORMACOBRO CF, " & vbCrLf & _
                     "TIPOFORMACOBRO TF,  CLIENTES CL " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                     "AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                     "AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC' AND TF.NUMFORCOBRO <> 'RET') AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     " " & vbCrLf & _
                     "/*EGRESOS DE VALORES POR COBRANZAS */ " & vbCrLf & _
                     " " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO RETENCION Y OTROS DEFINIDOS */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO, CI.CODINGRESO AS CODIGO, RTRIM(TF.DESFORCOBRO) AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                     "TIPOFORMACOBRO TF " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND TF.CODFORCOBRO = CI.CODFORCOBRO " & vbCrLf & _
                     "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC') " & vbCrLf & _
                     "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) > 0 " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO TARJETA */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                     "SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                     " CI.CODINGRESO AS CODIGO, TT.DESTARJETA AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , RTRIM(CNC.NUMTARJETA) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "V.IMPORTECOBRO AS IMPORTE, V.IMPORTECOBRO * V.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & vbCrLf & _
                     "TIPOFORMACOBRO TF, TARJETA CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC, TIPOTARJETA TT " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND TF.CODFORCOBRO = V.CODFORCOBRO " & vbCrLf & _
                     "AND CL.CODCLIENTE = V.CODCLIENTE " & vbCrLf & _
                     "AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                     "AND CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                     "AND CNC.CODTARJETA = TT.CODTARJETA " & vbCrLf & _
                     "AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUES DIFERIDOS */ " & vbCrLf & _
                     "  SELECT 9 AS MOVIMIENTO,   CI.CODINGRESO AS CODIGO, RTRIM(B.DESBANCO) AS OBSERVACION,  " & vbCrLf & _
                     " CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA,   " & vbCrLf & _
                     " CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN,   " & vbCrLf & _
                     " CAST(CI.FECGRA AS DATETIME) AS HORAORDEN,   " & vbCrLf & _
                     " C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA,   " & vbCrLf & _
                     " '' AS TIPO , RTRIM(CNC.NUMCHEQUE) AS CONCEPTO,   " & vbCrLf & _
                     " CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA,   " & vbCrLf & _
                     " CNC.IMPORTE AS IMPORTE, CNC.IMPORTE * CNC.COTIZACION1 AS IMPORTEINFORME,   " & vbCrLf & _
                     "  0 AS IMPORTECHEQUE1,   " & vbCrLf & _
                     "  0 AS IMPORTECHEQUE2,   " & vbCrLf & _
                     "  0 AS IMPORTECHEQUE1INFORME,  " & vbCrLf & _
                     "  0 AS IMPORTECHEQUE2INFORME,   " & vbCrLf & _
                     "     '' AS DESBANCO1,   " & vbCrLf & _
                     "     '' AS DESBANCO2,   " & vbCrLf & _
                     "     '' AS LIBRADOR1,   " & vbCrLf & _
                     "     '' AS LIBRADOR2,   " & vbCrLf & _
                     "     '' AS NUMCHEQUE1,   " & vbCrLf & _
                     "     '' AS NUMCHEQUE2,   " & vbCrLf & _
                     "  0 AS NUMBOLETA, '' AS DESBANCO   " & vbCrLf & _
                     " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, BANCO B, " & vbCrLf & _
                     " TIPOFORMACOBRO TF,  " & vbCrLf & _
                     "  CHEQUERECIBIDO CNC,  " & vbCrLf & _
                     "  CLIENTES CL  , CAJAFACTURASCREDITO CFC  " & vbCrLf & _
                     " WHERE CI.NUMCAJA = C.NUMCAJA   " & vbCrLf & _
                     " AND CI.CODMONEDA = M.CODMONEDA   " & vbCrLf & _
                     " AND TF.CODFORCOBRO = V.CODFORCOBRO   " & vbCrLf & _
                     "  AND CL.CODCLIENTE = V.CODCLIENTE   AND CNC.CODBANCO = B.CODBANCO " & vbCrLf & _
                     "  AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA   " & vbCrLf & _
                     " AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                     "  AND TF.NUMFORCOBRO = 'CHE'  AND cnc.FECHAVCTO > CI.FECHAPROCESO  " & vbCrLf & _
                     "  AND CI.CODEMPRESA =  " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                     "  AND CI.TIPOINGRESO = 1   " & vbCrLf & _
                     "  AND CFC.CODINGRESO = CI.CODINGRESO  " & vbCrLf & _
                     "  AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA   " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO */ " & vbCrLf & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                     "SELECT 10 AS MOVIMIENTO,   CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & vbCrLf & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & vbCrLf & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     "'' AS TIPO , STR(CNC.NUMNOTACREDITO) AS CONCEPTO, " & vbCrLf & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     "V.IMPORTECOBRO AS IMPORTE, V.IMPORTECOBRO * V.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & vbCrLf & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & vbCrLf & _
                     "TIPOFORMACOBRO TF, NOTACREDITO CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC " & vbCrLf & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                     "AND TF.CODFORCOBRO = V.CODFORCOBRO " & vbCrLf & _
                     "AND CL.CODCLIENTE = V.CODCLIENTE " & vbCrLf & _
                     "AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & vbCrLf & _
                     "AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                     "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                     "AND CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                     "AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                     " " & vbCrLf & _
                     " " & vbCrLf & _
                     "UNION ALL " & vbCrLf & _
                     "/*DEPOSITOS DEL DIA */ " & vbCrLf & _
                     " SELECT 13 AS MOVIMIENTO,   0 AS CODIGO, 'EFECTIVO' AS OBSERVACION, " & vbCrLf & _
                     " CONVERT(VARCHAR(10), CR.FECHA, 103) AS FECHA, " & vbCrLf & _
                     " CAST(CR.FECHA AS DATETIME) AS FECHAORDEN, " & vbCrLf & _
                     " CAST(CR.FECGRA AS DATETIME) AS HORAORDEN, " & vbCrLf & _
                     " C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & vbCrLf & _
                     " '' AS TIPO, RTRIM(CB.NUMCUENTA) + ' ' + RTRIM(B.DESBANCO) AS CONCEPTO, " & vbCrLf & _
                     " CB.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                     " CR.EFECTIVO AS IMPORTE, CR.EFECTIVO * CR.COTIZACION1 AS IMPORTEINFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE1, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2, " & vbCrLf & _
                     " CR.IMPORTE * CR.COTIZACION1 AS IMPORTECHEQUE1INFORME, " & vbCrLf & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & vbCrLf & _
                     " '' AS DESBANCO1, " & vbCrLf & _
                     " '' AS DESBANCO2, " & vbCrLf & _
                     " '' AS LIBRADOR1, " & vbCrLf & _
                     " '' AS LIBRADOR2, " & vbCrLf & _
                     " '' AS NUMCHEQUE1, " & vbCrLf & _
                     " '' AS NUMCHEQUE2, " & vbCrLf & _
                     " NUMDEPOSITO AS NUMBOLETA, RTRIM(B.DESBANCO) AS DESBANCO " & vbCrLf & _
                     " FROM CREDITOS CR " & vbCrLf & _
                     " INNER JOIN CUENTABANCARIA CB ON CR.NUMCUENTA=CB.NUMCUENTA  and cr.codbanco = cb.codbanco " & vbCrLf & _
                     " INNER JOIN MONEDA M ON CB.CODMONEDA=M.CODMONEDA " & vbCrLf & _
                     " INNER JOIN BANCO B ON CB.CODBANCO=B.CODBANCO " & vbCrLf & _
                     " INNER JOIN TIPOCREDITO TC ON TC.CODTIPOCREDITO=CR.CODTIPOCREDITO " & vbCrLf & _
                     " INNER JOIN CAJA C ON CR.NUMCAJA = C.NUMCAJA  " & vbCrLf & _
                     " WHERE  CB.CODEMPRESA = " & empCodigo & "  " & condicionesDepositos & vbCrLf & _
                     " ORDER BY MOVIMIENTO, CONCEPTO "

            ' ser.Abrir is called again, this time with the connection obtained above, before the
            ' command is bound to it. verificarCierreEnCeroParaInforme, verificarMovimiento and
            ' both ParaInformeNuevo methods follow the same sequence.
            Call ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CommandTimeout counts seconds. Without a larger value, SqlCommand's 30-second
            ' default would cut off the long union on a busy day.
            cmd.CommandTimeout = 300000
            ' Opened without CommandBehavior.CloseConnection, so closing the reader leaves the
            ' connection alone. Both dr.Close below and ser.Cerrar in the Finally are needed to
            ' release everything.
            dr = cmd.ExecuteReader()

        Catch ex As Exception
            ' ex.ToString shows the exception type, message and stack trace. The function does not
            ' return here: the reading Try below still runs, and if reading then fails, its Catch
            ' returns False.
            MsgBox(ex.ToString)
        End Try
        ' Second Try: sums the rows. Its Finally gives the connection back to ser.Cerrar on every
        ' path, including when the query step above failed.
        Try
            ' salida collects the ingreso tags 1, 2 and 4, and entrada the outflow and deposit
            ' tags 5, 9, 10, 11 and 13. A MOVIMIENTO value outside these lists is read but counted
            ' on neither side. Decimal keeps the rounded sums exact, so the final equality test is
            ' not disturbed by binary fractions.
            Dim salida As Decimal = 0
            Dim entrada As Decimal = 0
            ' Rows arrive ordered by MOVIMIENTO and CONCEPTO, but the sums do not depend on that
            ' order.
            While dr.Read
                ' CAJA is the trimmed NUMEROCAJA of the row's caja, so a row is skipped only when
                ' that column is NULL. Such a row counts on neither side of the balance.
                If Not IsDBNull(dr.Item("CAJA")) Then
                    ' MOVIMIENTO arrives as an Object, and the Case labels are compared with it by
                    ' value at run time. The labels must therefore match the integer tags written
                    ' into the query; renumbering a branch in the SQL without updating them drops
                    ' its rows from the balance.
                    Select Case dr.Item("MOVIMIENTO")
                        Case 1
                            ' Each row is rounded before it is added, not the total. With
                            ' decimales = 0, two sales of 1000.4 contribute 1000 + 1000 = 2000,
                            ' whereas rounding their sum would give 2001. Math.Round's default
                            ' midpoint rule also sends 2.5 to 2, the nearest even digit.
                            salida = salida + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 2
                            ' Tag 2 rows already hold SUM(IMPORTECOBRO * COTIZACION1) for one
                            ' CODCOBRANZA, so the rounding here applies per collection, not per
                            ' collected invoice.
                            salida = salida + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 4
                            ' Direct ingresos: TIPOINGRESO = 1 rows with no link in
                            ' CAJAFACTURASCREDITO or CAJAFACTURASCOBRADAS, valued at the ingreso's
                            ' own IMPORTE and COTIZACION1.
                            salida = salida + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 5
                            ' Cash egresos, payment form EFE, are weighed on the entrada side
                            ' against the ingresos above.
                            entrada = entrada + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 9
                            ' Tag 9 gathers many branches, all counted as value leaving the cash
                            ' balance: non-cash egresos, cards and deferred cheques received on
                            ' cash sales, retentions and other forms on cash sales, and the card,
                            ' cheque and other values of credit collections.
                            entrada = entrada + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 10
                            ' Credit notes. The cash-sale branch groups by CODINGRESO and
                            ' NUMNOTACREDITO and takes MAX(IMPORTE * COTIZACION1). A note repeated
                            ' by the joins to invoices and payment forms is therefore counted once
                            ' per ingreso rather than once per joined row.
                            entrada = entrada + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 11
                            ' Tag 11 covers ingresos paid by cheque (CHE) that have neither
                            ' CAJAFORMACOBRO nor CAJAFACTURASCREDITO rows, valued at the ingreso's
                            ' own IMPORTE.
                            entrada = entrada + Math.Round(dr.Item("IMPORTEINFORME"), decimales)
                        Case 13
                            ' Each deposit row counts twice: the cash part EFECTIVO * COTIZACION1
                            ' in IMPORTEINFORME, and IMPORTE * COTIZACION1 in
                            ' IMPORTECHEQUE1INFORME, each rounded on its own. For example, a
                            ' deposit with EFECTIVO 500, IMPORTE 200 and COTIZACION1 1 adds 700 to
                            ' entrada.
                            entrada = entrada + Math.Round(dr.Item("IMPORTEINFORME"), decimales) + Math.Round(dr.Item("IMPORTECHEQUE1INFORME"), decimales)
                    End Select
                End If
            End While
            ' The shared dr field is closed here, before the connection is released in the
            ' Finally.
            dr.Close()
            ' Exact comparison of the rounded totals, with no tolerance. With decimales = 0,
            ' salida 150000 against entrada 149999 leaves a difference of 1 and returns False.
            If ((salida - entrada) = 0) Then
                verificarCierreEnCero = True
            Else
                verificarCierreEnCero = False
            End If
        Catch ex As Exception
            ' The message gives no details, and the result is False, the same value an unbalanced
            ' caja produces. A caller therefore cannot tell a failure from a real imbalance.
            MsgBox("Ha ocurrido un error...!!! ")
            verificarCierreEnCero = False
        Finally
            ' Runs after both the normal and the failing paths and gives cnn back through
            ' ser.Cerrar.
            Call ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when CAJACIERRE holds at least one closing for numCaja and codEmpresa whose
    ''' FECCIERRE passes the comparison forma against fechaCierre. forma is written into the SQL as
    ''' the operator, so it must be a comparison such as =, &lt;, &gt;= or &lt;&gt;. With &gt;=, for
    ''' example, the answer is True if any closing falls on or after the given date. Errors are
    ''' shown in a message box and give False.
    ''' </summary>
    Public Function VerificarCierreFecha(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        ' Starts as Nothing so the Finally can tell whether ExecuteReader produced a reader before
        ' trying to close it.
        Dim dr As SqlClient.SqlDataReader = Nothing
        Me.sql = ""
        ' numCaja and codEmpresa are inlined as numbers; only the date is a parameter. CAST reads
        ' the text day-first or month-first according to the server session's date format
        ' settings. When FECCIERRE carries a time part, = matches only closings stored at that
        ' exact instant.
        Me.sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " & numCaja & " AND C.CODEMPRESA = " & codEmpresa & " AND C.FECCIERRE  " & forma & " CAST(@fechaCierre AS DATETIME) "
        Try
            cnn = New SqlClient.SqlConnection
            ' The connection from ser.Abrir() becomes the shared cnn and is handed back in the
            ' Finally.
            cnn = ser.Abrir()

            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' If() turns a Nothing date into an empty string. SqlClient treats a parameter whose
            ' Value is Nothing as not supplied and would fail the command, whereas the empty
            ' string casts to SQL Server's base datetime value.
            cmd.Parameters.AddWithValue("@fechaCierre", If(fechaCierre, ""))
            ' Plain ExecuteReader: the reader does not own the connection, which ser.Cerrar
            ' releases below.
            dr = cmd.ExecuteReader
            ' HasRows answers without reading any row, which is all this check needs; the
            ' NUMCIERRE values themselves are never read.
            If dr.HasRows = True Then
                VerificarCierreFecha = True
            Else
                VerificarCierreFecha = False
            End If
        Catch ex As Exception
            ' Shows the full exception and reports False, so a failed query and a missing closing
            ' look the same to the caller.
            MsgBox(ex.ToString)
            VerificarCierreFecha = False
        Finally
            ' The reader is closed before the connection is released. If the failure came before
            ' ExecuteReader, dr is still Nothing and is skipped.
            If dr IsNot Nothing Then dr.Close()
            Call ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader listing, for each currency of the company, its most recent COTIZACION
    ''' row. Each row gives DESMONEDA, FACTORCOBRO and FACTORVENTA (0 when NULL) and FECHA as
    ''' dd/mm/yyyy text. The caller must close the reader, and because it was opened with
    ''' CloseConnection that also closes the connection. On an error the message is shown and
    ''' Nothing is returned.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Me.sql = ""
        ' The correlated subquery picks each currency's latest FECHAMOVIMIENTO. A currency with
        ' two rows on that same date therefore appears twice. A currency with no COTIZACION rows
        ' does not appear at all, because of the inner join. Only currencies whose M.CODEMPRESA
        ' matches codigo_empresa are listed.
        Me.sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlClient.SqlConnection
            ' The shared cnn field takes the connection. From the ExecuteReader below onward it
            ' belongs to the returned reader.
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' CloseConnection hands ownership of the connection to the reader. That is why no
            ' Finally here calls ser.Cerrar, and why the caller must close the reader once done
            ' with it.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' Assigning to the function name sets the return value. When an exception skips this
            ' assignment the function returns Nothing, so callers must check for it before calling
            ' Read.
            RecorrerCotizacion = dr
        Catch ex As Exception
            ' After the message box the function ends with its default return value, Nothing.
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the MAC address of the first IP-enabled network adapter that WMI reports with a
    ''' non-null MacAddress, taken in WMI's enumeration order. Returns an empty string when no
    ''' adapter qualifies. Shared and private, so it uses no CierreCaja state and can be called
    ''' without an instance.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        ' WQL query over Win32_NetworkAdapterConfiguration, limited to adapters with IP enabled.
        ' WMI returns the address as colon-separated hexadecimal text.
        Const wmiQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Using searcher As New Management.ManagementObjectSearcher(wmiQuery)
            ' searcher.Get runs the query. The Using blocks dispose the collection and the
            ' searcher even when the loop returns early.
            Using moCollection As Management.ManagementObjectCollection = searcher.Get
                For Each mo As Management.ManagementObject In moCollection
                    ' MacAddress holds a string or Nothing, so DirectCast to String is enough and
                    ' the null test follows.
                    Dim MacAddress As String = DirectCast(mo.Item("MacAddress"), String)
                    If Not MacAddress Is Nothing Then
                        ' Returning from inside both Using blocks still disposes the collection
                        ' and the searcher.
                        Return MacAddress
                    End If
                Next
            End Using
        End Using
        ' Reached when no enabled adapter reports an address, including when the collection is
        ' empty.
        Return ""
    End Function

    ''' <summary>
    ''' Returns an open reader with the saved balances of the closing of numcaja and codigo_empresa
    ''' whose FECCIERRE equals Fecha_cierre. There is one row per CAJASALDO entry, giving payment
    ''' form, currency, both quotes and SALDOCIERRE as IMPORTE. Each row also carries the sending,
    ''' receiving and controlling user codes and dates, shown as 0 and empty text when missing. The
    ''' caller closes the reader, which also closes the connection; on failure Nothing is returned
    ''' after the message.
    ''' </summary>
    Public Function DsRecorrerFormasCobroCierre(ByVal numcaja As Long,
                                                ByVal codigo_empresa As Long,
                                                ByVal Fecha_cierre As String) As SqlClient.SqlDataReader

        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Me.sql = ""

        ' Inner joins to CAJASALDO, MONEDA and TIPOFORMACOBRO mean a closing without saldo rows
        ' contributes nothing, and neither does a saldo whose currency or payment form is missing.
        ' The user columns are wrapped in ISNULL, so readers never see NULL there. FECCIERRE must
        ' equal the cast date exactly.
        Me.sql = " SELECT CCI.NUMCIERRE, CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CS.CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE AS IMPORTE  " & _
                 ", ISNULL(CCI.USUENVIO, 0) AS USU1 , ISNULL(CONVERT( VARCHAR(10) , CCI.FECHAENVIO, 103), '') AS FECHA1 " & _
                 ", ISNULL(CCI.USURECEPCION,0) AS USU2 , ISNULL(CONVERT(VARCHAR(10), CCI.FECHARECEPCION, 103),'') AS FECHA2" & _
                 ", ISNULL(CCI.USUCONTROL,0) AS USU3 , ISNULL(CONVERT(VARCHAR(10), CCI.FECHACONTROL, 103 ) , '') AS FECHA3 " & _
                 " FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO WHERE CCI.NUMCAJA = " & numcaja & " AND CCI.CODEMPRESA = " & codigo_empresa & " AND CCI.FECCIERRE = CAST(@fechaCierre AS DATETIME) "

        Try
            cnn = New SqlClient.SqlConnection
            ' The shared cnn field takes the connection, which from here on belongs to the reader
            ' returned below.
            cnn = ser.Abrir()

            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' A Nothing date becomes an empty string for the same reason as in
            ' VerificarCierreFecha: SqlClient treats a parameter valued Nothing as missing and
            ' fails the command.
            cmd.Parameters.AddWithValue("@fechaCierre", If(Fecha_cierre, ""))
            ' CloseConnection ties the connection to the reader, so this method does not release
            ' it and the caller's Close does.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' The reader goes back still positioned before its first row; the caller drives Read.
            DsRecorrerFormasCobroCierre = dr
        Catch ex As Exception
            ' After the message the function returns Nothing, which callers must test before
            ' reading.
            MsgBox(ex.ToString)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Computes the day's net balance of the caja whose NUMEROCAJA equals NumeroCaja in one SQL
    ''' expression. Sales on cash invoices, credit collections and direct ingresos are added; each
    ''' category of egreso, non-cash value received and bank deposit is subtracted. Every term is
    ''' converted with its COTIZACION1. Both inputs travel as parameters, while empCodigo is
    ''' inlined. Returns the saldo, or 0 when no caja matches or on error.
    ''' </summary>
    Public Function verificarCierreEnCeroParaInformeNuevo(empCodigo As Long, NumeroCaja As String, fecha As String) As Decimal
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        cnn = New SqlClient.SqlConnection
        ' The shared cnn field receives the connection from ser.Abrir() and keeps it until the
        ' Finally at the end hands it to ser.Cerrar.
        cnn = ser.Abrir()

        Try
            Me.sql = ""
            ' @fechaTexto is assigned to a DATETIME variable, so the text is converted once on the
            ' server, and every term compares CAST(... AS DATE), ignoring the time of day. Each
            ' term is a scalar subquery correlated to ca.NUMCAJA and wrapped in ISNULL(..., 0), so
            ' an empty category adds nothing instead of making the whole saldo NULL. Egresos whose
            ' CODTIPOEGRESO is in the fixed list 614, 615 are left out; a NULL type counts as 0
            ' and is kept. Tables are read WITH (NOLOCK), taking no shared locks.
            Me.sql = " declare @fecha as datetime	
                        set @fecha = @fechaTexto 
                        select 
                        /*ventas*/ 
                        isnull((select ISNULL(SUM((V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) * V.COTIZACION1), 0) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCOBRADAS CFC WITH (NOLOCK) ON CI.CODINGRESO = CFC.CODINGRESO 
                        INNER JOIN VENTAS V WITH (NOLOCK) ON V.CODVENTA = CFC.CODVENTA 
                        WHERE CI.TIPOINGRESO = 0 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA), 0) 
                        + 
                        /*cobros*/ 
                         ISNULL((select SUM(CO.IMPORTECOBRO * CI.COTIZACION1) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCREDITO CFC WITH (NOLOCK) ON CFC.CODINGRESO = CI.CODINGRESO  
                        INNER JOIN COBRANZAS CO WITH (NOLOCK) ON  CO.CODCOBRANZA = CFC.CODCOBRANZA  
                        And CO.MON_CODMONEDA = CFC.MON_CODMONEDA 
                        And CO.CODFORCOBRO = CFC.CODFORCOBRO  
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        + 
                        /*ingresos directos*/ 
                         ISNULL( (SELECT sum(CI.IMPORTE * CI.COTIZACION1) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1 
                        AND not exists (SELECT (CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) 
                        AND not exists (SELECT (CODINGRESO) FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = CI.CODINGRESO)), 0) 
                        - 
                        /*EGRESOS EFECTIVO */ 
                         ISNULL(( SELECT sum(CE.IMPORTE * CE.COTIZACION1) 
                        FROM CAJAEGRESOS CE WITH (NOLOCK) 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CE.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'EFE' 
                        AND ISNULL(CE.CODTIPOEGRESO, 0) NOT IN (614, 615) 
                        AND CE.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CE.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ce.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                         /*EGRESOS OTROS VALORES */ 
                        ISNULL((SELECT sum(CE.IMPORTE * CE.COTIZACION1) 
                        FROM TIPOFORMACOBRO TF WITH (NOLOCK) 
                        INNER JOIN CAJAEGRESOS CE WITH (NOLOCK) ON TF.CODFORCOBRO = CE.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO <> 'EFE' AND CE.CODEMPRESA = " & empCodigo & " 
                        AND ISNULL(CE.CODTIPOEGRESO, 0) NOT IN (614, 615) 
                        AND CAST(CE.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ce.NUMCAJA = ca.NUMCAJA ),0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO TARJETA */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT sum(CF.IMPORTE * CF.COTIZACION1) 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        INNER JOIN CAJAINGRESOS CI WITH (NOLOCK) ON  CI.CODINGRESO = CF.CODINGRESO 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CF.CODFORCOBRO 
                        WHERE  TF.NUMFORCOBRO = 'TAR' 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUE DIFERIDO */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT sum(CF.IMPORTE * CF.COTIZACION1) 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join CAJACHEQUESRECIBIDOS CT WITH (NOLOCK) on CT.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        and CT.CODFORMACOBRO = CF.CODFORMACOBRO 
                        WHERE TF.NUMFORCOBRO = 'CHE' 
                        AND CT.FECHAVCTO > CI.FECHAPROCESO 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA  ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUE */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE PAGO EXPRESS EN CAJA */ 
                         ISNULL(( SELECT sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME 
                        FROM TIPOFORMACOBRO TF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODFORCOBRO = TF.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'CHE' 
                        AND not exists (SELECT CODINGRESO FROM CAJAFORMACOBRO WITH (NOLOCK) where CODINGRESO = CI.CODINGRESO ) 
                        AND NOT exists (SELECT CODINGRESO FROM CAJAFACTURASCREDITO WITH (NOLOCK) where CODINGRESO  = CI.CODINGRESO) 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO 10/01/2012 -GOMEZ-*/ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT SUM(CNC.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFORMACOBRO CF WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        inner join CAJANOTACREDITO CNC WITH (NOLOCK) on CNC.CODINGRESO = CI.CODINGRESO and CNC.CODFORCOBRO = TF.CODFORCOBRO and CNC.CODFORMACOBRO = CF.CODFORMACOBRO 
                        WHERE  TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO RETENCION */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                        ISNULL((SELECT sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'RET' AND CI.CODEMPRESA = " & empCodigo & "  
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO OTRAS FORMAS DISTINTAS A EFE,CHE,NC,TAR,RET */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL((SELECT sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFORMACOBRO CF WITH (NOLOCK) ON CI.CODINGRESO = CF.CODINGRESO 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CF.CODFORCOBRO  
                        WHERE  TF.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'TAR', 'NC', 'RET') 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO RETENCION Y OTROS DEFINIDOS */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                        ISNULL((SELECT sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CI.CODFORCOBRO 
                        inner join CAJAFACTURASCREDITO cfc WITH (NOLOCK) on cfc.CODINGRESO = CI.CODINGRESO 
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND TF.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'TAR', 'NC') 
                        AND CI.TIPOINGRESO = 1 
                        AND exists (SELECT (CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO)), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO TARJETA */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                         ISNULL(( SELECT sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFACTURASCREDITO CFC WITH (NOLOCK) on CFC.CODINGRESO = CI.CODINGRESO 
                        inner join COBRANZAS V WITH (NOLOCK) on CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        inner join TARJETA CNC WITH (NOLOCK) on  CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = V.CODFORCOBRO 
                        WHERE  TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1 ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUES DIFERIDOS */ 
                         ISNULL(( SELECT sum(CNC.IMPORTE * CNC.COTIZACION1) AS IMPORTEINFORME   
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFACTURASCREDITO CFC WITH (NOLOCK) on CFC.CODINGRESO = CI.CODINGRESO  
                        inner join COBRANZAS V WITH (NOLOCK) on CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        inner join CHEQUERECIBIDO CNC WITH (NOLOCK) on CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = V.CODFORCOBRO  
                        WHERE TF.NUMFORCOBRO = 'CHE'  
                        AND cnc.FECHAVCTO > CI.FECHAPROCESO  
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA  
                        AND CI.TIPOINGRESO = 1), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                        isnull(( SELECT sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCREDITO CFC WITH (NOLOCK) ON CFC.CODINGRESO = CI.CODINGRESO  
                        INNER JOIN COBRANZAS V WITH (NOLOCK) ON CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = V.CODFORCOBRO 
                        INNER JOIN NOTACREDITO CNC WITH (NOLOCK) ON CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        WHERE TF.NUMFORCOBRO = 'NC' 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1), 0) 
                        - 
                        ISNULL(( SELECT sum(((CR.EFECTIVO + cr.IMPORTE)) * CR.COTIZACION1) AS IMPORTEINFORME 
                        FROM CREDITOS CR WITH (NOLOCK) 
                        INNER JOIN CUENTABANCARIA CB WITH (NOLOCK) ON CR.NUMCUENTA=CB.NUMCUENTA AND CR.CODBANCO = CB.CODBANCO  
                        WHERE CB.CODEMPRESA = " & empCodigo & " 
                        AND CR.NUMCAJA = ca.NUMCAJA   
                        AND cast(CR.FECHAVENTA as date) = cast(@fecha as date)), 0) 
                        as saldo 
                        from CAJA ca 
                        where ca.NUMEROCAJA = @numeroCaja"

            ' Same second call to ser.Abrir, with the connection already obtained, as in
            ' verificarCierreEnCero.
            Call ser.Abrir(cnn)

            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' An empty string replaces Nothing so the parameter counts as supplied. The server
            ' then converts it to its base datetime value, and only movements on that day would be
            ' counted.
            cmd.Parameters.AddWithValue("@fechaTexto", If(fecha, ""))
            ' Matched against ca.NUMEROCAJA; the subqueries then correlate on that caja's NUMCAJA
            ' key.
            cmd.Parameters.AddWithValue("@numeroCaja", If(NumeroCaja, ""))
            ' Timeout in seconds, set well above SqlCommand's 30-second default because of the
            ' many correlated subqueries.
            cmd.CommandTimeout = 300000
            ' Opened without CloseConnection; the Finally below releases the connection through
            ' ser.Cerrar.
            dr = cmd.ExecuteReader

        Catch ex As Exception
            ' dr is a local that is still Nothing when ExecuteReader did not run. dr.Read below
            ' then throws, and that Catch returns 0.
            MsgBox(ex.ToString)
        End Try

        Try
            ' Starts at 0, which is the result when no CAJA row has the given NUMEROCAJA.
            Dim Saldo As Decimal
            ' The query yields one row per CAJA row with that NUMEROCAJA. If several share it, the
            ' loop keeps the saldo of the last one read.
            While dr.Read

                ' The column is aliased in lower case, and SqlDataReader falls back to a
                ' case-insensitive name match, so SALDO finds it. The value is never NULL because
                ' every term is wrapped in ISNULL. For example, sales 1,000,000 plus collections
                ' 200,000 minus card values 300,000 and deposits 900,000 gives 0.
                Saldo = dr("SALDO")
            End While

            ' The reader is closed before returning; the connection goes back in the Finally.
            dr.Close()
            ' A positive saldo means ingresos exceed the values and deposits taken out; a negative
            ' one means the reverse.
            Return Saldo
        Catch ex As Exception
            ' Shows only the message text and returns 0, which is also what a balanced caja
            ' returns, so callers cannot separate the two.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ha ocurrido un error...!!!")
            Return 0
        Finally
            ' Runs on every path, including the early Return statements above, and releases cnn
            ' through ser.Cerrar.
            Call ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Computes the same kind of single-row daily saldo for the caja numbered NumeroCaja, with the
    ''' same parameters, return value and error handling as verificarCierreEnCeroParaInformeNuevo.
    ''' The difference is its other-values egresos term, which picks rows by CE.FECHAMOVIMIENTO
    ''' instead of CE.FECHAPROCESO, so a non-cash egreso is counted on the day held in that column.
    ''' </summary>
    Public Function verificarCierreEnCeroParaInformeNuevo_ALT06062022(empCodigo As Long, NumeroCaja As String, fecha As String) As Decimal
        Dim cmd As New SqlClient.SqlCommand
        ' Local reader, Nothing until ExecuteReader succeeds; its state decides whether the
        ' reading Try below can proceed.
        Dim dr As SqlClient.SqlDataReader

        cnn = New SqlClient.SqlConnection
        ' Connection from ser.Abrir() kept in the shared cnn field and released in the final
        ' Finally.
        cnn = ser.Abrir()

        Try
            Me.sql = ""
            ' Sign layout of the expression: ventas, cobros and ingresos directos enter with +,
            ' and every later ISNULL term with −. For cash-sale ingresos, card, cheque,
            ' credit-note, retention and other forms come from CAJAFORMACOBRO. For credit
            ' collections they come from COBRANZAS joined to its TARJETA, CHEQUERECIBIDO or
            ' NOTACREDITO rows. Deposits subtract EFECTIVO + IMPORTE of CREDITOS dated by
            ' FECHAVENTA. The cash and other-values egresos terms skip CODTIPOEGRESO 614 and 615.
            Me.sql = " declare @fecha as datetime	
                        set @fecha = @fechaTexto 
                        select 
                        /*ventas*/ 
                        isnull((select ISNULL(SUM((V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) * V.COTIZACION1), 0) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCOBRADAS CFC WITH (NOLOCK) ON CI.CODINGRESO = CFC.CODINGRESO 
                        INNER JOIN VENTAS V WITH (NOLOCK) ON V.CODVENTA = CFC.CODVENTA 
                        WHERE CI.TIPOINGRESO = 0 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA), 0) 
                        + 
                        /*cobros*/ 
                         ISNULL((select SUM(CO.IMPORTECOBRO * CI.COTIZACION1) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCREDITO CFC WITH (NOLOCK) ON CFC.CODINGRESO = CI.CODINGRESO  
                        INNER JOIN COBRANZAS CO WITH (NOLOCK) ON  CO.CODCOBRANZA = CFC.CODCOBRANZA  
                        And CO.MON_CODMONEDA = CFC.MON_CODMONEDA 
                        And CO.CODFORCOBRO = CFC.CODFORCOBRO  
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        + 
                        /*ingresos directos*/ 
                         ISNULL( (SELECT sum(CI.IMPORTE * CI.COTIZACION1) 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1 
                        AND not exists (SELECT (CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) 
                        AND not exists (SELECT (CODINGRESO) FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = CI.CODINGRESO)), 0) 
                        - 
                        /*EGRESOS EFECTIVO */ 
                         ISNULL(( SELECT sum(CE.IMPORTE * CE.COTIZACION1) 
                        FROM CAJAEGRESOS CE WITH (NOLOCK) 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CE.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'EFE' 
                        AND ISNULL(CE.CODTIPOEGRESO, 0) NOT IN (614, 615) 
                        AND CE.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CE.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ce.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                         /*EGRESOS OTROS VALORES */ 
                        ISNULL((SELECT sum(CE.IMPORTE * CE.COTIZACION1) 
                        FROM TIPOFORMACOBRO TF WITH (NOLOCK) 
                        INNER JOIN CAJAEGRESOS CE WITH (NOLOCK) ON TF.CODFORCOBRO = CE.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO <> 'EFE' AND CE.CODEMPRESA = " & empCodigo & " 
                        AND ISNULL(CE.CODTIPOEGRESO, 0) NOT IN (614, 615) 
                        AND CAST(CE.FECHAMOVIMIENTO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ce.NUMCAJA = ca.NUMCAJA ),0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO TARJETA */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT sum(CF.IMPORTE * CF.COTIZACION1) 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        INNER JOIN CAJAINGRESOS CI WITH (NOLOCK) ON  CI.CODINGRESO = CF.CODINGRESO 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CF.CODFORCOBRO 
                        WHERE  TF.NUMFORCOBRO = 'TAR' 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUE DIFERIDO */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT sum(CF.IMPORTE * CF.COTIZACION1) 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join CAJACHEQUESRECIBIDOS CT WITH (NOLOCK) on CT.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        and CT.CODFORMACOBRO = CF.CODFORMACOBRO 
                        WHERE TF.NUMFORCOBRO = 'CHE' 
                        AND CT.FECHAVCTO > CI.FECHAPROCESO 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA  ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUE */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE PAGO EXPRESS EN CAJA */ 
                         ISNULL(( SELECT sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME 
                        FROM TIPOFORMACOBRO TF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODFORCOBRO = TF.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'CHE' 
                        AND not exists (SELECT CODINGRESO FROM CAJAFORMACOBRO WITH (NOLOCK) where CODINGRESO = CI.CODINGRESO ) 
                        AND NOT exists (SELECT CODINGRESO FROM CAJAFACTURASCREDITO WITH (NOLOCK) where CODINGRESO  = CI.CODINGRESO) 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO 10/01/2012 -GOMEZ-*/ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL(( SELECT SUM(CNC.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFORMACOBRO CF WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        inner join CAJANOTACREDITO CNC WITH (NOLOCK) on CNC.CODINGRESO = CI.CODINGRESO and CNC.CODFORCOBRO = TF.CODFORCOBRO and CNC.CODFORMACOBRO = CF.CODFORMACOBRO 
                        WHERE  TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND Ci.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO RETENCION */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                        ISNULL((SELECT sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAFORMACOBRO CF WITH (NOLOCK) 
                        inner join CAJAINGRESOS CI WITH (NOLOCK) on CI.CODINGRESO = CF.CODINGRESO 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CF.CODFORCOBRO 
                        WHERE TF.NUMFORCOBRO = 'RET' AND CI.CODEMPRESA = " & empCodigo & "  
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO OTRAS FORMAS DISTINTAS A EFE,CHE,NC,TAR,RET */ 
                        /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ 
                         ISNULL((SELECT sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFORMACOBRO CF WITH (NOLOCK) ON CI.CODINGRESO = CF.CODINGRESO 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = CF.CODFORCOBRO  
                        WHERE  TF.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'TAR', 'NC', 'RET') 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO RETENCION Y OTROS DEFINIDOS */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                        ISNULL((SELECT sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = CI.CODFORCOBRO 
                        inner join CAJAFACTURASCREDITO cfc WITH (NOLOCK) on cfc.CODINGRESO = CI.CODINGRESO 
                        WHERE CI.CODEMPRESA = " & empCodigo & " 
                        AND CAST(CI.FECHAPROCESO AS DATE) = CAST(@fecha AS DATE) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND TF.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'TAR', 'NC') 
                        AND CI.TIPOINGRESO = 1 
                        AND exists (SELECT (CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO)), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO TARJETA */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                         ISNULL(( SELECT sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFACTURASCREDITO CFC WITH (NOLOCK) on CFC.CODINGRESO = CI.CODINGRESO 
                        inner join COBRANZAS V WITH (NOLOCK) on CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        inner join TARJETA CNC WITH (NOLOCK) on  CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = V.CODFORCOBRO 
                        WHERE  TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1 ), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO CHEQUES DIFERIDOS */ 
                         ISNULL(( SELECT sum(CNC.IMPORTE * CNC.COTIZACION1) AS IMPORTEINFORME   
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        inner join CAJAFACTURASCREDITO CFC WITH (NOLOCK) on CFC.CODINGRESO = CI.CODINGRESO  
                        inner join COBRANZAS V WITH (NOLOCK) on CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        inner join CHEQUERECIBIDO CNC WITH (NOLOCK) on CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        inner join TIPOFORMACOBRO TF WITH (NOLOCK) on TF.CODFORCOBRO = V.CODFORCOBRO  
                        WHERE TF.NUMFORCOBRO = 'CHE'  
                        AND cnc.FECHAVCTO > CI.FECHAPROCESO  
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA  
                        AND CI.TIPOINGRESO = 1), 0) 
                        - 
                        /*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO */ 
                        /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ 
                        isnull(( SELECT sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME 
                        FROM CAJAINGRESOS CI WITH (NOLOCK) 
                        INNER JOIN CAJAFACTURASCREDITO CFC WITH (NOLOCK) ON CFC.CODINGRESO = CI.CODINGRESO  
                        INNER JOIN COBRANZAS V WITH (NOLOCK) ON CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA 
                        INNER JOIN TIPOFORMACOBRO TF WITH (NOLOCK) ON TF.CODFORCOBRO = V.CODFORCOBRO 
                        INNER JOIN NOTACREDITO CNC WITH (NOLOCK) ON CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA 
                        WHERE TF.NUMFORCOBRO = 'NC' 
                        AND CI.CODEMPRESA = " & empCodigo & " 
                        AND cast(CI.FECHAPROCESO as date) = cast(@fecha as date) 
                        AND CI.NUMCAJA = ca.NUMCAJA 
                        AND CI.TIPOINGRESO = 1), 0) 
                        - 
                        ISNULL(( SELECT sum(((CR.EFECTIVO + cr.IMPORTE)) * CR.COTIZACION1) AS IMPORTEINFORME 
                        FROM CREDITOS CR WITH (NOLOCK) 
                        INNER JOIN CUENTABANCARIA CB WITH (NOLOCK) ON CR.NUMCUENTA=CB.NUMCUENTA AND CR.CODBANCO = CB.CODBANCO  
                        WHERE CB.CODEMPRESA = " & empCodigo & " 
                        AND CR.NUMCAJA = ca.NUMCAJA   
                        AND cast(CR.FECHAVENTA as date) = cast(@fecha as date)), 0) 
                        as saldo 
                        from CAJA ca 
                        where ca.NUMEROCAJA = @numeroCaja"

            ' ser.Abrir receives the already obtained connection again before the command is
            ' bound.
            Call ser.Abrir(cnn)

            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' A Nothing date is sent as an empty string so SqlClient does not treat the parameter
            ' as missing.
            cmd.Parameters.AddWithValue("@fechaTexto", If(fecha, ""))
            ' The caja number is compared as text with ca.NUMEROCAJA; Nothing becomes an empty
            ' string, which matches only a caja whose NUMEROCAJA is empty.
            cmd.Parameters.AddWithValue("@numeroCaja", If(NumeroCaja, ""))
            ' Generous timeout in seconds for the long correlated expression.
            cmd.CommandTimeout = 300000
            ' The reader does not own the connection; ser.Cerrar in the Finally releases it.
            dr = cmd.ExecuteReader

        Catch ex As Exception
            ' Shows the full exception. Control then reaches the reading Try, where a reader that
            ' was never set makes Read throw and the result becomes 0.
            MsgBox(ex.ToString)
        End Try

        Try
            ' Default 0 stands when no caja row matches.
            Dim Saldo As Decimal
            ' One row per matching CAJA; with duplicates, the last saldo read wins.
            While dr.Read

                ' The lower-case alias saldo is found through SqlDataReader's case-insensitive
                ' fallback, and the ISNULL wrapping keeps the value from being NULL.
                Saldo = dr("SALDO")
            End While

            ' The reader is closed before the value is returned.
            dr.Close()
            ' Signed result: positive when ingresos exceed outflows, negative otherwise.
            Return Saldo
        Catch ex As Exception
            ' Any reading failure yields 0, indistinguishable from a balanced day.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ha ocurrido un error...!!!")
            Return 0
        Finally
            ' Releases the connection through ser.Cerrar on every path.
            Call ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns the signed difference between ingresos and outflows selected by the three condition
    ''' fragments, computed from per-branch totals rather than detail rows: ingreso tags 1, 2 and 4
    ''' minus tags 5, 9, 10, 11 and 13. Nothing is rounded. Its other-values egresos branch excludes
    ''' the fixed CODTIPOEGRESO list 614, 615, while its cash egresos branch has no type filter.
    ''' Returns 0 when balanced and also on a reading error.
    ''' </summary>
    Public Function verificarCierreEnCeroParaInforme(ByVal empCodigo As Long, _
                            ByVal condicionesIngreso As String, _
                             ByVal condicionesEgreso As String, _
                             ByVal condicionesDepositos As String) As Decimal

        Dim cmd As New SqlClient.SqlCommand
        ' Local reader, Nothing until the query runs; the loop below depends on it being set.
        Dim dr As SqlClient.SqlDataReader
        cnn = New SqlClient.SqlConnection
        ' Connection from ser.Abrir() stored in the shared cnn and given back in the Finally.
        cnn = ser.Abrir()

        Try
            Me.sql = ""

            ' Uses the same branch tags as the detail union of verificarCierreEnCero, but each
            ' branch returns only MOVIMIENTO, IMPORTE and IMPORTEINFORME as aggregates. A branch
            ' without GROUP BY always yields one row, with NULL sums when nothing matches; only
            ' tag 1 wraps its sums in ISNULL. The grouped branches (tag 2 per CODCOBRANZA, the
            ' cash-sale credit notes per note) yield one row per group and none when empty.
            ' Deposits sum EFECTIVO + IMPORTE together. The condition fragments follow the same
            ' alias rules as in verificarCierreEnCero.
            Me.sql = "/*INGRESOS */ " & vbCrLf & _
                        " /*FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                        " SELECT 1 AS MOVIMIENTO,  " & vbCrLf & _
                        "isnull((sum(V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO)), 0) AS IMPORTE, " & vbCrLf & _
                        " ISNULL(SUM((V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) * V.COTIZACION1), 0) AS IMPORTEINFORME " & vbCrLf & _
                        " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                        " CLIENTES CL " & vbCrLf & _
                        " WHERE  CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                        " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                        " AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                        " AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                        " AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                        " AND CI.TIPOINGRESO = 0 " & vbCrLf & _
                        " AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                        " UNION ALL " & vbCrLf & _
                        " /*INGRESOS */ " & vbCrLf & _
                        " /*INGRESOS  POR COBRANZAS CREDITOS*/ " & vbCrLf & _
                        " /*modificado en fecha 02/11/2010*/ " & vbCrLf & _
                        " SELECT 2 AS MOVIMIENTO,  " & vbCrLf & _
                        " SUM(CO.IMPORTECOBRO) AS IMPORTE, SUM(CO.IMPORTECOBRO * CI.COTIZACION1) AS IMPORTEINFORME  " & vbCrLf & _
                        " FROM CAJAINGRESOS CI" & vbCrLf & _
                        "  INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & vbCrLf & _
                        "  LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                        "  INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA" & vbCrLf & _
                        "  INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                        "  INNER JOIN CAJAFACTURASCREDITO CFC ON CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                        "  INNER JOIN COBRANZAS CO ON" & vbCrLf & _
                        " CO.CODCOBRANZA = CFC.CODCOBRANZA And CO.MON_CODMONEDA = CFC.MON_CODMONEDA And CO.CODFORCOBRO = CFC.CODFORCOBRO" & vbCrLf & _
                        " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & vbCrLf & _
                        " GROUP BY CO.CODCOBRANZA" & vbCrLf & _
                        " " & vbCrLf & _
                         "UNION ALL" & vbCrLf & _
                         "/*INGRESOS DIRECTOS */ " & vbCrLf & _
                         "SELECT 4 AS MOVIMIENTO, " & vbCrLf & _
                         " " & vbCrLf & _
                         " sum(CI.IMPORTE) AS IMPORTE, sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         "FROM CAJAINGRESOS CI " & vbCrLf & _
                         " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                         " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                         "WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                         "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) = 0 " & vbCrLf & _
                         "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = CI.CODINGRESO) = 0 " & vbCrLf & _
                         "UNION ALL " & vbCrLf & _
                         "/*EGRESOS EFECTIVO */ " & vbCrLf & _
                         " SELECT 5 AS MOVIMIENTO, " & vbCrLf & _
                         " sum(CE.IMPORTE) AS IMPORTE, sum(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAEGRESOS CE " & vbCrLf & _
                         " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                         " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                         " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
                         " WHERE TF.NUMFORCOBRO = 'EFE' AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS OTROS VALORES */ " & vbCrLf & _
                         "SELECT 9 AS MOVIMIENTO, " & vbCrLf & _
                         " sum(CE.IMPORTE) AS IMPORTE, sum(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAEGRESOS CE " & vbCrLf & _
                         " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                         " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & vbCrLf & _
                         " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
                         " WHERE TF.NUMFORCOBRO <> 'EFE' " & vbCrLf & _
                         " AND ISNULL(CE.CODTIPOEGRESO, 0) NOT IN (614, 615) " & vbCrLf & _
                         " AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & vbCrLf & _
                         "UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO TARJETA */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO, " & vbCrLf & _
                         " sum(CF.IMPORTE) AS IMPORTE, sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                         " CAJAFORMACOBRO CF, CAJATARJETAS CT, TIPOTARJETA TT, " & vbCrLf & _
                         " TIPOFORMACOBRO TF " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                         " AND CT.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & vbCrLf & _
                         " AND CT.CODTARJETA = TT.CODTARJETA " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO CHEQUE DIFERIDO */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO,   " & vbCrLf & _
                         " sum(CF.IMPORTE) AS IMPORTE, sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                         " CAJAFORMACOBRO CF, CAJACHEQUESRECIBIDOS CT, BANCO TT, " & vbCrLf & _
                         " TIPOFORMACOBRO TF " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                         " AND CT.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & vbCrLf & _
                         " AND CT.CODBANCO = TT.CODBANCO " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'CHE' AND CT.FECHAVCTO > CI.FECHAPROCESO AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO CHEQUE */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR COBRANZAS DE PAGO EXPRESS EN CAJA */ " & vbCrLf & _
                         " SELECT 11 AS MOVIMIENTO,  " & vbCrLf & _
                         " sum(CI.IMPORTE) AS IMPORTE, sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                         " TIPOFORMACOBRO TF, TIPOEGRESO TE " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                         " AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'CHE' AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFORMACOBRO) AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFACTURASCREDITO) " & vbCrLf & _
                         " AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO 10/01/2012 -GOMEZ-*/ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                         " SELECT 10 AS MOVIMIENTO,   " & vbCrLf & _
                         " MAX(CNC.IMPORTE) AS IMPORTE, MAX(CNC.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                         " CAJAFORMACOBRO CF, " & vbCrLf & _
                         " TIPOFORMACOBRO TF, CAJANOTACREDITO CNC, CLIENTES CL " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                         " AND CNC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                         " AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                         " AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                         " AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " GROUP BY CNC.CODINGRESO, CNC.NUMNOTACREDITO " & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO RETENCION */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO,  " & vbCrLf & _
                         " sum(CF.IMPORTE) AS IMPORTE, sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                         " CAJAFORMACOBRO CF, " & vbCrLf & _
                         " TIPOFORMACOBRO TF, CLIENTES CL " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                         " AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                         " AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                         " AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'RET' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO OTRAS FORMAS DISTINTAS A EFE,CHE,NC,TAR,RET */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO,   " & vbCrLf & _
                         " sum(CF.IMPORTE) AS IMPORTE, sum(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & vbCrLf & _
                         " CAJAFORMACOBRO CF, " & vbCrLf & _
                         " TIPOFORMACOBRO TF,  CLIENTES CL " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND CI.CODINGRESO = CF.CODINGRESO " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CF.CODFORCOBRO " & vbCrLf & _
                         " AND CI.CODINGRESO = CFC.CODINGRESO " & vbCrLf & _
                         " AND V.CODVENTA = CFC.CODVENTA " & vbCrLf & _
                         " AND V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                         " AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC' AND TF.NUMFORCOBRO <> 'RET') AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " " & vbCrLf & _
                         " /*EGRESOS DE VALORES POR COBRANZAS */ " & vbCrLf & _
                         " " & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO RETENCION Y OTROS DEFINIDOS */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO, " & vbCrLf & _
                         " sum(CI.IMPORTE) AS IMPORTE, sum(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & vbCrLf & _
                         " TIPOFORMACOBRO TF " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND TF.CODFORCOBRO = CI.CODFORCOBRO " & vbCrLf & _
                         " AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC') " & vbCrLf & _
                         " AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                         " AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) > 0 " & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO TARJETA */ " & vbCrLf & _
                         " /*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                         " SELECT 9 AS MOVIMIENTO,   " & vbCrLf & _
                         " sum(V.IMPORTECOBRO) AS IMPORTE, sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & vbCrLf & _
                         " TIPOFORMACOBRO TF, TARJETA CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC, TIPOTARJETA TT " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         " AND TF.CODFORCOBRO = V.CODFORCOBRO " & vbCrLf & _
                         " AND CL.CODCLIENTE = V.CODCLIENTE " & vbCrLf & _
                         " AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & vbCrLf & _
                         " AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         " AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                         " AND CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                         " AND CNC.CODTARJETA = TT.CODTARJETA " & vbCrLf & _
                         " AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                         " UNION ALL " & vbCrLf & _
                         " /*EGRESOS DE FORMA DE COBRO CHEQUES DIFERIDOS */ " & vbCrLf & _
                         "  SELECT 9 AS MOVIMIENTO, " & vbCrLf & _
                         " sum(CNC.IMPORTE) AS IMPORTE, sum(CNC.IMPORTE * CNC.COTIZACION1) AS IMPORTEINFORME   " & vbCrLf & _
                         " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, BANCO B, " & vbCrLf & _
                         " TIPOFORMACOBRO TF,  " & vbCrLf & _
                         "  CHEQUERECIBIDO CNC,  " & vbCrLf & _
                         "  CLIENTES CL  , CAJAFACTURASCREDITO CFC  " & vbCrLf & _
                         " WHERE CI.NUMCAJA = C.NUMCAJA   " & vbCrLf & _
                         " AND CI.CODMONEDA = M.CODMONEDA   " & vbCrLf & _
                         " AND TF.CODFORCOBRO = V.CODFORCOBRO   " & vbCrLf & _
                         "  AND CL.CODCLIENTE = V.CODCLIENTE   AND CNC.CODBANCO = B.CODBANCO " & vbCrLf & _
                         "  AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA   " & vbCrLf & _
                         " AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                         "  AND TF.NUMFORCOBRO = 'CHE'  AND cnc.FECHAVCTO > CI.FECHAPROCESO  " & vbCrLf & _
                         "  AND CI.CODEMPRESA =  " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         "  AND CI.TIPOINGRESO = 1   " & vbCrLf & _
                         "  AND CFC.CODINGRESO = CI.CODINGRESO  " & vbCrLf & _
                         "  AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA   " & vbCrLf & _
                         "UNION ALL " & vbCrLf & _
                         "/*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO */ " & vbCrLf & _
                         "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & vbCrLf & _
                         "SELECT 10 AS MOVIMIENTO,   " & vbCrLf & _
                         "sum(V.IMPORTECOBRO) AS IMPORTE, sum(V.IMPORTECOBRO * V.COTIZACION1) AS IMPORTEINFORME" & vbCrLf & _
                         "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & vbCrLf & _
                         "TIPOFORMACOBRO TF, NOTACREDITO CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC " & vbCrLf & _
                         "WHERE CI.NUMCAJA = C.NUMCAJA " & vbCrLf & _
                         "AND CI.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                         "AND TF.CODFORCOBRO = V.CODFORCOBRO " & vbCrLf & _
                         "AND CL.CODCLIENTE = V.CODCLIENTE " & vbCrLf & _
                         "AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & vbCrLf & _
                         "AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & vbCrLf & _
                         "AND CI.TIPOINGRESO = 1 " & vbCrLf & _
                         "AND CFC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                         "AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & vbCrLf & _
                         " " & vbCrLf & _
                         " " & vbCrLf & _
                         "UNION ALL " & vbCrLf & _
                         "/*DEPOSITOS DEL DIA */ " & vbCrLf & _
                         " SELECT 13 AS MOVIMIENTO, " & vbCrLf & _
                         " sum((CR.EFECTIVO + cr.IMPORTE)) AS IMPORTE, " & vbCrLf & _
                         " sum(((CR.EFECTIVO + cr.IMPORTE)) * CR.COTIZACION1) AS IMPORTEINFORME " & vbCrLf & _
                         " FROM CREDITOS CR " & vbCrLf & _
                         " INNER JOIN CUENTABANCARIA CB ON CR.NUMCUENTA=CB.NUMCUENTA AND CR.CODBANCO = CB.CODBANCO " & vbCrLf & _
                         " INNER JOIN MONEDA M ON CB.CODMONEDA=M.CODMONEDA " & vbCrLf & _
                         " INNER JOIN BANCO B ON CB.CODBANCO=B.CODBANCO " & vbCrLf & _
                         " INNER JOIN TIPOCREDITO TC ON TC.CODTIPOCREDITO=CR.CODTIPOCREDITO " & vbCrLf & _
                         " INNER JOIN CAJA C ON CR.NUMCAJA = C.NUMCAJA  " & vbCrLf & _
                         " WHERE  CB.CODEMPRESA = " & empCodigo & "  " & condicionesDepositos & vbCrLf & _
                         " ORDER BY MOVIMIENTO "

            ' The same Abrir call on the existing connection precedes binding, as in the other
            ' summing methods.
            Call ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' Timeout in seconds, raised above SqlCommand's 30-second default for the aggregated
            ' union.
            cmd.CommandTimeout = 300000
            ' The reader does not own the connection; ser.Cerrar in the Finally releases it after
            ' dr.Close.
            dr = cmd.ExecuteReader
        Catch ex As Exception
            ' After the message, the reading Try still runs. A reader that was never set makes
            ' Read throw there, and the result becomes 0.
            MsgBox(ex.ToString)
        End Try
        Try
            Dim salida As Decimal = 0
            Dim entrada As Decimal = 0
            ' Receives salida − entrada once all rows are read.
            Dim Saldo As Decimal = 0
            ' Holds the current row's IMPORTEINFORME after NULL has been replaced by 0.
            Dim importeMov As Decimal
            While dr.Read
                ' Aggregate branches with no matching rows return NULL sums. Treating them as 0
                ' stops an empty category from failing the Decimal assignment and aborting the
                ' whole balance.
                If IsDBNull(dr.Item("IMPORTEINFORME")) Then
                    importeMov = 0
                Else
                    importeMov = dr.Item("IMPORTEINFORME")
                End If
                ' The Case labels must match the integer tags in the query; a tag without a Case
                ' is read but counted nowhere.
                Select Case dr.Item("MOVIMIENTO")
                    Case 1
                        ' Tag 1: total of cash-sale invoices, already multiplied by each sale's
                        ' COTIZACION1 in the SQL.
                        salida = salida + importeMov
                    Case 2
                        ' Tag 2: one row per CODCOBRANZA, each already summed in the SQL, so
                        ' several rows may add up here.
                        salida = salida + importeMov
                    Case 4
                        ' Tag 4: direct ingresos that have no credit or cash invoice link.
                        salida = salida + importeMov
                    Case 5
                        ' Tag 5: cash egresos, placed on the entrada side.
                        entrada = entrada + importeMov
                    Case 9
                        ' Tag 9: every non-cash value branch adds here, one summary row each.
                        entrada = entrada + importeMov
                    Case 10
                        ' Tag 10: credit notes. The cash-sale branch gives the MAX per note, and
                        ' the credit-collection branch gives a single sum.
                        entrada = entrada + importeMov
                    Case 11
                        ' Tag 11: cheque ingresos that have no payment-form or credit-invoice
                        ' rows.
                        entrada = entrada + importeMov
                    Case 13
                        ' Tag 13: deposits, with cash and the other amount already summed together
                        ' in IMPORTEINFORME.
                        entrada = entrada + importeMov
                End Select
            End While
            ' Closed before the result is computed; the connection is released in the Finally.
            dr.Close()
            ' A positive Saldo means ingresos exceed outflows. For example, salida 1,250,000 and
            ' entrada 1,200,000 give 50,000, and equal totals give 0.
            Saldo = salida - entrada
            ' Either branch returns Saldo, so a balanced caja yields 0 and an unbalanced one
            ' yields the signed difference.
            If ((salida - entrada) = 0) Then
                verificarCierreEnCeroParaInforme = Saldo
            Else
                verificarCierreEnCeroParaInforme = Saldo
            End If
        Catch ex As Exception
            ' A reading failure shows its message and returns 0, the same value a balanced caja
            ' produces.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ha ocurrido un error...!!!")
            Return 0
        Finally
            ' Gives the connection back through ser.Cerrar on every path.
            Call ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the union selected by the three condition fragments holds at least one
    ''' ingreso or outflow row with a nonzero CODIGO. It adds the CODIGO identifiers instead of
    ''' amounts: ingreso tags 1, 2 and 4 feed salida, and tags 5, 9, 10 and 11 feed entrada. Only
    ''' the both-zero test matters, so the sums act as a presence check. Deposit rows (tag 13) add
    ''' nothing, so a selection holding only deposits returns False. Errors also give False.
    ''' </summary>
    Public Function verificarMovimiento(ByVal empCodigo As Long, _
                                        ByVal condicionesIngreso As String, _
                                        ByVal condicionesEgreso As String, _
                                        ByVal condicionesDepositos As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        ' Connection from ser.Abrir() kept in cnn and released in the Finally after the sums.
        cnn = ser.Abrir()
        Try
            Me.sql = ""
            ' Same branch layout and tags as the union in verificarCierreEnCero, with fewer
            ' NOAFECTAARQUEO filters. The pieces are joined without line breaks, relying on the
            ' spaces inside each fragment. A condition fragment must therefore not end in a --
            ' line comment, which would swallow every branch after it. The same alias rules apply:
            ' CI, C and M for ingresos, CE and C for egresos, and CR, CB, M, B, TC and C for
            ' deposits.
            Me.sql = "/*INGRESOS */ " & _
                    "/*FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                    "SELECT 1 AS MOVIMIENTO,  CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & _
                    "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                    "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                    "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                    "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                    "'' AS TIPO , V.NUMVENTA AS CONCEPTO, " & _
                    "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                    "(V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) AS IMPORTE, (V.TOTALEXENTA+V.TOTALGRAVADA+V.TOTALIVA-V.TOTALDESCUENTO) * V.COTIZACION1 AS IMPORTEINFORME, " & _
                    " 0 AS IMPORTECHEQUE1, " & _
                    " 0 AS IMPORTECHEQUE2, " & _
                    " 0 AS IMPORTECHEQUE1INFORME, " & _
                    " 0 AS IMPORTECHEQUE2INFORME, " & _
                    " '' AS DESBANCO1, " & _
                    " '' AS DESBANCO2, " & _
                    " '' AS LIBRADOR1, " & _
                    " '' AS LIBRADOR2, " & _
                    " '' AS NUMCHEQUE1, " & _
                    " '' AS NUMCHEQUE2, " & _
                    " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                    "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & _
                    "CLIENTES CL " & _
                    "WHERE  CI.NUMCAJA = C.NUMCAJA " & _
                    "AND CI.CODMONEDA = M.CODMONEDA " & _
                    "AND CI.CODINGRESO = CFC.CODINGRESO " & _
                    "AND V.CODVENTA = CFC.CODVENTA " & _
                    "AND V.CODCLIENTE = CL.CODCLIENTE " & _
                    "AND CI.TIPOINGRESO = 0 " & _
                    "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                    "UNION ALL " & _
                    "/*INGRESOS */ " & _
                    "/*INGRESOS  POR COBRANZAS CREDITOS*/ " & _
                    "/*modificado en fecha 02/11/2010*/ " & _
                    " SELECT 2 AS MOVIMIENTO, MAX(CI.CODINGRESO) AS CODIGO, " & _
                    " MAX(CO.NUMCOMPROBANTE) AS OBSERVACION, " & _
                    " CONVERT(VARCHAR(10), MAX(CI.FECHAPROCESO), 103) AS FECHA, " & _
                    " CAST(MAX(CI.FECHAPROCESO) AS DATETIME) AS FECHAORDEN, " & _
                    " CAST(MAX(CI.FECGRA) AS DATETIME) AS HORAORDEN, " & _
                    " MAX(C.NUMCAJA) AS NUMCAJA, RTRIM(MAX(C.NUMEROCAJA)) AS CAJA, " & _
                    " RTRIM(MAX(TE.NUMTIPOEGRESO)) AS TIPO , RTRIM(MAX(TE.DESTIPOEGRESO)) AS CONCEPTO, " & _
                    " MAX(CI.CODMONEDA) AS CODMONEDA, RTRIM(MAX(M.NUMMONEDA)) AS NUMMONEDA, " & _
                    " SUM(CO.IMPORTECOBRO) AS IMPORTE, SUM(CO.IMPORTECOBRO * CI.COTIZACION1) AS IMPORTEINFORME, " & _
                    "  0 AS IMPORTECHEQUE1, " & _
                    "  0 AS IMPORTECHEQUE2, " & _
                    "  0 AS IMPORTECHEQUE1INFORME, " & _
                    "  0 AS IMPORTECHEQUE2INFORME, " & _
                    " '' AS DESBANCO1, " & _
                    " '' AS DESBANCO2, " & _
                    " '' AS LIBRADOR1, " & _
                    " '' AS LIBRADOR2, " & _
                    " '' AS NUMCHEQUE1, " & _
                    " '' AS NUMCHEQUE2, " & _
                    "  0 AS NUMBOLETA, '' AS DESBANCO" & _
                    " FROM CAJAINGRESOS CI" & _
                    "  INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & _
                    "  LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                    "  INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA" & _
                    "  INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                    "  INNER JOIN CAJAFACTURASCREDITO CFC ON CFC.CODINGRESO = CI.CODINGRESO " & _
                    "  INNER JOIN COBRANZAS CO ON" & _
                    " CO.CODCOBRANZA = CFC.CODCOBRANZA And CO.MON_CODMONEDA = CFC.MON_CODMONEDA And CO.CODFORCOBRO = CFC.CODFORCOBRO" & _
                    " WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                    " GROUP BY CO.CODCOBRANZA " & _
                     "UNION ALL" & _
                     "/*INGRESOS DIRECTOS */ " & _
                     "SELECT 4 AS MOVIMIENTO,  CI.CODINGRESO AS CODIGO, CI.OBSERVACION AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO , RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI " & _
                     " INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                     " INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                     "WHERE CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "AND CI.TIPOINGRESO = 1 " & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) = 0 " & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = CI.CODINGRESO) = 0 " & _
                     "UNION ALL " & _
                     "/*EGRESOS EFECTIVO */ " & _
                     "SELECT 5 AS MOVIMIENTO,  CE.CODEGRESO AS CODIGO, CE.OBSERVACION AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CE.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CE.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CE.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                     "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CE.IMPORTE AS IMPORTE, CE.IMPORTE * CE.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAEGRESOS CE " & _
                     " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                     " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                     " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & _
                     " WHERE TF.NUMFORCOBRO = 'EFE' AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS OTROS VALORES */ " & _
                     "SELECT 9 AS MOVIMIENTO,  " & _
                     " CE.CODEGRESO AS CODIGO, CE.OBSERVACION AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CE.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CE.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CE.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "RTRIM(TE.NUMTIPOEGRESO) AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                     "CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CE.IMPORTE AS IMPORTE, CE.IMPORTE * CE.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAEGRESOS CE " & _
                     " INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " & _
                     " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                     " INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
                     " INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
                     " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & _
                     " WHERE TF.NUMFORCOBRO <> 'EFE' AND CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO TARJETA */ " & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO,  " & _
                     " CI.CODINGRESO AS CODIGO, TT.DESTARJETA AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO, CT.NUMTARJETA AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & _
                     "CAJAFORMACOBRO CF, CAJATARJETAS CT, TIPOTARJETA TT, " & _
                     "TIPOFORMACOBRO TF " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & _
                     "AND CT.CODINGRESO = CF.CODINGRESO " & _
                     "AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & _
                     "AND CT.CODTARJETA = TT.CODTARJETA " & _
                     "AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUE DIFERIDO */ " & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO,  " & _
                     " CI.CODINGRESO AS CODIGO, TT.DESBANCO AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO, RTRIM(CT.NUMCHEQUE) + ' / Vcto. ' + CONVERT(VARCHAR(10),CT.FECHAVCTO,103) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & _
                     "CAJAFORMACOBRO CF, CAJACHEQUESRECIBIDOS CT, BANCO TT, " & _
                     "TIPOFORMACOBRO TF " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & _
                     "AND CT.CODINGRESO = CF.CODINGRESO " & _
                     "AND CT.CODFORMACOBRO = CF.CODFORMACOBRO " & _
                     "AND CT.CODBANCO = TT.CODBANCO " & _
                     "AND TF.NUMFORCOBRO = 'CHE' AND CT.FECHAVCTO > CI.FECHAPROCESO AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUE */ " & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE PAGO EXPRESS EN CAJA */ " & _
                     "SELECT 11 AS MOVIMIENTO,  " & _
                     " CI.CODINGRESO AS CODIGO, CI.OBSERVACION AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & _
                     "TIPOFORMACOBRO TF, TIPOEGRESO TE " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODFORCOBRO = TF.CODFORCOBRO " & _
                     "AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
                     "AND TF.NUMFORCOBRO = 'CHE' AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFORMACOBRO) AND CI.CODINGRESO NOT IN (SELECT CODINGRESO FROM CAJAFACTURASCREDITO) " & _
                     "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO 15/12/2011 -GOMEZ-*/ " & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                     "SELECT 10 AS MOVIMIENTO,  " & _
                     " MAX(CI.CODINGRESO) AS CODIGO, MAX(RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE)) AS OBSERVACION, " & _
                     "MAX(CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103)) AS FECHA, " & _
                     "MAX(CAST(CI.FECHAPROCESO AS DATETIME)) AS FECHAORDEN, " & _
                     "MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " & _
                     "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA)) AS CAJA, " & _
                     "'' AS TIPO , RTRIM(CNC.NUMNOTACREDITO) AS CONCEPTO, " & _
                     "MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, " & _
                     "MAX(CNC.IMPORTE) AS IMPORTE, MAX(CNC.IMPORTE * CNC.COTIZACION1) AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & _
                     "CAJAFORMACOBRO CF, " & _
                     "TIPOFORMACOBRO TF, CAJANOTACREDITO CNC, CLIENTES CL " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & _
                     "AND CNC.CODINGRESO = CI.CODINGRESO " & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & _
                     "AND V.CODVENTA = CFC.CODVENTA " & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & _
                     "AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     " GROUP BY CNC.CODINGRESO, CNC.NUMNOTACREDITO " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO RETENCION */ " & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO,  " & _
                     " CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & _
                     "CAJAFORMACOBRO CF, " & _
                     "TIPOFORMACOBRO TF, CLIENTES CL " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & _
                     "AND V.CODVENTA = CFC.CODVENTA " & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & _
                     "AND TF.NUMFORCOBRO = 'RET' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO OTRAS FORMAS DISTINTAS A EFE,CHE,NC,TAR,RET */ " & _
                     "/*EGRESO DE VALORES POR FACTURAS CONTADO COBRADAS EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO,   " & _
                     "CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CF.IMPORTE AS IMPORTE, CF.IMPORTE * CF.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, CAJAFACTURASCOBRADAS CFC, VENTAS V, " & _
                     "CAJAFORMACOBRO CF, " & _
                     "TIPOFORMACOBRO TF,  CLIENTES CL " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND CI.CODINGRESO = CF.CODINGRESO " & _
                     "AND TF.CODFORCOBRO = CF.CODFORCOBRO " & _
                     "AND CI.CODINGRESO = CFC.CODINGRESO " & _
                     "AND V.CODVENTA = CFC.CODVENTA " & _
                     "AND V.CODCLIENTE = CL.CODCLIENTE " & _
                     "AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC' AND TF.NUMFORCOBRO <> 'RET') AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     " " & _
                     "/*EGRESOS DE VALORES POR COBRANZAS */ " & _
                     " " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO RETENCION Y OTROS DEFINIDOS */ " & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO, CI.CODINGRESO AS CODIGO, RTRIM(TF.DESFORCOBRO) AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO , RTRIM(TF.DESFORCOBRO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "CI.IMPORTE AS IMPORTE, CI.IMPORTE * CI.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, " & _
                     "TIPOFORMACOBRO TF " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND TF.CODFORCOBRO = CI.CODFORCOBRO " & _
                     "AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "AND (TF.NUMFORCOBRO <> 'EFE' AND TF.NUMFORCOBRO <> 'CHE'  AND TF.NUMFORCOBRO <> 'TAR'  AND TF.NUMFORCOBRO <> 'NC') " & _
                     "AND CI.TIPOINGRESO = 1 " & _
                     "AND (SELECT COUNT(CODINGRESO) FROM CAJAFACTURASCREDITO WHERE CODINGRESO = CI.CODINGRESO) > 0 " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO TARJETA */ " & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & _
                     "SELECT 9 AS MOVIMIENTO,  " & _
                     " CI.CODINGRESO AS CODIGO, TT.DESTARJETA AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO , RTRIM(CNC.NUMTARJETA) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "V.IMPORTECOBRO AS IMPORTE, V.IMPORTECOBRO * V.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & _
                     "TIPOFORMACOBRO TF, TARJETA CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC, TIPOTARJETA TT " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND TF.CODFORCOBRO = V.CODFORCOBRO " & _
                     "AND CL.CODCLIENTE = V.CODCLIENTE " & _
                     "AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & _
                     "AND TF.NUMFORCOBRO = 'TAR' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "AND CI.TIPOINGRESO = 1 " & _
                     "AND CFC.CODINGRESO = CI.CODINGRESO " & _
                     "AND CNC.CODTARJETA = TT.CODTARJETA " & _
                     "AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO CHEQUES DIFERIDOS */ " & _
                     "  SELECT 9 AS MOVIMIENTO,   CI.CODINGRESO AS CODIGO, RTRIM(B.DESBANCO) AS OBSERVACION,  " & _
                     " CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA,   " & _
                     " CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN,   " & _
                     " CAST(CI.FECGRA AS DATETIME) AS HORAORDEN,   " & _
                     " C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA,   " & _
                     " '' AS TIPO , RTRIM(CNC.NUMCHEQUE) AS CONCEPTO,   " & _
                     " CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA,   " & _
                     " CNC.IMPORTE AS IMPORTE, CNC.IMPORTE * CNC.COTIZACION1 AS IMPORTEINFORME,   " & _
                     "  0 AS IMPORTECHEQUE1,   " & _
                     "  0 AS IMPORTECHEQUE2,   " & _
                     "  0 AS IMPORTECHEQUE1INFORME,  " & _
                     "  0 AS IMPORTECHEQUE2INFORME,   " & _
                     "     '' AS DESBANCO1,   " & _
                     "     '' AS DESBANCO2,   " & _
                     "     '' AS LIBRADOR1,   " & _
                     "     '' AS LIBRADOR2,   " & _
                     "     '' AS NUMCHEQUE1,   " & _
                     "     '' AS NUMCHEQUE2,   " & _
                     "  0 AS NUMBOLETA, '' AS DESBANCO   " & _
                     " FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, BANCO B, " & _
                     " TIPOFORMACOBRO TF,  " & _
                     "  CHEQUERECIBIDO CNC,  " & _
                     "  CLIENTES CL  , CAJAFACTURASCREDITO CFC  " & _
                     " WHERE CI.NUMCAJA = C.NUMCAJA   " & _
                     " AND CI.CODMONEDA = M.CODMONEDA   " & _
                     " AND TF.CODFORCOBRO = V.CODFORCOBRO   " & _
                     "  AND CL.CODCLIENTE = V.CODCLIENTE   AND CNC.CODBANCO = B.CODBANCO " & _
                     "  AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA   " & _
                     " AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA  " & _
                     "  AND TF.NUMFORCOBRO = 'CHE'  AND cnc.FECHAVCTO > CI.FECHAPROCESO  " & _
                     "  AND CI.CODEMPRESA =  " & empCodigo & " " & condicionesIngreso & _
                     "   AND CI.TIPOINGRESO = 1   " & _
                     "  AND CFC.CODINGRESO = CI.CODINGRESO  " & _
                     "  AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA   " & _
                     "UNION ALL " & _
                     "/*EGRESOS DE FORMA DE COBRO NOTA DE CREDITO */ " & _
                     "/*EGRESO DE VALORES POR COBRANZAS DE FACTURAS CREDITO EN CAJA */ " & _
                     "SELECT 10 AS MOVIMIENTO,   CI.CODINGRESO AS CODIGO, RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE) AS OBSERVACION, " & _
                     "CONVERT(VARCHAR(10), CI.FECHAPROCESO, 103) AS FECHA, " & _
                     "CAST(CI.FECHAPROCESO AS DATETIME) AS FECHAORDEN, " & _
                     "CAST(CI.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     "C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     "'' AS TIPO , STR(CNC.NUMNOTACREDITO) AS CONCEPTO, " & _
                     "CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "V.IMPORTECOBRO AS IMPORTE, V.IMPORTECOBRO * V.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " 0 AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " 0 AS NUMBOLETA, '' AS DESBANCO " & _
                     "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRANZAS V, " & _
                     "TIPOFORMACOBRO TF, NOTACREDITO CNC, CLIENTES CL, CAJAFACTURASCREDITO CFC " & _
                     "WHERE CI.NUMCAJA = C.NUMCAJA " & _
                     "AND CI.CODMONEDA = M.CODMONEDA " & _
                     "AND TF.CODFORCOBRO = V.CODFORCOBRO " & _
                     "AND CL.CODCLIENTE = V.CODCLIENTE " & _
                     "AND CNC.CODCOBRANZA = V.CODCOBRANZA AND CNC.CODFORCOBRO = V.CODFORCOBRO AND CNC.CODMONEDA = V.CODMONEDA " & _
                     "AND TF.NUMFORCOBRO = 'NC' AND CI.CODEMPRESA = " & empCodigo & " " & condicionesIngreso & " " & _
                     "AND CI.TIPOINGRESO = 1 " & _
                     "AND CFC.CODINGRESO = CI.CODINGRESO " & _
                     "AND CFC.CODCOBRANZA = V.CODCOBRANZA AND CFC.CODFORCOBRO = V.CODFORCOBRO AND CFC.MON_CODMONEDA = V.CODMONEDA  " & _
                     " " & _
                     " " & _
                     "UNION ALL " & _
                     "/*DEPOSITOS DEL DIA */ " & _
                     " SELECT 13 AS MOVIMIENTO,   0 AS CODIGO, 'EFECTIVO' AS OBSERVACION, " & _
                     " CONVERT(VARCHAR(10), CR.FECHA, 103) AS FECHA, " & _
                     " CAST(CR.FECHA AS DATETIME) AS FECHAORDEN, " & _
                     " CAST(CR.FECGRA AS DATETIME) AS HORAORDEN, " & _
                     " C.NUMCAJA AS NUMCAJA, RTRIM(C.NUMEROCAJA) AS CAJA, " & _
                     " '' AS TIPO, RTRIM(CB.NUMCUENTA) + ' ' + RTRIM(B.DESBANCO) AS CONCEPTO, " & _
                     " CB.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     " CR.EFECTIVO AS IMPORTE, CR.EFECTIVO * CR.COTIZACION1 AS IMPORTEINFORME, " & _
                     " 0 AS IMPORTECHEQUE1, " & _
                     " 0 AS IMPORTECHEQUE2, " & _
                     " CR.IMPORTE AS IMPORTECHEQUE1INFORME, " & _
                     " 0 AS IMPORTECHEQUE2INFORME, " & _
                     " '' AS DESBANCO1, " & _
                     " '' AS DESBANCO2, " & _
                     " '' AS LIBRADOR1, " & _
                     " '' AS LIBRADOR2, " & _
                     " '' AS NUMCHEQUE1, " & _
                     " '' AS NUMCHEQUE2, " & _
                     " NUMDEPOSITO AS NUMBOLETA, RTRIM(B.DESBANCO) AS DESBANCO " & _
                     " FROM CREDITOS CR " & _
                     " INNER JOIN CUENTABANCARIA CB ON CR.NUMCUENTA=CB.NUMCUENTA  and cr.codbanco = cb.codbanco " & _
                     " INNER JOIN MONEDA M ON CB.CODMONEDA=M.CODMONEDA " & _
                     " INNER JOIN BANCO B ON CB.CODBANCO=B.CODBANCO " & _
                     " INNER JOIN TIPOCREDITO TC ON TC.CODTIPOCREDITO=CR.CODTIPOCREDITO " & _
                     " INNER JOIN CAJA C ON CR.NUMCAJA = C.NUMCAJA  " & _
                     " WHERE  CB.CODEMPRESA = " & empCodigo & "  " & condicionesDepositos & _
                     "  ORDER BY MOVIMIENTO, CONCEPTO "
            ' Second Abrir call on the connection already obtained, as in the other summing
            ' methods.
            Call ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = Me.sql
            ' Timeout in seconds, raised above SqlCommand's 30-second default for the detail
            ' union.
            cmd.CommandTimeout = 300000
            ' Fills the shared dr field. The reader does not own the connection, which ser.Cerrar
            ' releases in the Finally.
            dr = cmd.ExecuteReader
        Catch ex As Exception
            ' After the message the counting Try still runs, and if it fails its Catch returns
            ' False.
            MsgBox(ex.ToString)
        End Try

        Try
            ' Sum of CODIGO values of ingreso rows; its only use is the zero test below.
            Dim salida As Decimal = 0
            ' Sum of CODIGO values of egreso and value rows, likewise used only for the zero test.
            Dim entrada As Decimal = 0
            ' Rows are ordered by MOVIMIENTO and CONCEPTO, but only whether any nonzero code
            ' appears affects the result.
            While dr.Read
                ' Rows whose caja has a NULL NUMEROCAJA count as no movement at all.
                If Not IsDBNull(dr.Item("CAJA")) Then
                    ' MOVIMIENTO is compared with the Case labels by value at run time; the labels
                    ' must match the tags written into the query.
                    Select Case dr.Item("MOVIMIENTO")
                        Case 1
                            ' CODIGO for tag 1 is the ingreso's CODINGRESO. Adding identifiers
                            ' only serves to make salida nonzero once any such row exists.
                            salida = salida + dr.Item("CODIGO")
                        Case 2
                            ' For tag 2, CODIGO is MAX(CI.CODINGRESO) within the collection group,
                            ' which is nonzero whenever the group holds an ingreso with a nonzero
                            ' code.
                            salida = salida + dr.Item("CODIGO")
                        Case 4
                            ' Direct ingresos mark a movement through their CODINGRESO.
                            salida = salida + dr.Item("CODIGO")
                        Case 5
                            ' Cash egresos carry CODEGRESO as CODIGO and mark movement on the
                            ' entrada side.
                            entrada = entrada + dr.Item("CODIGO")
                        Case 9
                            ' Tag 9 rows carry CODEGRESO or CODINGRESO depending on the branch;
                            ' either one marks movement.
                            entrada = entrada + dr.Item("CODIGO")
                        Case 10
                            ' Credit-note rows carry a CODINGRESO, the MAX one in the grouped
                            ' cash-sale branch.
                            entrada = entrada + dr.Item("CODIGO")
                        Case 11
                            ' Cheque ingresos without payment-form rows mark movement through
                            ' their CODINGRESO.
                            entrada = entrada + dr.Item("CODIGO")
                        ' Deposit rows carry the literal 0 as CODIGO, and this Case adds nothing,
                        ' so deposits never change the answer.
                        Case 13
                    End Select
                End If
            End While
            ' The shared dr field is closed before the result is decided and the connection
            ' released.
            dr.Close()
            ' Both sums must be zero for False. A single cash sale with CODINGRESO 57 makes salida
            ' 57 and the result True, and an empty selection leaves both at 0 and returns False.
            If salida = 0 And entrada = 0 Then
                verificarMovimiento = False
            Else
                verificarMovimiento = True
            End If

        Catch ex As Exception
            ' Generic message with no details; the result is False, the same as a day without
            ' movements.
            MsgBox("Ha ocurrido un error...!!! ")
            verificarMovimiento = False
        Finally
            ' Releases cnn through ser.Cerrar whether the count succeeded or failed.
            Call ser.Cerrar(cnn)
        End Try

    End Function

End Class
