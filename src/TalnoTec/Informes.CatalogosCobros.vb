Partial Public Class Informes

    ''' <summary>
    ''' Expense-type catalogue. The two subqueries fetch the linked account number and description
    ''' of the same company, cast to VARCHAR(40), and ISNULL gives empty strings to a type with no
    ''' account. The inner join to USUARIO drops any type whose CODUSUARIO has no user row.
    ''' </summary>
    Public Function InfTipoEgreso() As DataSet
        ds.Clear()
        ' This first ReadXml sits outside the Try, so a failure here reaches the caller instead of
        ' the message box.
        ds.ReadXml(direccion)

        sql = "SELECT RTRIM(T.NUMTIPOEGRESO) AS NUMTIPOEGRESO, RTRIM(T.DESTIPOEGRESO) AS DESTIPOEGRESO, ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & empCodigo & " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & empCodigo & " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, T.PRIORIDAD AS PRIORIDAD, U.DESUSUARIO AS USUARIO, CONVERT(VARCHAR(10), T.FECGRA, 103) AS FECGRA " &
              "FROM TIPOEGRESO T INNER JOIN USUARIO U ON T.CODUSUARIO = U.CODUSUARIO " &
              "WHERE T.CODEMPRESA = " & empCodigo & " ORDER BY T.NUMTIPOEGRESO "
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)

            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader

            Do While dr.Read = True
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMTIPOEGRESO")
                row.Item("Campo2") = dr.Item("DESTIPOEGRESO")
                row.Item("Campo3") = dr.Item("NUMPLANCUENTA")
                row.Item("Campo4") = dr.Item("DESPLANCUENTA")
                row.Item("Campo5") = dr.Item("USUARIO")
                row.Item("Campo6") = dr.Item("FECGRA")
                ' PRIORIDAD 1 prints SI, and every other value prints NO.
                If dr.Item("PRIORIDAD") = 1 Then
                    row.Item("Campo7") = "SI"
                Else
                    row.Item("Campo7") = "NO"
                End If
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Currency catalogue. The CASE expressions turn DECIMALES and PRIORIDAD from 0/1 into NO/SI,
    ''' PRIORIDAD is reported as PREDETERMINADO, and any other value becomes NULL. tipo 1 sorts by
    ''' the zero-padded number, and any other value sorts by the raw code.
    ''' </summary>
    Public Function infMoneda(tipo As Byte) As DataSet
        ds.Clear()
        sql = "SELECT REPLICATE('0',5-LEN(RTRIM(NUMMONEDA)))+LTRIM(RTRIM(NUMMONEDA)) AS NUMERO, RTRIM(NUMMONEDA) AS CODIGO, RTRIM(DESMONEDA) AS DESCRIPCION, RTRIM(SIMBOLO) AS SIMBOLO, CASE DECIMALES WHEN 0 THEN 'NO' WHEN 1 THEN 'SI' END AS DECIMALES, CASE PRIORIDAD WHEN 0 THEN 'NO' WHEN 1 THEN 'SI' END AS PREDETERMINADO FROM MONEDA WHERE CODEMPRESA = " & empCodigo & " ORDER BY "
        If tipo = 1 Then
            sql = sql + " NUMERO"
        Else
            sql = sql + " CODIGO"
        End If
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)

            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader

            Do While dr.Read = True
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("SIMBOLO")
                row.Item("Campo4") = dr.Item("DECIMALES")
                row.Item("Campo5") = dr.Item("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Received-cheques report. The fixed query reads every cheque of the company through the cash
    ''' entry, the invoices it paid and their client. condiciones, tipoFecha, orden and Ascendente
    ''' are inserted as SQL text, and the description parameters only fill the header. Each row also
    ''' gets its amount converted into the report currency.
    ''' </summary>
    Public Function InfCajaChequesRecibidos(desdeSucursal As String, hastaSucursal As String, desdeCliente As String, hastaCliente As String, desdeBanco As String, hastaBanco As String, desdeEstado As String, hastaEstado As String, desdeFecha As String, hastaFecha As String, desdeMoneda As String, hastaMoneda As String, desSucursal1 As String, desSucursal2 As String, desCliente1 As String, desCliente2 As String, desBanco1 As String, desBanco2 As String, desEstado1 As String, desEstado2 As String, desMoneda1 As String, desMoneda2 As String, codMoneda As Long, MonedaInforme As String, desMonedaInforme As String, CotizacionMonedaInf As Decimal, decimalMonedaInf As Integer, condiciones As String, orden As String, desOrden As String, Ascendente As String, tipoFecha As String) As DataSet

        ds.Clear()

        'CAJACHEQUESRECIBIDOS
        sql = "SELECT RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO)+' , '+RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CR.NUMCHEQUE) AS NUMCHEQUE, " &
              "CR.CODMONEDA AS CODMONEDA, " &
              "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " &
              "RTRIM(M.DESMONEDA) AS DESMONEDA, " &
              "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " &
              "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " &
              "RTRIM(B.NUMBANCO) AS NUMBANCO, " &
              "RTRIM(B.DESBANCO) AS DESBANCO, " &
              "CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAMOV, " &
              "CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS FECHAVENCIMIENTO, " &
              "CONVERT(VARCHAR(10), CR.FECGRA, 103) AS FECGRA, " &
              "RTRIM(E.NUMESTADO) AS NUMESTADO, " &
              "RTRIM(E.DESESTADO) AS DESESTADO, " &
              "RTRIM(U.USUGRA) AS USUGRA, " &
              "CR.IMPORTE AS IMPORTE, " &
              "(CR.IMPORTE * CR.COTIZACION1) AS IMPORTEINFORME, " &
              "RTRIM(CR.LIBRADOR) AS LIBRADOR " &
              "FROM CAJAINGRESOS I " &
              "INNER JOIN CAJAFACTURASCOBRADAS FC ON I.CODINGRESO = FC.CODINGRESO " &
              "INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " &
              "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " &
              "INNER JOIN CAJAFORMACOBRO FR ON I.CODINGRESO = FR.CODINGRESO " &
              "INNER JOIN CAJACHEQUESRECIBIDOS CR ON FR.CODFORMACOBRO = CR.CODFORMACOBRO AND FR.CODINGRESO = CR.CODINGRESO " &
              "INNER JOIN MONEDA M ON CR.CODMONEDA = M.CODMONEDA " &
              "INNER JOIN SUCURSAL S ON CR.CODSUCURSAL = S.CODSUCURSAL " &
              "INNER JOIN BANCO B ON CR.CODBANCO = B.CODBANCO " &
              "INNER JOIN ESTADOCHEQUE E ON CR.CODESTADO = E.CODESTADO " &
              "INNER JOIN USUARIO U ON CR.CODUSUARIO = U.CODUSUARIO " &
              "WHERE CR.CODEMPRESA = " & empCodigo & " "
        ' condiciones follows the company filter, so it must start with AND and end with a space,
        ' because ORDER BY follows directly. tipoFecha is a column placed inside CONVERT(DATETIME,
        ' ..., 103), so rows sort by that date within branch and state. orden and Ascendente come
        ' right after NUMCHEQUE: orden ', CLIENTE' with Ascendente ' DESC' gives 'NUMCHEQUE ,
        ' CLIENTE DESC', while an empty orden makes Ascendente apply to NUMCHEQUE.
        sql = sql & condiciones & "ORDER BY S.NUMSUCURSAL, E.NUMESTADO, CONVERT(DATETIME, " & tipoFecha & ", 103), NUMBANCO, NUMCHEQUE " & orden & Ascendente

        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)

            cmd.Connection = sqlc
            cmd.CommandText = sql

            ' The join goes through CAJAFACTURASCOBRADAS, so a cash entry that paid several
            ' invoices returns each of its cheques once per invoice, each time with that invoice's
            ' client.
            dr = cmd.ExecuteReader

            Do While dr.Read = True
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("NUMSUCURSAL")
                row.Item("Campo2") = dr.Item("DESSUCURSAL")
                row.Item("Campo3") = dr.Item("NUMESTADO")
                row.Item("Campo4") = dr.Item("DESESTADO")

                ' Only the exact text CR.FECHAVCTO swaps the dates: Campo5 then shows the due date
                ' with its label and Campo12 the movement date. Any other tipoFecha shows the
                ' movement date first.
                If tipoFecha = "CR.FECHAVCTO" Then
                    row.Item("Campo5") = dr.Item("FECHAVENCIMIENTO")
                    row.Item("Campo14") = "Fecha Vencimiento"
                    row.Item("Campo12") = dr.Item("FECHAMOV")

                    row.Item("Campo15") = " Emision"
                Else

                    row.Item("Campo5") = dr.Item("FECHAMOV")
                    row.Item("Campo14") = "Fecha Movimiento"
                    row.Item("Campo12") = dr.Item("FECHAVENCIMIENTO")

                    row.Item("Campo15") = " Vcto."
                End If


                row.Item("Campo6") = dr.Item("NUMBANCO")
                row.Item("Campo7") = dr.Item("DESBANCO")
                row.Item("Campo8") = dr.Item("NUMCHEQUE")
                row.Item("Campo9") = dr.Item("NUMCLIENTE")
                row.Item("Campo10") = dr.Item("CLIENTE")
                row.Item("Campo11") = dr.Item("NUMMONEDA")
                row.Item("Campo13") = dr.Item("LIBRADOR")


                ' Numero1 keeps the cheque's own amount. Numero2 is unchanged when the cheque is
                ' already in codMoneda. Otherwise it is IMPORTE times COTIZACION1 divided by
                ' CotizacionMonedaInf and rounded: 100 at a rate of 40 with a report rate of 8 and
                ' 2 decimals gives 4000 / 8 = 500.
                row.Item("Numero1") = dr.Item("IMPORTE")
                If codMoneda = dr.Item("CODMONEDA") Then
                    row.Item("Numero2") = dr.Item("IMPORTE")
                Else
                    row.Item("Numero2") = Math.Round((dr.Item("IMPORTEINFORME") / CotizacionMonedaInf), decimalMonedaInf)
                End If

                row.Item("Numero3") = CotizacionMonedaInf

                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ' Each range bound is printed with its description, a code and a name joined by one
            ' space. The dates are printed as received.
            row.Item("Campo2") = MonedaInforme & " " & desMonedaInforme
            row.Item("Campo3") = desOrden.ToUpper
            row.Item("Campo4") = desdeSucursal & " " & desSucursal1
            row.Item("Campo5") = hastaSucursal & " " & desSucursal2
            row.Item("Campo6") = desdeCliente & " " & desCliente1
            row.Item("Campo7") = hastaCliente & " " & desCliente2
            row.Item("Campo8") = desdeBanco & " " & desBanco1
            row.Item("Campo9") = hastaBanco & " " & desBanco2
            row.Item("Campo10") = desdeEstado & " " & desEstado1
            row.Item("Campo11") = hastaEstado & " " & desEstado2

            row.Item("Campo12") = desdeFecha
            row.Item("Campo13") = hastaFecha

            row.Item("Campo14") = desdeMoneda & " " & desMoneda1
            row.Item("Campo15") = hastaMoneda & " " & desMoneda2

            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' Only ex.Message is shown here, and rows added before the error stay in ds.
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(sqlc)

        End Try

        Return ds

    End Function


    ''' <summary>
    ''' Collector catalogue. The left join keeps collectors without a linked user, and ISNULL prints
    ''' an empty user name for them. tipo 1 sorts by the number padded to five characters.
    ''' </summary>
    Public Function infCobrador(tipo As Byte) As DataSet
        ds.Clear()
        sql = " SELECT REPLICATE('0',5-LEN(RTRIM(C.NUMCOBRADOR)))+LTRIM(RTRIM(NUMCOBRADOR)) AS NUMERO, " _
            & " RTRIM(C.NUMCOBRADOR) AS CODIGO, RTRIM(C.DESCOBRADOR) AS DESCRIPCION, " _
            & " ISNULL(RTRIM(U.DESUSUARIO), '') AS DESUSUARIO " _
            & " FROM COBRADOR C " _
            & " LEFT OUTER JOIN USUARIO U ON " _
            & " C.USUARIO = U.CODUSUARIO " _
            & " WHERE C.CODEMPRESA = " & empCodigo & " " _
            & " ORDER BY "
        If tipo = 1 Then
            sql = sql + " NUMERO"
        Else
            sql = sql + " CODIGO"
        End If
        Try
            ds.ReadXml(direccion)

            ser.Abrir(sqlc)

            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader



            Do While dr.Read = True
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = dr.Item("CODIGO")
                row.Item("Campo2") = dr.Item("DESCRIPCION")
                row.Item("Campo3") = dr.Item("DESUSUARIO")

                ds.Tables("Detalle").Rows.Add(row)
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Annulled-collections report. The outer query returns one row per CODCOBROSANULADOS, taking
    ''' MAX of the other columns within each group. For each of those rows a second query lists its
    ''' payment forms, and every payment-form row becomes one Detalle row that repeats the outer
    ''' columns. condiciones and orden are inserted as SQL text.
    ''' </summary>
    Public Function InfCobrosAnulados(moneda_informe As Long, moneda_descripcion As String, cotizacion As Decimal, CanDecimales As Integer, cliente_desde As String, cliente_descripcion_desde As String, cliente_hasta As String, cliente_descripcion_hasta As String, cobrador_desde As String, cobrador_descripcion_desde As String, cobrador_hasta As String, cobrador_descripcion_hasta As String, fecha_desde As String, fecha_hasta As String, codMoneda As Long, Optional condiciones As String = "", Optional orden As String = "") As DataSet

        ds.Clear()
        Try

            ' NUMCOBRADORORDEN pads the collector number with zeros to ten characters, so ordering
            ' follows the numeric value: '7' becomes '0000000007' and sorts before '0000000012'.
            sql = "SELECT REPLICATE('0',10-LEN(MAX(CB.NUMCOBRADOR)))+LTRIM(RTRIM(MAX(CB.NUMCOBRADOR))) AS NUMCOBRADORORDEN, MAX(RTRIM(CB.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(CB.DESCOBRADOR)) AS COBRADOR, MAX(C.CODMONEDA) AS CODMONEDA, C.CODCOBROSANULADOS AS CODCOBRANZA, MAX(CONVERT(VARCHAR(10), C.FECHACOBRO,103)) AS FECHACREDITO, ISNULL(MAX(RTRIM(TC.NUMTIPOCOMPRO)),'') AS TIPOCREDITO, ISNULL(MAX(RTRIM(C.NUMCOMPROBANTE)),'') AS NROCREDITO, MAX(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, MAX(RTRIM(Z.DESZONA)) AS ZONA, MAX(C.CODMONEDA) AS CODMONEDA, MAX(C.IMPORTERECIBO) AS IMPORTERECIBO, (MAX(C.IMPORTERECIBO) * MAX(C.COTIZACION1MR)) AS IMPORTERECIBOINFORME " _
              & "FROM COBROSANULADOS C, SUCURSAL S, COBRADOR CB, TIPOCOMPROBANTE TC, MONEDA M, CLIENTES CL, ZONA Z " _
              & "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CB.CODCOBRADOR AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND C.CODCLIENTE = CL.CODCLIENTE AND C.CODMONEDA = M.CODMONEDA AND CL.CODZONA = Z.CODZONA AND C.CODEMPRESA = " & empCodigo & " "

            ' A non-blank orden adds extra sort keys after NUMCOBRADORORDEN. condiciones goes
            ' before GROUP BY, which starts with a space, so condiciones only needs to begin with
            ' AND.
            If orden.Trim <> "" Then
                sql = sql & condiciones & " GROUP BY C.CODCOBROSANULADOS ORDER BY NUMCOBRADORORDEN, " & orden
            Else
                sql = sql & condiciones & " GROUP BY C.CODCOBROSANULADOS ORDER BY NUMCOBRADORORDEN "
            End If

            ds.ReadXml(direccion)

            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Do While dr.Read = True
                ' The inner query always sets BAN to 0, so the Case 0 branch below always runs.
                ' CAMPO8 is the trimmed currency number followed by a dot, or empty when no
                ' currency row matches.
                sql = "SELECT 0 AS BAN, C.CODCOBROSANULADOS AS CAMPO0, RTRIM(TFC.DESFORCOBRO) AS CAMPO1, '' AS CAMPO2, '' AS CAMPO3, '' AS CAMPO4, C.IMPORTECOBRO AS CAMPO5, C.COTIZACION1 AS CAMPO6, C.CODMONEDA AS CAMPO7, " _
            & "ISNULL((SELECT RTRIM(M.NUMMONEDA)+'.' " _
            & " FROM MONEDA M " _
            & "WHERE M.CODMONEDA = C.CODMONEDA), '') AS CAMPO8 " _
            & "FROM COBROSANULADOS C, TIPOFORMACOBRO TFC" _
            & " WHERE C.CODEMPRESA = " & empCodigo & " AND C.CODFORCOBRO = TFC.CODFORCOBRO AND C.CODCOBROSANULADOS = " & dr.Item("CODCOBRANZA") & " "

                ' dr is still open on sqlc at this point, so the inner reader runs on the second
                ' connection, sqlc1.
                ser.Abrir(sqlc1)

                cmd1.Connection = sqlc1
                cmd1.CommandText = sql

                dr1 = cmd1.ExecuteReader
                Try
                    While dr1.Read = True
                        row = ds.Tables("Detalle").NewRow
                        row.Item("Campo7") = dr.Item("NUMCOBRADOR")
                        row.Item("Campo18") = dr.Item("COBRADOR")
                        row.Item("Campo13") = dr.Item("FECHACREDITO")
                        row.Item("Campo14") = dr.Item("TIPOCREDITO")
                        row.Item("Campo5") = dr.Item("CODCOBRANZA")
                        row.Item("Campo15") = dr.Item("NROCREDITO")
                        row.Item("Campo16") = dr.Item("CLIENTE")
                        row.Item("Campo17") = dr.Item("ZONA")
                        ' Numero4 and Numero5 both receive the receipt total, converted as in the
                        ' cheque report when the currency differs from codMoneda. The total
                        ' repeats on every payment-form row of the same code.
                        If codMoneda = dr.Item("CODMONEDA") Then
                            row.Item("Numero5") = dr.Item("IMPORTERECIBO")
                            row.Item("Numero4") = dr.Item("IMPORTERECIBO")
                        Else
                            row.Item("Numero5") = Math.Round((dr.Item("IMPORTERECIBOINFORME") / cotizacion), CanDecimales)
                            row.Item("Numero4") = Math.Round((dr.Item("IMPORTERECIBOINFORME") / cotizacion), CanDecimales)
                        End If

                        Select Case dr1.Item("BAN")
                            Case 0
                                row.Item("Campo1") = dr1.Item("CAMPO1")
                                row.Item("Campo2") = dr1.Item("CAMPO2")
                                row.Item("Campo3") = dr1.Item("CAMPO3")
                                row.Item("Campo10") = dr1.Item("CAMPO4")
                                row.Item("Campo11") = dr1.Item("CAMPO8")
                                row.Item("Numero1") = dr1.Item("CAMPO5")
                        End Select
                        ds.Tables("Detalle").Rows.Add(row)

                    End While
                Catch ex As Exception
                    ' An error while reading one code's payment forms is shown, and the loop moves
                    ' on to the next code. Rows already added for that code stay.
                    MsgBox(ex.Message)
                End Try
                dr1.Close()
            Loop

            row = ds.Tables("Cabecera").NewRow
            row.Item("Campo1") = empDescripcion
            row.Item("Campo7") = moneda_descripcion
            row.Item("Campo2") = cliente_desde
            row.Item("Campo16") = cliente_descripcion_desde
            row.Item("Campo3") = cliente_hasta
            If cliente_hasta.Trim = "" Then row.Item("Campo17") = "Todos" Else row.Item("Campo17") = cliente_descripcion_hasta
            row.Item("Campo4") = cobrador_desde
            row.Item("Campo18") = cobrador_descripcion_desde
            row.Item("Campo5") = cobrador_hasta
            If cobrador_hasta.Trim = "" Then row.Item("Campo19") = "Todos" Else row.Item("Campo19") = cobrador_descripcion_hasta
            row.Item("Campo14") = fecha_desde
            If fecha_hasta.Trim = "" Then row.Item("Campo6") = "Todos" Else row.Item("Campo6") = fecha_hasta
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Both connections are closed here, whether the loop finished or failed.
            ser.Cerrar(sqlc)
            ser.Cerrar(sqlc1)
        End Try
        Return ds
    End Function
End Class
