Option Strict Off
Option Explicit On

Imports Funcion.Cadena
Imports Funcion.Fecha

Imports System.Data.SqlClient

Partial Public Class Informes



    ''' <summary>
    ''' Builds the cash-box transfer report. Each egress in CAJAEGRESOS is joined through
    ''' CODINGRESOTRANSF to the ingress it produced in CAJAINGRESOS, so one row holds both boxes,
    ''' both currencies and both amounts. The query text is built first, then the layout is loaded
    ''' from the XML at direccion, rows are copied into Detalle, and one Cabecera row echoes the
    ''' filters. Amounts are also restated in the report currency codMoneda, with the caller's
    ''' cotizacion as divisor. The members ds, sql, sqlc, cmd, dr and row are not declared here and
    ''' are overwritten on every call, so calls must not overlap.
    ''' </summary>
    Public Function infControlTransferenciaCajas(ByVal desdeCaja As String, ByVal hastaCaja As String, ByVal desdeFecha As String, ByVal hastaFecha As String, _
                                            ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, _
                                            ByVal condicionesIngreso As String, ByVal condicionesEgreso As String, _
                                             ByVal DesdeCentro As String, ByVal HastaCentro As String) As DataSet

        ' The same ds is reused and returned, so clearing it first keeps rows from an earlier
        ' report out of this one.
        ds.Clear()

        ' condicionesEgreso is appended right after the company filter, so it must be empty or
        ' start with AND and may only use the aliases joined here. Inner joins drop any egress
        ' whose CODINGRESOTRANSF has no matching ingress. MOVIMIENTO is always 2 and ends up in
        ' Numero5.
        sql = "SELECT 2 AS MOVIMIENTO, CC.NUMCENTRO+' - '+CC.DESCENTRO AS CCCAJA1, " & _
              "CC2.NUMCENTRO+' - '+CC2.DESCENTRO AS CCCAJA2, " & _
              "CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " & _
              "CAST(CE.FECHAMOVIMIENTO AS DATETIME) AS FECHAORDEN, " & _
              "(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, CE.CODEGRESO AS NUMERO, " & _
              "CE.OBSERVACION AS OBSERVACION, RTRIM(TE.NUMTIPOEGRESO) AS NUMCONCEPTO, " & _
              "RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
              "RTRIM(M.DESMONEDA) AS DESMONEDA, CE.COTIZACION1 AS COTIZACION, " & _
              "CE.IMPORTE AS IMPORTE, (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " & _
              "RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(F.DESFORCOBRO) AS DESFORCOBRO, " & _
              "CI.CODINGRESO AS CODINGRESO,  " & _
              "(RTRIM(C2.NUMEROCAJA) + ' - ' + RTRIM(CB2.DESCOBRADOR)) AS CAJA2, " & _
              "CI.CODMONEDA AS CODMONEDA2,   " & _
              "M2.NUMMONEDA AS NUMMONEDA2, " & _
              "CI.COTIZACION1 AS COTIZACION1, CI.IMPORTE AS IMPORTEING, (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORMEING " & _
              " FROM CAJA C LEFT OUTER JOIN CENTROCOSTO CC ON C.CODCENTRO = CC.CODCENTRO INNER JOIN SUCURSAL S " & _
              "ON C.CODSUCURSAL = S.CODSUCURSAL INNER JOIN CAJAEGRESOS CE ON C.NUMCAJA = CE.NUMCAJA " & _
              "INNER JOIN CAJAINGRESOS CI ON CE.CODINGRESOTRANSF = CI.CODINGRESO " & _
              "INNER JOIN CAJA C2 ON CI.NUMCAJA = C2.NUMCAJA LEFT OUTER JOIN CENTROCOSTO CC2 ON C2.CODCENTRO = CC2.CODCENTRO " & _
              "LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " & _
              "INNER JOIN MONEDA M2 ON CI.CODMONEDA = M2.CODMONEDA " & _
              "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
              "INNER JOIN COBRADOR CB2 ON C2.CODCOBRADOR = CB2.CODCOBRADOR " & _
              "LEFT OUTER JOIN TIPOFORMACOBRO F ON CE.CODFORCOBRO = F.CODFORCOBRO " & _
              " WHERE " & _
              " CE.CODEMPRESA = " & empCodigo & " " & condicionesEgreso & _
              " ORDER BY FECHAORDEN, CAJA, NUMFORCOBRO, MOVIMIENTO, NUMERO"

        Try
            ' ReadXml supplies the Detalle and Cabecera tables the loop fills. It sits inside the
            ' Try, so a missing layout file is reported like a query error.
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql

            dr = cmd.ExecuteReader

            Do While dr.Read
                row = ds.Tables("Detalle").NewRow

                row("Campo1") = dr("FECHA")
                row("Campo2") = dr("CAJA")
                row("Campo3") = dr("NUMCONCEPTO")
                row("Campo4") = dr("CONCEPTO")
                row("Campo5") = dr("NUMMONEDA")
                row("Campo6") = dr("OBSERVACION")
                row("Campo7") = dr("NUMFORCOBRO")
                row("Campo8") = dr("DESFORCOBRO")
                row("Campo9") = dr("NUMMONEDA2")

                row("Numero1") = dr("NUMERO")
                row("Numero2") = dr("COTIZACION")
                row("Numero3") = dr("IMPORTE")

                row("Numero8") = dr("COTIZACION1")
                row("Numero9") = dr("IMPORTEING")

                ' A row already in the report currency keeps its IMPORTE. Otherwise the local
                ' value IMPORTE*COTIZACION1 is divided by cotizacion: 50 at 7000 gives 350000, and
                ' with cotizacion 7000 that rounds back to 50.
                If codMoneda = dr("CODMONEDA") Then
                    row("Numero4") = dr("IMPORTE")
                Else
                    row("Numero4") = Math.Round(dr("IMPORTEINFORME") / cotizacion, canDecimales)
                End If

                ' The receiving side follows the same rule, using the ingress currency and
                ' IMPORTEINFORMEING.
                If codMoneda = dr("CODMONEDA2") Then
                    row("Numero10") = dr("IMPORTEING")
                Else
                    row("Numero10") = Math.Round(dr("IMPORTEINFORMEING") / cotizacion, canDecimales)
                End If

                row("Numero5") = dr("MOVIMIENTO")

                ds.Tables("Detalle").Rows.Add(row)
            Loop

            ' The header is added only after all detail rows, so a failure while reading leaves
            ' Cabecera empty.
            row = ds.Tables("Cabecera").NewRow

            row("Campo1") = empDescripcion
            row("Campo2") = desdeFecha
            row("Campo3") = hastaFecha
            row("Campo4") = desdeCaja
            row("Campo5") = hastaCaja
            row("Campo6") = moneda
            row("Numero2") = cotizacion

            row("Campo25") = DesdeCentro
            row("Campo26") = HastaCentro

            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception
            ' The error is shown and not rethrown, so the caller still receives ds, possibly
            ' partly filled.
            MsgBox(ex.ToString)
        Finally
            ' Runs on success and on failure, so the connection opened inside the Try is handed
            ' back to ser.Cerrar.
            ser.Cerrar(sqlc)
        End Try

        Return ds

    End Function

End Class
