Imports System.Data.SqlClient
Imports System.Math

Imports BD

Partial Public Class Informes
    ''' <summary>
    ''' Lists cash boxes with their open or closed state. The query unions boxes that have egresses
    ''' with boxes that have ingresses, each grouped by branch number and box number, so a box with
    ''' both can appear twice, tagged TIPO 'CAJA EGRESO' and 'CAJA INGRESO'. CAJACIERRE is 0 when no
    ''' CAJACIERRE record matched the box and cashier; it drives both the Abierta filter and the A/C
    ''' state. condiciones goes into both halves and CondicionEgreso/CondicionIngreso into one each.
    ''' Each fragment must be empty or begin with AND, and CondicionIngreso must end with a space
    ''' because GROUP BY follows it directly.
    ''' </summary>
    Function infcajaestado(ByVal desdeCaja As String, ByVal hastaCaja As String, _
                           ByVal desdesucursal As String, ByVal hastasucursal As String, _
                           ByVal desdeFecha As String, ByVal hastaFecha As String, _
                           ByVal tipo As Integer, ByVal condiciones As String, ByVal CondicionIngreso As String, ByVal CondicionEgreso As String, ByVal Abierta As String) As DataSet
        ' The shared ds is cleared so only this report's rows are returned.
        ds.Clear()

        sql = ""
        ' The egress half joins CAJACIERRE with an inner join, so its boxes always have a closing
        ' record. Only the ingress half, through its left join, can yield CAJACIERRE 0. Dates are
        ' converted with style 103 (dd/mm/yyyy) and become '' when absent.
        sql = sql + "SELECT MAX(ISNULL(CC.NUMCAJA,0)) AS CAJACIERRE, MAX(CA.NUMEROCAJA) AS CAJA , MAX(CO.DESCOBRADOR) AS CAJERO , MAX(SU.NUMSUCURSAL) AS NUMSUCURSAL, MAX(SU.DESSUCURSAL) AS SUCURSAL , " + _
              " MAX(ISNULL(CONVERT(VARCHAR(20),CC.FECAPERTURA ,103),'')) AS FECHA_A, " + _
              " MAX(ISNULL(CONVERT(VARCHAR(20),CC.FECCIERRE ,103),'')) AS FECHA_C, " + _
              " 'CAJA EGRESO' AS TIPO " + _
              "  FROM CAJA CA " + _
              " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " + _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = CA.CODSUCURSAL " + _
              " INNER JOIN CAJAEGRESOS CE ON CE.NUMCAJA = CA.NUMCAJA " + _
              " INNER JOIN CAJACIERRE CC ON CC.NUMCAJA = CA.NUMCAJA AND " + _
              " CC.CODCOBRADOR = CA.CODCOBRADOR  " + _
              "  WHERE CE.CODEMPRESA = " & empCodigo & " " & condiciones + CondicionEgreso + " GROUP BY SU.NUMSUCURSAL ,CA.NUMEROCAJA  " + _
              " UNION ALL SELECT MAX(ISNULL(CC.NUMCAJA,0)) AS CAJACIERRE, MAX(CA.NUMEROCAJA) AS CAJA , MAX(CO.DESCOBRADOR) AS CAJERO , MAX(SU.NUMSUCURSAL) AS NUMSUCURSAL, " + _
              " MAX(SU.DESSUCURSAL) AS SUCURSAL , " + _
              " MAX(ISNULL(CONVERT(VARCHAR(20),CC.FECAPERTURA ,103),'')) AS FECHA_A, " + _
              " MAX(ISNULL(CONVERT(VARCHAR(20),CC.FECCIERRE ,103),'')) AS FECHA_C, " + _
              "'CAJA INGRESO' AS TIPO  " + _
               "FROM CAJA CA " + _
              " INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " + _
              " INNER JOIN SUCURSAL SU ON SU.CODSUCURSAL = CA.CODSUCURSAL " + _
              " INNER JOIN CAJAINGRESOS CI ON CI.NUMCAJA = CA.NUMCAJA " + _
              " LEFT OUTER JOIN CAJACIERRE CC ON CC.NUMCAJA = CA.NUMCAJA AND " + _
              " CC.CODCOBRADOR = CA.CODCOBRADOR  " + _
              " WHERE CI.CODEMPRESA = " & empCodigo & " " & condiciones + CondicionIngreso + "GROUP BY SU.NUMSUCURSAL ,CA.NUMEROCAJA  "
        Try
            ds.ReadXml(direccion)
            ' The connection is opened through ser into sqlc, and the Finally block hands it back.
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so this lets the query run for a very long time before
            ' it fails.
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader()
            While dr.Read
                ' Abierta 'SI' keeps boxes without a closing record, 'NO' keeps those with one,
                ' and '' keeps every row; any other value keeps none. VB's And/Or evaluate both
                ' sides, so CAJACIERRE is read even when Abierta is ''.
                If (Abierta = "SI" And dr("CAJACIERRE") = 0) Or (Abierta = "NO" And dr("CAJACIERRE") > 0) Or Abierta = "" Then
                    row = ds.Tables("Detalle").NewRow
                    row.Item("Campo4") = dr("CAJA")
                    row.Item("Campo8") = dr("CAJERO")
                    row.Item("Campo7") = dr("NUMSUCURSAL")
                    row.Item("Campo9") = dr("SUCURSAL")
                    Dim valor1 As String = dr("CAJA")
                    ' State 'A' leaves the date columns unset. 'C' copies the opening and closing
                    ' dates, which the query already returns as text.
                    If (dr("CAJACIERRE") = 0) Then
                        row.Item("Campo3") = "A"

                    Else
                        row.Item("Campo5") = dr("FECHA_A")
                        row.Item("Campo6") = dr("FECHA_C")
                        row.Item("Campo3") = "C"
                    End If

                    Dim NumeroComprobante As String = ""
                    Dim cliente As String = ""
                    Dim comprobante As String = ""
                    ' A row is added only when it passed the Abierta filter above, so the count of
                    ' Detalle rows can be lower than the query's.
                    ds.Tables("Detalle").Rows.Add(row)

                End If
            End While

            ' The header echoes the box and branch ranges; unlike the money reports it carries no
            ' currency or rate.
            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = desdesucursal
            row.Item("Campo7") = hastasucursal
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            ' The error is shown in a dialog and swallowed, so ds is returned with whatever was
            ' already added.
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "informe caja estado")
        Finally
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Builds the collections sheet for a range of boxes. The query has two halves joined by UNION
    ''' ALL. ORDEN 1 groups credit-invoice collections from COBRANZAS, linked to box ingresses
    ''' through CAJAFACTURASCREDITO, into one row per receipt number and form of payment. ORDEN 2
    ''' lists cash-sale ingresses (TIPOINGRESO 0), one row per CAJAFORMACOBRO line. Inside this
    ''' method, empCodigo and empDescripcion refer to the parameters, not to the names the other
    ''' reports use.
    ''' </summary>
    Public Function infPlanillaRecaudacionDescuentoConcedido(ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal tipo As Integer, ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, ByVal condicionesCobranza As String) As DataSet
        Dim numeroCaja As Long
        Dim primeraFecha, numCaja As String
        Dim TotCob As Decimal

        TotCob = 0
        ds.Clear()
        sql = " /* COBRANZAS DE FACTURAS CREDITO */ " + vbCrLf + _
" select max(COB.FECHACOBRO) as FECHAORDEN, " + vbCrLf + _
" 1 as ORDEN, 1 as TIPO, max(I.NUMCAJA) as NUMCAJA, " + vbCrLf + _
" max(convert(varchar(10), COB.FECHACOBRO, 103)) as FECHA, " + vbCrLf + _
" max(rtrim(C.NUMCOBRADOR)) as NUMCOBRADOR, " + vbCrLf + _
" max(rtrim(C.DESCOBRADOR)) as COBRADOR, " + vbCrLf + _
" max(rtrim(TF.NUMFORCOBRO)) as NUMFORCOBRO, " + vbCrLf + _
" max(rtrim(TF.DESFORCOBRO)) as FORMACOBRO, " + vbCrLf + _
" cast(max(COB.NUMCOMPROBANTE) as VARCHAR) as COMPROBANTE, " + vbCrLf + _
" max(rtrim(VEN.NUMVENDEDOR)) as VENDEDOR, " + vbCrLf + _
" max(M.CODMONEDA) as CODMONEDA, " + vbCrLf + _
" max(rtrim(M.NUMMONEDA)) as MONEDA, " + vbCrLf + _
" max(COB.COTIZACION1) as FACTOR, " + vbCrLf + _
" case max(rtrim(TF.NUMFORCOBRO)) " + vbCrLf + _
" when 'EFE' then (isnull(max(COB.IMPORTECOBRO), 0) - isnull(max(COB.VUELTOMR), 0))" + vbCrLf + _
" else isnull(max(COB.IMPORTECOBRO), 0) end as IMPORTE, " + vbCrLf + _
" case max(rtrim(TF.NUMFORCOBRO)) when 'EFE' then " + vbCrLf + _
" (isnull(max(COB.IMPORTECOBRO * COB.COTIZACION1), 0) - isnull(max(COB.VUELTOMR * COB.COTIZACION1), 0)) " + vbCrLf + _
" else isnull(max(COB.IMPORTECOBRO * COB.COTIZACION1), 0) end as IMPORTEINFORME, " + vbCrLf + _
" isnull(max(COB.IMPORTERECIBO * COB.COTIZACION1), 0) as IMPORTERECIBO, " + vbCrLf + _
" (select cast(min(V.NUMVENTA) as varchar(15)) + ' - ' + cast(max(V.NUMVENTA) as varchar(15)) " + vbCrLf + _
" from FACTURAAFECTADA FA, VENTAS V where FA.CODVENTA = V.CODVENTA " + vbCrLf + _
" and FA.CODCOBRANZA = max(COB.CODCOBRANZA) group by FA.CODCOBRANZA) as NUMVENTA, " + vbCrLf + _
" max(CL.NUMCLIENTE) as NUMCLIENTE, rtrim(max(CL.APELLIDO)) + ' ' + rtrim(max(CL.NOMBRE)) as NOMBRE " + vbCrLf + _
" from COBRANZAS COB " + vbCrLf + _
" inner join COBRADOR C on COB.CODCOBRADOR = C.CODCOBRADOR " + vbCrLf + _
" inner join TIPOFORMACOBRO TF on COB.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
" inner join MONEDA M on MON_CODMONEDA = M.CODMONEDA " + vbCrLf + _
" inner join CAJAFACTURASCREDITO CFC on CFC.CODCOBRANZA = COB.CODCOBRANZA " + vbCrLf + _
" inner join CAJAINGRESOS I on CFC.CODINGRESO = I.CODINGRESO " + vbCrLf + _
" left outer join FACTURAAFECTADA FA on COB.CODCOBRANZA = FA.CODCOBRANZA /*and COB.CODFORCOBRO = FA.CODFORCOBRO*/ and COB.MON_CODMONEDA = FA.CODMONEDA " + vbCrLf + _
" left outer join VENTAS V on FA.CODVENTA = V.CODVENTA " + vbCrLf + _
" left outer join CLIENTES CL on CL.CODCLIENTE = V.CODCLIENTE " + vbCrLf + _
" left outer join VENDEDOR VEN on V.CODVENDEDOR = VEN.CODVENDEDOR " + vbCrLf + _
" where COB.CODEMPRESA = " & empCodigo & " " + vbCrLf + _
" " & condicionesCobranza & vbCrLf + _
"" & condicionesIngreso & " " + vbCrLf + _
" group by COB.NUMCOMPROBANTE, TF.CODFORCOBRO " + vbCrLf + _
" " + vbCrLf + _
" " + vbCrLf + _
" union all " + vbCrLf + _
" /*FACTURAS CONTADO COBRADAS EN CAJA*/ " + vbCrLf + _
" select cast(I.FECINGRESO as datetime) as FECHAORDEN, " + vbCrLf + _
" 2 as ORDEN,  1 as TIPO, " + _
" I.NUMCAJA, " + vbCrLf + _
" convert(varchar(10), I.FECINGRESO, 103) as FECHA, " + vbCrLf + _
" '' as NUMCOBRADOR, " + vbCrLf + _
" 'VENTAS CONTADO' as COBRADOR, " + vbCrLf + _
" rtrim(TF.NUMFORCOBRO) as NUMFORCOBRO, " + vbCrLf + _
" rtrim(TF.DESFORCOBRO) as FORMACOBRO, " + vbCrLf + _
" /*COMPROBANTE*/ " + vbCrLf + _
" case (select count(CFC.CODINGRESO) from CAJAFACTURASCOBRADAS CFC " + vbCrLf + _
" where CFC.CODINGRESO = I.CODINGRESO) " + vbCrLf + _
" when 1 then " + vbCrLf + _
" (select cast(V.NUMVENTA as varchar(15)) from CAJAFACTURASCOBRADAS CFC, VENTAS V where CFC.CODVENTA = V.CODVENTA " + vbCrLf + _
" and CFC.CODINGRESO = I.CODINGRESO) " + vbCrLf + _
" else (select cast(min(V.NUMVENTA) as varchar(15)) + ' - ' + cast(max(V.NUMVENTA) as varchar(15)) " + vbCrLf + _
" from CAJAFACTURASCOBRADAS CFC, VENTAS V " + vbCrLf + _
" where CFC.CODVENTA = V.CODVENTA and CFC.CODINGRESO = I.CODINGRESO " + vbCrLf + _
" group by CFC.CODINGRESO) end as COMPROBANTE, " + vbCrLf + _
" (select MAX(rtrim(VE.NUMVENDEDOR)) as VENDEDOR from CAJAFACTURASCOBRADAS CFC, VENTAS V, VENDEDOR VE " + vbCrLf + _
" where CFC.CODVENTA = V.CODVENTA and V.CODVENDEDOR = VE.CODVENDEDOR and CFC.CODINGRESO = I.CODINGRESO) as VENDEDOR, " + vbCrLf + _
" M.CODMONEDA as CODMONEDA, rtrim(M.NUMMONEDA) as MONEDA, " + vbCrLf + _
" CF.COTIZACION1 as FACTOR, " + vbCrLf + _
" case rtrim(TF.NUMFORCOBRO) " + vbCrLf + _
" when 'EFE' then (isnull(CF.IMPORTE, 0) - isnull(I.VUELTO, 0)) " + vbCrLf + _
" else isnull(CF.IMPORTE, 0) end as IMPORTE, " + vbCrLf + _
" case rtrim(TF.NUMFORCOBRO) " + vbCrLf + _
" when 'EFE' then ((isnull(CF.IMPORTE, 0) - isnull(I.VUELTO, 0)) * CF.COTIZACION1) " + vbCrLf + _
" else (isnull(CF.IMPORTE, 0) * CF.COTIZACION1) end as IMPORTEINFORME, " + vbCrLf + _
" 0 as IMPORTERECIBO, " + vbCrLf + _
" (select cast(min(V.NUMVENTA) as varchar(15)) + ' - ' + cast(max(V.NUMVENTA) as VARCHAR(15)) " + vbCrLf + _
" from CAJAFACTURASCOBRADAS CFC, VENTAS V where CFC.CODVENTA = V.CODVENTA " + vbCrLf + _
" and CFC.CODINGRESO = I.CODINGRESO group by CFC.CODINGRESO) as NUMVENTA, " + vbCrLf + _
" (select max(CL.NUMCLIENTE) from CAJAFACTURASCOBRADAS CFC, VENTAS V, CLIENTES CL " + vbCrLf + _
" where CFC.CODVENTA = V.CODVENTA and CFC.CODINGRESO = I.CODINGRESO " + vbCrLf + _
" and CL.CODCLIENTE = V.CODCLIENTE group by CFC.CODINGRESO) as NUMCLIENTE, " + vbCrLf + _
" (select max(rtrim(CL.APELLIDO) + ' ' + rtrim(CL.NOMBRE)) " + vbCrLf + _
" from CAJAFACTURASCOBRADAS CFC, VENTAS V, CLIENTES CL " + vbCrLf + _
" where CFC.CODVENTA = V.CODVENTA and CFC.CODINGRESO = I.CODINGRESO " + vbCrLf + _
" and CL.CODCLIENTE = V.CODCLIENTE group by CFC.CODINGRESO) as NOMBRE " + vbCrLf + _
" from CAJAINGRESOS I " + vbCrLf + _
" inner join CAJA C on I.NUMCAJA = C.NUMCAJA " + vbCrLf + _
" inner join MONEDA M on I.CODMONEDA = M.CODMONEDA " + vbCrLf + _
" inner join CAJAFORMACOBRO CF on I.CODINGRESO = CF.CODINGRESO " + vbCrLf + _
" inner join TIPOFORMACOBRO TF on CF.CODFORCOBRO = TF.CODFORCOBRO " + vbCrLf + _
" where I.TIPOINGRESO = 0 " + vbCrLf + _
" and I.CODEMPRESA = " & empCodigo & vbCrLf + _
" " & condicionesIngreso & vbCrLf + _
" order by ORDEN, NUMCOBRADOR, NUMFORCOBRO, FECHAORDEN, MONEDA " + vbCrLf
        Try
            ds.ReadXml(direccion)
            numeroCaja = 0
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Rows arrive ordered by ORDEN, so all credit collections come before cash sales.
            dr = cmd.ExecuteReader()

            While dr.Read
                ' primeraFecha starts as Nothing, which VB compares equal to "", so the first row
                ' read sets it together with the box number.
                If primeraFecha = "" Then
                    primeraFecha = dr.Item("FECHA")
                    numCaja = dr.Item("NUMCAJA")
                End If
                row = ds.Tables("Detalle").NewRow

                row.Item("Campo1") = dr.Item("FECHA")
                row.Item("Campo2") = dr.Item("NUMCOBRADOR")
                row.Item("Campo3") = dr.Item("COBRADOR")
                row.Item("Campo4") = dr.Item("NUMFORCOBRO")
                row.Item("Campo5") = dr.Item("FORMACOBRO")
                row.Item("Campo6") = dr.Item("COMPROBANTE")
                row.Item("Campo7") = dr.Item("NUMCLIENTE")
          
                row.Item("Campo9") = dr.Item("NOMBRE")
                row.Item("Campo11") = dr.Item("NUMVENTA")

                row.Item("Campo12") = dr.Item("NUMCOBRADOR")
                row.Item("Campo13") = dr.Item("COBRADOR")
                row.Item("Campo14") = dr.Item("FECHAORDEN")
                row.Item("Campo15") = dr.Item("MONEDA")

                ' ORDEN tells the two UNION halves apart: 1 is labelled as a collection, 2 as cash
                ' or other.
                If dr.Item("ORDEN") = 1 Then
                    row.Item("CAMPO20") = "COBRANZA"
                Else
                    row.Item("CAMPO20") = "CONTADO u OTROS"
                End If

                row.Item("Numero1") = dr("ORDEN")
                row.Item("Numero2") = dr("FACTOR")
                row.Item("Numero3") = dr("IMPORTE")
                row.Item("Numero5") = dr("TIPO")
                ' Both amounts follow the report-currency rule: the same currency keeps the stored
                ' value, any other divides the local value by cotizacion and rounds it to
                ' canDecimales. IMPORTERECIBO is already multiplied by COTIZACION1 in the query,
                ' and the cash-sale half always sends 0 for it.
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero4") = dr("IMPORTE")
                    row.Item("Numero6") = dr("IMPORTERECIBO")
                Else
                    row.Item("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                    row.Item("Numero6") = Math.Round(dr("IMPORTERECIBO") / cotizacion, canDecimales)
                End If
                ds.Tables("Detalle").Rows.Add(row)
                ' numeroCaja is set to 1 once any row has been copied.
                numeroCaja = 1


            End While
            ' The reader is closed before the header is built; ser.Cerrar in Finally then releases
            ' sqlc.
            dr.Close()


            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo2") = desdeFecha
            row.Item("Campo3") = hastaFecha
            row.Item("Campo4") = desdeCaja
            row.Item("Campo5") = hastaCaja
            row.Item("Campo6") = moneda
            ' TotCob is still the 0 assigned at the start, so the header's Numero1 is 0.
            row.Item("Numero1") = TotCob
            row.Item("Numero2") = cotizacion
            ds.Tables("Cabecera").Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Lists the company's payment types with their ledger account. It works on its own local ds
    ''' and DataRow, takes its connection from ser.Abrir() into cnn, and reads through dar.
    ''' PREDETERMINADO is 'SI' for PRIORIDAD 1, 'NO' for 0 and NULL for any other value. A missing
    ''' ledger account yields ' ' as the number and '' as the description. The header's Numero1
    ''' counts the listed types.
    ''' </summary>
    Function InfTipoPago(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, _
                         ByVal SucCodigo As Long, ByVal SucDescripcion As String, Optional ByVal desdecodigo As String = "", Optional ByVal hastacodigo As String = "", Optional ByVal menu As Long = 0) As DataSet
        'recuperamos los datos en el data set
        Dim dr As DataRow
        Dim ds As New DataSet
        ' ReadXml and ser.Abrir run before any Try, so a bad layout path or a failed connection
        ' propagates to the caller.
        ds.ReadXml(Direccion)
        'recuperamos los datos en la base de datos
        cnn = ser.Abrir()
        sql = " SELECT T.CODTIPOPAGO AS CODTIPOPAGO," & _
              "RTRIM(T.NUMTIPOPAGO) AS NUMTIPOPAGO, RTRIM(T.DESTIPOPAGO) AS DESTIPOPAGO," & _
              "RTRIM(T.PRIORIDAD) AS PRIORIDAD,RTRIM(T.FECGRA) AS FECGRA, RTRIM(U.DESUSUARIO) AS DESUSUARIO, " & _
              " (SELECT CASE " & _
              " WHEN(SELECT (TS.PRIORIDAD) FROM TIPOPAGO TS WHERE T.CODTIPOPAGO = TS.CODTIPOPAGO AND CODEMPRESA = " + EmpCodigo.ToString + ") = 0 THEN 'NO' " & _
              " WHEN(SELECT (TS.PRIORIDAD) FROM TIPOPAGO TS WHERE T.CODTIPOPAGO = TS.CODTIPOPAGO AND CODEMPRESA = " + EmpCodigo.ToString + ") = 1 THEN 'SI' " & _
              "END AS PREDETERMINADO) AS PREDETERMINADO, " & _
              " ISNULL(RTRIM(PL.NUMPLANCUENTA),' ') AS NUMPLANCUENTA, ISNULL(RTRIM(PL.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
              " FROM TIPOPAGO T " & _
              " INNER JOIN USUARIO U ON T.CODUSUARIO = U.CODUSUARIO AND T.CODEMPRESA = U.CODEMPRESA " & _
              " LEFT OUTER JOIN PLANCUENTAS PL ON T.CODPLANCUENTA = PL.CODPLANCUENTA " & _
              " WHERE T.CODEMPRESA = " + EmpCodigo.ToString + " " & _
              " ORDER BY T.NUMTIPOPAGO "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' ExecuteReader sits in the outer Try, which has only an empty Finally, so a query
            ' error also reaches the caller. Errors while copying rows are caught by the inner
            ' empty Catch, and the partly filled ds is returned.
            dar = cmd.ExecuteReader
            Try
                Dim cantidad As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("NUMTIPOPAGO")
                    dr.Item("Campo2") = dar("DESTIPOPAGO")
                    ' PREDETERMINADO goes to Campo5, ahead of the account columns in Campo3 and
                    ' Campo4, to match the layout's column use.
                    dr.Item("Campo5") = dar("PREDETERMINADO")
                    dr.Item("Campo3") = dar("NUMPLANCUENTA")
                    dr.Item("Campo4") = dar("DESPLANCUENTA")
                    ds.Tables("Detalle").Rows.Add(dr)
                    cantidad = cantidad + 1
                End While
                dr = ds.Tables("Cabecera").NewRow
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = cantidad
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch
            Finally
                ' On both outcomes of the row copy, the reader is closed, then cnn is closed
                ' directly and also passed to ser.Cerrar.
                dar.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

        

        Return ds

    End Function

    ''' <summary>
    ''' Same pattern as InfTipoPago, applied to cash-box types. DISPONIBILIDAD is 'SI' for
    ''' disponibilidad 1, 'NO' for 0 and NULL otherwise. Numero1 in the header counts the listed
    ''' types. Errors from ReadXml, ser.Abrir or ExecuteReader reach the caller, while errors in the
    ''' row copy are swallowed.
    ''' </summary>
    Function InfTipoCaja(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, _
                         ByVal SucCodigo As Long, ByVal SucDescripcion As String, Optional ByVal desdecodigo As String = "", Optional ByVal hastacodigo As String = "", Optional ByVal menu As Long = 0) As DataSet
        'recuperamos los datos en el data set
        Dim dr As DataRow
        Dim ds As New DataSet
        ds.ReadXml(Direccion)
        'recuperamos los datos en la base de datos
        cnn = ser.Abrir()
        sql = " SELECT T.CODTIPOCAJA AS CODTIPOCAJA," & _
              "RTRIM(T.NUMTIPOCAJA) AS NUMTIPOCAJA, RTRIM(T.DESTIPOCAJA) AS DESTIPOCAJA," & _
              "RTRIM(T.disponibilidad) AS disponibilidad, " & _
              " RTRIM(T.FECGRA) AS FECGRA, RTRIM(U.DESUSUARIO) AS DESUSUARIO, " & _
              " (SELECT CASE " & _
              " WHEN(SELECT (TS.disponibilidad) FROM TIPOCAJA TS WHERE T.CODTIPOCAJA = TS.CODTIPOCAJA AND CODEMPRESA = " + EmpCodigo.ToString + ") = 0 THEN 'NO' " & _
              " WHEN(SELECT (TS.disponibilidad) FROM TIPOCAJA TS WHERE T.CODTIPOCAJA = TS.CODTIPOCAJA AND CODEMPRESA = " + EmpCodigo.ToString + ") = 1 THEN 'SI' " & _
              "END AS DISPONIBILIDAD) AS DISPONIBILIDAD " & _
              "FROM TIPOCAJA T " & _
              " INNER JOIN USUARIO U ON T.CODUSUARIO = U.CODUSUARIO AND T.CODEMPRESA = U.CODEMPRESA " & _
              " WHERE T.CODEMPRESA = " + EmpCodigo.ToString + " " & _
              " ORDER BY T.NUMTIPOCAJA "
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                Dim cantidad As Long = 0
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr.Item("Campo1") = dar("NUMTIPOCAJA")
                    dr.Item("Campo2") = dar("DESTIPOCAJA")
                    ' Only number, description and availability are copied. The user and date
                    ' columns the query returns do not reach the report.
                    dr.Item("Campo5") = dar("DISPONIBILIDAD")
                    ds.Tables("Detalle").Rows.Add(dr)
                    cantidad = cantidad + 1
                End While
                dr = ds.Tables("Cabecera").NewRow
                dr.Item("Campo1") = EmpDescripcion
                dr.Item("Numero1") = cantidad
                ds.Tables("Cabecera").Rows.Add(dr)
            Catch
            Finally
                dar.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try

        Return ds

    End Function

End Class
