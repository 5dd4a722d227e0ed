' Read-only queries load the data needed to show a stored sale: its header, its item lines or
' those of a budget, its payment forms with their cheques, cards and credit notes, installments,
' linked budgets, containers, and product price, stock and priority lookups. Almost every method
' follows the same steps: call ser.Abrir(sqlc), clear a DataTable held by the class, build a
' statement by concatenation into the shared sql field, point the shared cmd at sqlc, fill through
' a new SqlDataAdapter, and call ser.Cerrar(sqlc) in Finally. Because cmd, sql, da, dr and the
' result tables are shared fields, calls must not overlap. A table returned earlier is emptied and
' refilled by the next call to the same method.
Imports System.Data.SqlClient
Imports BD
Imports Funcion

Partial Public Class Ventas

    '01
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable

        ' Returns the sale header. The inner joins require a matching client, currency, seller,
        ' branch, voucher type and user, with the user matched on both code and company; if any is
        ' missing, no row is returned. Sales whose ESTADO is 5 are excluded. Each
        ' CAJAFACTURASCOBRADAS row linked to the sale adds its own header row.
        ser.Abrir(sqlc)

        ' Only the rows are cleared, so the columns from earlier fills stay in place and Fill
        ' reuses them.
        dtDescripcion.Rows.Clear()

        ' Style 103 gives dd/mm/yyyy, and style 108 cut to VARCHAR(5) keeps hh:mi, so
        ' FECHAGRABACION reads like "31/12/2023  14:05". IMPORTECOBRO turns every payment form
        ' into the receipt's currency: forms of 50,000 at rate 1 and 10 at rate 7,000 sum to
        ' 120,000, divided by a receipt rate of 1, giving 120,000. When there is no receipt, the
        ' result becomes 0. The deposit comes from a second join to SUCURSAL through CODDEPOSITO.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, V.CODDEPOSITO, " & vbCrLf & _
              " SU.NUMSUCURSAL AS NUMDEPOSITO, SU.DESSUCURSAL AS DESDEPOSITO, " & vbCrLf & _
              "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, V.TOTALDESCUENTO, V.COTIZACION1, " & vbCrLf & _
              "V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, " & vbCrLf & _
              "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf & _
              "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & vbCrLf & _
              "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf & _
              "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf & _
              "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & vbCrLf & _
              "ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 FROM CAJAFORMACOBRO CFC " & vbCrLf & _
              "WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & vbCrLf & _
              "ISNULL(CI.VUELTO, 0) AS VUELTO, " & vbCrLf & _
              "RTRIM(US.DESUSUARIO) AS USUARIO, ISNULL(V.CODTICKET,0) AS CODTICKET,  " & vbCrLf & _
              "CONVERT(VARCHAR(10), V.FECGRA, 103) + '  ' + CONVERT(VARCHAR(5), V.FECGRA, 108) AS FECHAGRABACION, RTRIM(V.NROTIMBRADO) AS NROTIMBRADO, " & vbCrLf & _
              "RTRIM(ISNULL(CH.DESCHOFER, '')) AS CHOFER, " & vbCrLf & _
              "RTRIM(ISNULL(CH.NUMCEDULA,'')) AS NUMCI, " & vbCrLf & _
              "RTRIM(ISNULL(VH.CHAPANRO,'')) AS CHAPA " & vbCrLf & _
              "FROM VENTAS V INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
              "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
              "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf & _
              "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & vbCrLf & _
              "AND V.CODEMPRESA = US.CODEMPRESA " & vbCrLf & _
              "LEFT JOIN CHOFERES CH ON V.CODCHOFER = CH.CODCHOFER " & vbCrLf & _
              "LEFT JOIN VEHICULOS VH ON V.CODVEHICULO = VH.CODVEHICULO " & vbCrLf & _
              "LEFT OUTER JOIN SUCURSAL SU ON SU.CODSUCURSAL = V.CODDEPOSITO " & vbCrLf & _
              "LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & vbCrLf & _
              "LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
              "WHERE V.CODVENTA = " & codigo_de_busqueda & _
              " AND V.ESTADO <> 5"
        
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)

        Catch ex As Exception

        Finally
            ' Finally runs whether Fill succeeds or throws. If the query fails, no error reaches
            ' the caller and the table holds whatever rows were filled, or none.
            ser.Cerrar(sqlc)

        End Try

        Return dtDescripcion

    End Function
    '02
    Public Function DsRecorrerDetalle(ByVal codigo As Long, Optional ByVal tipo As Integer = 0) As DataTable

        ' Returns item lines in LINEANUMERO order: sale lines when tipo is 0, and budget lines for
        ' any other value. Both branches fill the same dtDetalle.
        ser.Abrir(sqlc)

        dtDetalle.Rows.Clear()
        sql = ""

        ' The budget query copies CANTIDAD into both CANTIDADBRUTA and CANTIDAD, fixes
        ' COSTOPROMEDIO at 0, and renames DESCUENTO to DESC so callers read the same names as in
        ' the sale query. It adds the budget currency and rate and lacks CANTIDADMINIMA,
        ' CANTIDADENVASE and CODSUCURSAL. DESC is bracketed in the sale query because it is a
        ' reserved word.
        If tipo = 0 Then
            '-- ventas 
            sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADBRUTA AS CANTIDADBRUTA, " & _
                "V.CANTIDADMINIMA AS CANTIDADMINIMA, V.CANTIDADENVASE AS CANTIDADENVASE, " & _
                "V.CANTIDADVENTA AS CANTIDAD, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & _
                "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, " & _
                "V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
                "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, " & _
                "I.COHEFICIENTE, V.CODSUCURSAL AS CODSUCURSAL, CL.CLIENTEEXENTO " & _
                "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & _
                "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & _
                "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & _
                "WHERE V.CODVENTA = " & codigo & " ORDER BY V.LINEANUMERO"

        Else
            '-- presupuestos
            sql = "SELECT PRE.CODPRESUPUESTO, PRE.CODPRODUCTO, PRE.CANTIDAD AS CANTIDADBRUTA, " & _
                  "PRE.CANTIDAD AS CANTIDAD, 0 AS COSTOPROMEDIO, " & _
                  "PRE.PRECIOVENTABRUTO, PRE.PRECIOVENTANETO, PRE.PRECIOVENTALISTA, " & _
                  "PRE.COSTOULTIMO, PRE.IVA, PRE.DESCUENTO AS 'DESC', PRE.PORCENCOMI, " & _
                  "PREV.CODMONEDA AS MONEDAPRESUPUESTO, PREV.COTIZACION1 AS COTIZACION, " & _
                  "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
                  "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, CL.CLIENTEEXENTO " & _
                  "FROM PRESUPUESTOVENTASDETALLE PRE INNER JOIN PRODUCTOS P ON PRE.CODPRODUCTO = P.CODPRODUCTO " & _
                  "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                  "INNER JOIN PRESUPUESTOVENTAS PREV ON PRE.CODPRESUPUESTO = PREV.CODPRESUPUESTO " & _
                  "INNER JOIN CLIENTES CL ON PREV.CODCLIENTE = CL.CODCLIENTE " & _
                  "WHERE PRE.CODPRESUPUESTO = " & codigo & " ORDER BY PRE.LINEANUMERO"

        End If




        Try

            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            ' Fill adds any columns the table does not already have. After a sale call followed by
            ' a budget call, dtDetalle holds the columns of both queries, and the ones the current
            ' query does not return stay null.
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function
    '11
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As DataTable
        ' Lists the payment forms of one receipt in CODFORMACOBRO order, with the amount in its
        ' own currency and both rates.
        ser.Abrir(sqlc)

        dtFormaCobro.Rows.Clear()

        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, " & _
              "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, " & _
              "FC.IMPORTE AS IMPORTEFORMACOBRO, COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 " & _
              "FROM CAJAFORMACOBRO FC INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & _
              "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
              "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaCobro)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtFormaCobro


    End Function

    ''' <summary>
    ''' Lists the cheques of the same receipt, ordered and keyed by CODFORMACOBRO, so each cheque
    ''' can be matched to its row from DsRecorrerFormasCobro. VENCIMIENTO is returned as dd/mm/yyyy
    ''' text.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)

        dtCheque.Rows.Clear()

        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
              "RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, " & _
              "RTRIM(C.LIBRADOR) AS LIBRADOR,CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " & _
              "FROM CAJACHEQUESRECIBIDOS C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
              "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheque)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtCheque


    End Function

    ''' <summary>
    ''' Cards of the receipt, keyed by CODFORMACOBRO in the same way as cheques. A card whose
    ''' CODTARJETA has no TIPOTARJETA row is dropped by the inner join.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)

        dtTarjeta.Rows.Clear()

        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, " & _
              "RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA " & _
              "FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
              "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtTarjeta


    End Function

    ''' <summary>
    ''' Credit notes used as payment in the receipt, keyed by CODFORMACOBRO.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As DataTable
        ser.Abrir(sqlc)

        dtNotaCredito.Rows.Clear()

        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO " & _
              "FROM CAJANOTACREDITO NC " & _
              "WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)

        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtNotaCredito


    End Function


    Public Function DsRecorrerCuotas(ByVal codigo_venta As Long) As DataTable

        ' A new table is made on each call, so unlike the other methods the result is not shared
        ' or overwritten by later calls.
        Dim dtAux As New DataTable("COBRANZA")
        ser.Abrir(sqlc)

        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, " & _
              "F.FECHAVCTO AS VENCIMIENTO, F.FECGRA FROM FACTURACOBRAR F " & _
              "WHERE F.CODVENTA = " & codigo_venta & " "
        ' There is no Catch, so a failing query reaches the caller, after Finally has run. With no
        ' ORDER BY, the installment order depends on the database.
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtAux)


        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtAux


    End Function

    '25
    Public Function DsRecorrerPresupuestoVenta(ByVal codigo As Long) As DataTable
        ' Budgets linked to the sale through VENTASPRESUPUESTO, sorted by voucher number text and
        ' then by budget number.
        ser.Abrir(sqlc)

        dtPresupuestoVenta.Rows.Clear()

        sql = "SELECT P.CODPRESUPUESTO, T.CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, P.NUMPRESUPUESTO " & _
              "FROM VENTASPRESUPUESTO VP INNER JOIN PRESUPUESTOVENTAS P ON VP.CODPRESUPUESTO = P.CODPRESUPUESTO " & _
              "INNER JOIN TIPOCOMPROBANTE T ON P.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
              "WHERE VP.CODVENTA = " & codigo & " " & _
              "ORDER BY COMPROBANTE, NUMPRESUPUESTO"


        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPresupuestoVenta)

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtPresupuestoVenta

    End Function


    '04
    Public Function ProductoDatos(ByVal codigoProducto As Long) As DataTable

        ser.Abrir(sqlc)

        dtProducto.Rows.Clear()
        ' The inner join to DESCUENTOPRODUCTO means a product without a matching discount row
        ' returns no row at all. A null COSTOPP comes back as 0.
        sql = "SELECT RTRIM(DESPRODUCTO) AS DESPRODUCTO, CODMONEDA, " & _
              "PORCENTAJEDESCUENTO, COSTOANTERIOR, ULTIMOCOSTO, ISNULL(COSTOPP, 0) AS COSTOPP, " & _
              "I.PORCENTAJEIVA, I.COHEFICIENTE, P.ACTUALIZARSTOCK " & _
              "FROM PRODUCTOS P INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
              "INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & _
              "WHERE CODPRODUCTO = " & codigoProducto & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtProducto)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtProducto

    End Function

    '09

    Public Function OrdenPrioridad(ByVal campo_Cod As String, _
                                     ByVal campo_Num As String, _
                                     ByVal campo_Des As String, _
                                     ByVal nombre_tabla As String, _
                                     ByVal valor_empresa As Long) As DataTable

        ser.Abrir(sqlc)

        dtPrioridad.Rows.Clear()


        ' Example: ("CODA", "NUMA", "DESA", "TABLA", 1) builds SELECT CODA, RTRIM(NUMA) AS NUMA,
        ' RTRIM(DESA) AS DESA FROM TABLA WHERE CODEMPRESA = 1 AND ORDEN = 1. The trimmed columns
        ' keep their own names, and the table must have CODEMPRESA and ORDEN columns.
        sql = "SELECT " & campo_Cod & " , RTRIM(" & campo_Num & ") AS " & campo_Num & " , " & _
              "RTRIM(" & campo_Des & ") AS  " & campo_Des & "  " & _
              "FROM " & nombre_tabla & "  WHERE CODEMPRESA = " & valor_empresa & "  " & _
              "AND ORDEN = 1"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrioridad)


        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtPrioridad

    End Function

    '10
    Public Function ProductoPrecio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataTable

        ser.Abrir(sqlc)

        dtPrecio.Rows.Clear()

        sql = ""

        ' A branch of 0 drops the branch filter and returns the product's prices for every branch
        ' of the company. Example: branch 3 keeps only rows with CODSUCURSAL = 3. In both branches
        ' a null PRECIOVENTA comes back as 0.
        If (codigo_sucursal <> 0) Then
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9) " & _
                  "SET @EMPRE = " & codigo_empresa & _
                  " SET @SUCU = " & codigo_sucursal & _
                  " SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & _
                        "ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR WHERE PR.CODPRODUCTO = " & codigo_de_producto & _
                  " AND PR.CODEMPRESA = @EMPRE" & _
                  " AND PR.CODSUCURSAL = @SUCU"
        Else
            sql = "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, " & _
                  "ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR WHERE PR.CODPRODUCTO = " & codigo_de_producto & _
                  " AND PR.CODEMPRESA = " & codigo_empresa & _
                  " "
        End If
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtPrecio)

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtPrecio

    End Function

    ''' <summary>
    ''' Returns the stock quantity of a product in a branch. It reads the first row only and returns
    ''' 0 when there is no row or when anything throws. A null CANTIDAD makes CDec throw, so it also
    ''' yields 0.
    ''' </summary>
    Public Function ProductoSucursal(ByVal codigoProducto As Long, ByVal codigoSucursal As Long) As Decimal

        ser.Abrir(sqlc)

        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSAL PS " & _
              "WHERE PS.CODPRODUCTO = " & codigoProducto & " AND PS.CODSUCURSAL = " & codigoSucursal & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            If dr.HasRows = True Then
                dr.Read()
                Return CDec(dr("CANTIDAD"))

            End If
            Return 0
        Catch
            Return 0
        Finally
            ' Finally still runs after the Return statements above, so the reader is closed before
            ' ser.Cerrar and before cmd is reused.
            dr.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    '28

    Public Function DsRecorrerEnvase(ByVal codigo As Long) As DataTable

        ser.Abrir(sqlc)

        dtEnvase.Rows.Clear()
        ' Lists the containers of a sale. SUBTOTAL is quantity times weight (4 units of 2.5 give
        ' 10), and a null LOTE is returned as an empty string. There is no ORDER BY.
        sql = " SELECT VE.CODPRODUCTO, VE.LINEANUMERO, " & _
              " E.CODENVASE, RTRIM(E.NUMENVASE) AS NUMENVASE, RTRIM(E.DESENVASE) AS DESENVASE, " & _
              " VE.CANTIDAD, VE.PESO, (VE.CANTIDAD * VE.PESO) AS SUBTOTAL, " & _
              " VE.CONTROLARPESO, VE.CONTROLARSTOCK , ISNULL(VE.LOTE,'') AS LOTE" & _
              " FROM VENTASENVASE VE INNER JOIN ENVASE E ON E.CODENVASE = VE.CODENVASE " & _
              " WHERE VE.CODVENTA = " & codigo

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtEnvase)

        Catch ex As Exception

            MsgBox(ex.ToString)

        Finally
            ser.Cerrar(sqlc)

        End Try

        Return dtEnvase


    End Function


End Class
