' Builds the data set for a printed receipt of one collection record, filling the report's
' "Detalle" table with one row per payment line. A five-part UNION ALL query gathers cash, cheque,
' deposit, card and other payment lines with their header data; each line becomes a Detalle row
' carrying company, branch, client, amount-in-words, logo and payment detail fields. A second
' query lists the sales documents the collection was applied to, and these are written into the
' same rows by index so invoices print beside payments, with blank rows added when invoices
' outnumber payment lines. The shared members ds, sql, cmd, da, row and the connections are reused
' across both queries, so ds must already be able to load the schema files before the rows are
' added.
Imports BD.Funcion
Imports System.Data.SqlClient
Imports Funcion
Partial Public Class Informes
    ''' <summary>
    ''' Returns the class-level ds rather than a new DataSet, so every call overwrites what an
    ''' earlier call returned; on any error a message box is shown and the partly filled ds is still
    ''' returned.
    ''' </summary>
    Public Function impRecibo(ByVal codCobranza As Long, ByVal direc As String, ByVal empcod As Long) As DataSet
        ' Empties the shared data set first so rows from a previous receipt do not mix with this
        ' one.
        ds.Clear()
        ' Each SELECT handles one payment form and must keep the same column order, since UNION
        ' ALL matches columns by position and takes names from the first SELECT; the card branch's
        ' NUMTARJETA therefore arrives as CHEQUE. Every join to the header tables is INNER, so a
        ' collection missing its client, user, currency or similar gives no rows at all. Non-cash
        ' forms outside CHE, TAR and DEP use a LEFT JOIN to DEFINIDOS, so they still yield a line
        ' with MONTO 0 when no detail exists, and that case is resolved later through the Numero8
        ' fallback.
        sql = "SELECT C.CODCOBRANZA
	,RTRIM(S.DESSUCURSAL) AS SUCURSAL, RTRIM(CD.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CD.DESCOBRADOR) AS DESCOBRADOR
	,RTRIM(MO.DESMONEDA) AS MONEDA
	,REPLACE(CONVERT(VARCHAR(10), CAST(C.COTIZACION1 AS DECIMAL(10, 0))), '.', ',') AS COTIZACION
	,RTRIM(MO.SIMBOLO) AS SIMBOLO
	,C.CODMONEDA
	,MO.NUMMONEDA
	,C.CODFORCOBRO
	,RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO
	,RTRIM(C.NUMCOMPROBANTE) AS NUMERO
	,RTRIM(U.DESUSUARIO) AS USUARIO
	,ISNULL(RTRIM(s.DIRECCION), '') AS DIRECCION
	,ISNULL(RTRIM(s.TELEFONO), '') AS TELEFONO
	,C.CODSUCURSAL AS CODSUCURSAL
	,CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO
	,LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE
	,RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE
	,RTRIM(CL.RUC) AS RUC
	,RTRIM(CL.NUMCEDULA) AS NUMCEDULA
	,C.IMPORTERECIBO
	,RTRIM(TF.NUMFORCOBRO) AS DESFORCOBRO
	,C.IMPORTECOBRO
	,'' AS CHEQUE
	,'' AS BANCO
	,'' AS VENCIMIENTO
	,ISNULL(C.IMPORTECOBRO,0) AS MONTO
	,0 AS VALORBILLETE
FROM COBRANZAS C
INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE
INNER JOIN COBRADOR CD ON CD.CODCOBRADOR = C.CODCOBRADOR
INNER JOIN SUCURSAL s ON s.CODSUCURSAL = C.CODSUCURSAL
INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE
INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA
INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO
	AND U.CODEMPRESA = C.CODEMPRESA
INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO
WHERE TF.NUMFORCOBRO = 'EFE'
	AND C.CODCOBRANZA =  " & codCobranza & "

UNION ALL

SELECT C.CODCOBRANZA
	,RTRIM(S.DESSUCURSAL) AS SUCURSAL, RTRIM(CD.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CD.DESCOBRADOR) AS DESCOBRADOR
	,RTRIM(MO.DESMONEDA) AS MONEDA
	,REPLACE(CONVERT(VARCHAR(10), CAST(C.COTIZACION1 AS DECIMAL(10, 0))), '.', ',') AS COTIZACION
	,RTRIM(MO.SIMBOLO) AS SIMBOLO
	,C.CODMONEDA
	,MO.NUMMONEDA
	,C.CODFORCOBRO
	,RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO
	,RTRIM(C.NUMCOMPROBANTE) AS NUMERO
	,RTRIM(U.DESUSUARIO) AS USUARIO
	,ISNULL(RTRIM(s.DIRECCION), '') AS DIRECCION
	,ISNULL(RTRIM(s.TELEFONO), '') AS TELEFONO
	,C.CODSUCURSAL AS CODSUCURSAL
	,CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO
	,LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE
	,RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE
	,RTRIM(CL.RUC) AS RUC
	,RTRIM(CL.NUMCEDULA) AS NUMCEDULA
	,C.IMPORTERECIBO
	,RTRIM(TF.NUMFORCOBRO) AS DESFORCOBRO
	,C.IMPORTECOBRO
	,UPPER(RTRIM(D.DESDEFINIDO)) AS CHEQUE
	,RTRIM(TF.DESFORCOBRO) AS BANCO
	,'' AS VENCIMIENTO
	,ISNULL(D.IMPORTE, 0) AS MONTO
	,0 AS VALORBILLETE
FROM COBRANZAS C
INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE
INNER JOIN COBRADOR CD ON CD.CODCOBRADOR = C.CODCOBRADOR
INNER JOIN SUCURSAL s ON s.CODSUCURSAL = C.CODSUCURSAL
INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA
INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE
INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO
	AND U.CODEMPRESA = C.CODEMPRESA
INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO
LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA
	AND D.CODFORCOBRO = C.CODFORCOBRO
	AND D.CODMONEDA = C.CODMONEDA
WHERE TF.NUMFORCOBRO NOT IN (
		'EFE'
		,'CHE'
		,'TAR'
		,'DEP'
		)
	AND C.CODCOBRANZA = " & codCobranza & "

UNION ALL

SELECT C.CODCOBRANZA
	,RTRIM(S.DESSUCURSAL) AS SUCURSAL, RTRIM(CD.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CD.DESCOBRADOR) AS DESCOBRADOR
	,RTRIM(MO.DESMONEDA) AS MONEDA
	,REPLACE(CONVERT(VARCHAR(10), CAST(C.COTIZACION1 AS DECIMAL(10, 0))), '.', ',') AS COTIZACION
	,RTRIM(MO.SIMBOLO) AS SIMBOLO
	,C.CODMONEDA
	,MO.NUMMONEDA
	,C.CODFORCOBRO
	,RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO
	,RTRIM(C.NUMCOMPROBANTE) AS NUMERO
	,RTRIM(U.DESUSUARIO) AS USUARIO
	,ISNULL(RTRIM(s.DIRECCION), '') AS DIRECCION
	,ISNULL(RTRIM(s.TELEFONO), '') AS TELEFONO
	,C.CODSUCURSAL AS CODSUCURSAL
	,CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO
	,LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE
	,RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE
	,RTRIM(CL.RUC) AS RUC
	,RTRIM(CL.NUMCEDULA) AS NUMCEDULA
	,C.IMPORTERECIBO
	,RTRIM(TF.NUMFORCOBRO) AS DESFORCOBRO
	,C.IMPORTECOBRO
	,RTRIM(CR.NUMCHEQUE) AS CHEQUE
	,RTRIM(B.DESBANCO) AS BANCO
	,CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS VENCIMIENTO
	,ISNULL(CR.IMPORTE, 0) AS MONTO
	,0 AS VALORBILLETE
FROM COBRANZAS C
INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE
INNER JOIN COBRADOR CD ON CD.CODCOBRADOR = C.CODCOBRADOR
INNER JOIN SUCURSAL s ON s.CODSUCURSAL = C.CODSUCURSAL
INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA
INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE
INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO
	AND U.CODEMPRESA = C.CODEMPRESA
INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA
	AND CR.COB_CODMONEDA = C.CODMONEDA
	AND CR.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO
WHERE TF.NUMFORCOBRO = 'CHE'
	AND C.CODCOBRANZA = " & codCobranza & "

UNION ALL

SELECT C.CODCOBRANZA
	,RTRIM(S.DESSUCURSAL) AS SUCURSAL, RTRIM(CD.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CD.DESCOBRADOR) AS DESCOBRADOR
	,RTRIM(MO.DESMONEDA) AS MONEDA
	,REPLACE(CONVERT(VARCHAR(10), CAST(C.COTIZACION1 AS DECIMAL(10, 0))), '.', ',') AS COTIZACION
	,RTRIM(MO.SIMBOLO) AS SIMBOLO
	,C.CODMONEDA
	,MO.NUMMONEDA
	,C.CODFORCOBRO
	,RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO
	,RTRIM(C.NUMCOMPROBANTE) AS NUMERO
	,RTRIM(U.DESUSUARIO) AS USUARIO
	,ISNULL(RTRIM(s.DIRECCION), '') AS DIRECCION
	,ISNULL(RTRIM(s.TELEFONO), '') AS TELEFONO
	,C.CODSUCURSAL AS CODSUCURSAL
	,CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO
	,LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE
	,RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE
	,RTRIM(CL.RUC) AS RUC
	,RTRIM(CL.NUMCEDULA) AS NUMCEDULA
	,C.IMPORTERECIBO
	,RTRIM(TF.NUMFORCOBRO) AS DESFORCOBRO
	,C.IMPORTECOBRO
	,RTRIM(CR.NUMDEPOSITO) AS CHEQUE
	,RTRIM(B.DESBANCO) AS BANCO
	,CONVERT(VARCHAR(10), CR.FECHAEMISION, 103) AS VENCIMIENTO
	,ISNULL(CR.IMPORTE, 0) AS MONTO
	,0 AS VALORBILLETE
FROM COBRANZAS C
INNER JOIN COBRADOR CD ON CD.CODCOBRADOR = C.CODCOBRADOR
INNER JOIN SUCURSAL s ON s.CODSUCURSAL = C.CODSUCURSAL
INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA
INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE
INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE
INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO
	AND U.CODEMPRESA = C.CODEMPRESA
INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN DEPOSITORECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA
	AND CR.COB_CODMONEDA = C.CODMONEDA
	AND CR.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO
WHERE TF.NUMFORCOBRO = 'DEP'
	AND C.CODCOBRANZA = " & codCobranza & "

UNION ALL

SELECT C.CODCOBRANZA
	,RTRIM(S.DESSUCURSAL) AS SUCURSAL, RTRIM(CD.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CD.DESCOBRADOR) AS DESCOBRADOR
	,RTRIM(MO.DESMONEDA) AS MONEDA
	,REPLACE(CONVERT(VARCHAR(10), CAST(C.COTIZACION1 AS DECIMAL(10, 0))), '.', ',') AS COTIZACION
	,RTRIM(MO.SIMBOLO) AS SIMBOLO
	,C.CODMONEDA
	,MO.NUMMONEDA
	,C.CODFORCOBRO
	,RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO
	,RTRIM(C.NUMCOMPROBANTE) AS NUMERO
	,RTRIM(U.DESUSUARIO) AS USUARIO
	,ISNULL(RTRIM(s.DIRECCION), '') AS DIRECCION
	,ISNULL(RTRIM(s.TELEFONO), '') AS TELEFONO
	,C.CODSUCURSAL AS CODSUCURSAL
	,CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO
	,LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE
	,RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE
	,RTRIM(CL.RUC) AS RUC
	,RTRIM(CL.NUMCEDULA) AS NUMCEDULA
	,C.IMPORTERECIBO
	,RTRIM(TF.NUMFORCOBRO) AS DESFORCOBRO
	,C.IMPORTECOBRO
	,CR.NUMTARJETA AS NUMTARJETA
	,LTRIM(RTRIM(TTA.DESTARJETA)) AS BANCO
	,'' AS VENCIMIENTO
	,ISNULL(CR.IMPORTE, 0) AS MONTO
	,0 AS VALORBILLETE
FROM COBRANZAS C
INNER JOIN COBRADOR CD ON CD.CODCOBRADOR = C.CODCOBRADOR
INNER JOIN SUCURSAL s ON s.CODSUCURSAL = C.CODSUCURSAL
INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA
INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE
INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE
INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO
	AND U.CODEMPRESA = C.CODEMPRESA
INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN TARJETA CR ON CR.CODCOBRANZA = C.CODCOBRANZA
	AND CR.CODMONEDATAR = C.CODMONEDA
	AND CR.CODFORCOBRO = C.CODFORCOBRO
INNER JOIN TIPOTARJETA TTA ON TTA.CODTARJETA = CR.CODTARJETA
WHERE TF.NUMFORCOBRO = 'TAR'
	AND C.CODCOBRANZA = " & codCobranza & "
ORDER BY DESFORCOBRO
	,VALORBILLETE DESC
	,CHEQUE
	,BANCO
	,VENCIMIENTO"

        ' Company name and tax number are read once per call and copied onto every Detalle row
        ' below.
        Dim nomEmpresa As String = funcion.ExecuteScalar("SELECT RTRIM(NOMCONTRIBUYENTE) FROM EMPRESA WHERE CODEMPRESA=" & empcod)
        Dim rucEmpresa As String = funcion.ExecuteScalar("SELECT RTRIM(RUCCONTRIBUYENTE) FROM EMPRESA WHERE CODEMPRESA=" & empcod)

        ' Address and phone always come from the fixed branch code 2316; rows whose own
        ' CODSUCURSAL equals that code later get no separate branch address, so both places must
        ' change together.
        Dim dirCasa As String = funcion.ExecuteScalar(" SELECT RTRIM(DIRECCION) AS DIRECCION FROM SUCURSAL WHERE CODSUCURSAL=2316 AND CODEMPRESA=" & empcod)
        Dim telCasa As String = funcion.ExecuteScalar(" SELECT RTRIM(TELEFONO) AS TELEFONO FROM SUCURSAL WHERE CODSUCURSAL=2316 AND CODEMPRESA=" & empcod)

        Try

            ' The schema file under direc is read before the file named by direccion so that the
            ' "Detalle" table and its Campo/Numero/Imagen columns exist when NewRow is called.
            ds.ReadXml(direc & "DsBalance.xsd")
            ds.ReadXml(direccion)
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Filled from the UNION query above; an empty result skips the loop, so the dt.Rows(0)
            ' lookup inside it is never reached.
            Dim dt As New DataTable("RECIBO")
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
            Dim cotizacionx As String
            ' One Detalle row is produced per payment line in the order set by the query's ORDER
            ' BY, which is also the order invoices are matched to below.
            For i = 0 To dt.Rows.Count - 1
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = 1
                row.Item("Campo2") = dt.Rows(i).Item("NUMTIPOCOMPRO") & " - " & dt.Rows(i).Item("NUMERO")
                row.Item("Campo18") = nomEmpresa
                row.Item("Campo25") = rucEmpresa
                Dim usuario As String
                usuario = "( COBRADOR :" & dt.Rows(i).Item("USUARIO") & " )"
                ' FECHACOBRO arrives as a dd/mm/yyyy string (style 103) and is converted
                ' implicitly to Date, so the day-first reading depends on the running culture; the
                ' text is then rebuilt as day, "DE", the upper-cased textomes entry for the month
                ' number, "DE", year.
                Dim fc As Date = dt.Rows(i).Item("FECHACOBRO")
                row.Item("Campo5") = fc.Day & " DE " & textomes(fc.Month).ToUpper & " DE " & fc.Year
                row.Item("Campo6") = dt.Rows(i).Item("CLIENTE")
                row.Item("Campo21") = "CASA CENTRAL: " + dirCasa
                row.Item("Campo17") = "TEL.: " + telCasa
                ' The branch address and phone are added only for rows from a branch other than
                ' 2316, whose details are already in Campo21 and Campo17.
                If dt.Rows(i).Item("CODSUCURSAL") <> "2316" Then
                    row.Item("Campo26") = "SUCURSAL: " & dt.Rows(i).Item("DIRECCION")
                    row.Item("Campo24") = "TEL.: " & dt.Rows(i).Item("TELEFONO")
                End If
                row.Item("Campo7") = dt.Rows(i).Item("NUMCLIENTE")
                ' The client's RUC is shown when present; an empty RUC falls back to the identity
                ' card number.
                If dt.Rows(i).Item("RUC") = "" Then
                    row.Item("Campo23") = dt.Rows(i).Item("NUMCEDULA")
                Else
                    row.Item("Campo23") = dt.Rows(i).Item("RUC")
                End If

                row.Item("Campo30") = dt.Rows(i).Item("NUMCOBRADOR") & " - " & dt.Rows(i).Item("DESCOBRADOR")
                ' PARA EL LOGO
                Dim logoMembrete As String
                Dim arr As Byte()
                Try
                    Try
                        ' The logo query runs again for every payment line, although its result
                        ' depends only on empcod; ISNULL turns a missing image into an empty byte
                        ' array.
                        logoMembrete = " DECLARE @CODEMPRESA NUMERIC(9) " &
                                            " SET @CODEMPRESA = " & empcod & " " &
                                            " SELECT isnull([IMAGEN], 0x) as MEMBRETE3 FROM EMPRESA WHERE CODEMPRESA = @CODEMPRESA "
                        ser2.Abrir(sqlc2)
                        cmd2.Connection = sqlc2
                        cmd2.CommandText = logoMembrete
                        dar = cmd2.ExecuteReader
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                    Try
                        ' If several rows were returned, the last one's image wins; if none were,
                        ' arr keeps its previous value.
                        While dar.Read
                            arr = dar("MEMBRETE3")
                        End While
                        ser2.Cerrar(sqlc2)
                        dar.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
                ' Errors in opening or reading the logo only show a message box, so the row is
                ' still written, possibly without an image.
                row.Item("Imagen1") = arr
                ' The decimal count is looked up from the first row's currency, which holds for
                ' every row because all lines belong to one collection. A count of 0 gives 0 in
                ' Numero1, and anything else gives 2.
                If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dt.Rows(0).Item("CODMONEDA"), empcod) = 0 Then
                    'CANTIDAD DE DECIMALES EN LA MONEDA
                    row.Item("Numero1") = 0
                Else
                    row.Item("Numero1") = 2
                End If
                ' The amount in words always uses IMPORTERECIBO, the receipt total, so every line
                ' repeats the same sentence, e.g. "SON " plus the currency symbol plus the words
                ' for the total, ending with a period.
                row.Item("Campo9") = "SON " & dt.Rows(i).Item("SIMBOLO") & " " & Global.Funcion.Funcion.NumeroaLetrasDec(dt.Rows(i).Item("IMPORTERECIBO")) & "."
                ' COTIZACION was cast to DECIMAL(10,0) in SQL, so it has no fractional part, and a
                ' comma is appended; a rate of 7300 becomes "7300,".
                cotizacionx = dt.Rows(i).Item("COTIZACION") & ","
                row.Item("Campo28") = cotizacionx.Trim
                row.Item("Campo29") = dt.Rows(i).Item("MONEDA")
                ' Currency code 1 keeps the total unrounded, while every other currency is rounded
                ' to two decimals.
                If CInt(dt.Rows(i).Item("CODMONEDA")) = 1 Then
                    row.Item("Numero9") = CDec(dt.Rows(i).Item("IMPORTERECIBO"))
                Else
                    row.Item("Numero9") = Math.Round(CDec(dt.Rows(i).Item("IMPORTERECIBO")), 2)
                End If
                ' The four codes with their own query branches get detail fields; any other form
                ' prints only its code in Campo12.
                Dim formasCobro As String() = {"EFE", "CHE", "TAR", "DEP"}
                If Array.IndexOf(formasCobro, dt.Rows(i).Item("DESFORCOBRO").ToString) = -1 Then

                    row.Item("Campo12") = dt.Rows(i).Item("DESFORCOBRO")
                Else
                    ' Cash shows only its code. Cheque, deposit and card show code plus bank or
                    ' card-type name, and their number in Campo11. Campo13 then gets the cheque
                    ' due date, the deposit issue date, or an empty string for cash and card.
                    If dt.Rows(i).Item("DESFORCOBRO") = "EFE" Then
                        row.Item("Campo12") = dt.Rows(i).Item("DESFORCOBRO")
                    Else
                        row.Item("Campo12") = dt.Rows(i).Item("DESFORCOBRO") & "-" & dt.Rows(i).Item("BANCO")
                        row.Item("Campo11") = dt.Rows(i).Item("CHEQUE")
                    End If
                    row.Item("Campo13") = dt.Rows(i).Item("VENCIMIENTO")
                End If
                row.Item("Campo3") = dt.Rows(i).Item("NUMMONEDA")
                ' A positive line amount is used as is; zero (including a missing DEFINIDOS match
                ' or a cash record with no amount) falls back to splitting the collection amount.
                If CDec(dt.Rows(i).Item("MONTO")) > 0 Then
                    row.Item("Numero8") = dt.Rows(i).Item("MONTO")
                Else
                    ' NUMREGISTRO is taken as the count of DEFINIDOS rows for this collection,
                    ' currency and payment form with zero IMPORTE. When positive, IMPORTECOBRO is
                    ' divided evenly among them, e.g. 300000 over 3 rows gives 100000 each; when
                    ' zero, the whole IMPORTECOBRO is shown.
                    Dim NUMREGISTRO As Decimal = funcion.Descripcion_Tabla("''), COUNT(*", "DEFINIDOS", "CODCOBRANZA = " & dt.Rows(i).Item("CODCOBRANZA") & " " & "AND CODMONEDA = " & dt.Rows(i).Item("CODMONEDA") & " " & "AND CODFORCOBRO = " & dt.Rows(i).Item("CODFORCOBRO") & " " & "AND IMPORTE = 0 --", "", empCodigo)
                    If NUMREGISTRO > 0 Then
                        row.Item("Numero8") = dt.Rows(i).Item("IMPORTECOBRO") / NUMREGISTRO
                    Else
                        row.Item("Numero8") = dt.Rows(i).Item("IMPORTECOBRO")
                    End If
                End If
                ds.Tables("Detalle").Rows.Add(row)
            Next i

            ' Lists each sales document the collection settled through FACTURAAFECTADA, with its
            ' application date from APLICACIONRECIBO when one exists. GROUP BY removes duplicates
            ' caused by the extra AP join, and the command reuses the connection still open from
            ' the first query.
            sql = "SELECT CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, 
            RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMERO, 
            FA.IMPORTE AS IMPORTE, M.NUMMONEDA AS NUMMONEDA , CONVERT(VARCHAR(10), APL.FECHAAPLICACION, 103) AS FECHAPROCESO 
            FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE 
            INNER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = V.CODVENTA 
            INNER JOIN MONEDA M ON M.CODMONEDA = V.CODMONEDA 
           INNER JOIN COBRANZAS CO ON CO.CODCOBRANZA = FA.CODCOBRANZA 
            LEFT OUTER JOIN APLICACIONRECIBO AP ON CO.CODCOBRANZA = AP.CODCOBRANZA 
            LEFT OUTER JOIN APLICACIONRECIBO APL ON APL.CODAFECTADA = fa.CODAFECTADA 
            WHERE FA.CODCOBRANZA =" & codCobranza & "             GROUP BY V.NUMVENTA,V.FECHAVENTA, APL.CODAFECTADA, TC.NUMTIPOCOMPRO, FA.IMPORTE, M.NUMMONEDA, APL.FECHAAPLICACION  
            ORDER BY CAST(V.FECHAVENTA AS DATETIME), NUMCOMPROBANTE, NUMERO"
            cmd.CommandText = sql
            Dim dt1 As New DataTable("VENTA")
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt1)

            ' DIFERENCIA is positive only when there are more invoices than payment lines, e.g. 5
            ' invoices and 2 lines gives 3 blank rows; zero or negative values skip the loop.
            Dim CANTVENTA As Integer = dt1.Rows.Count
            Dim DIFERENCIA As Integer = CANTVENTA - dt.Rows.Count
            ' Blank rows keep Campo1 at 1 like the payment rows and clear the payment detail
            ' fields so the invoice columns can be filled beside them.
            For i = 1 To DIFERENCIA
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = 1
                row.Item("Campo11") = ""
                row.Item("Campo12") = ""
                row.Item("Campo13") = ""
                ds.Tables("Detalle").Rows.Add(row)
            Next i
            Dim fechafac As String
            Dim fechapro As String
            ' Invoice i is written onto Detalle row i, so it shares a printed line with payment
            ' line i.
            For i = 0 To dt1.Rows.Count - 1

                ' A new row is appended only when the table still has fewer rows than the invoice
                ' index requires.
                If Not (i < ds.Tables("Detalle").Rows.Count) Then
                    row = ds.Tables("Detalle").NewRow
                    ds.Tables("Detalle").Rows.Add(row)
                Else
                    row = ds.Tables("Detalle").Rows(i)
                End If
                fechafac = dt1.Rows(i).Item("FECHAVENTA").ToString
                fechapro = dt1.Rows(i).Item("FECHAPROCESO").ToString
                row.Item("Campo4") = dt1.Rows(i).Item("NUMMONEDA").ToString.Trim
                ' The dd/mm/yyyy text is cut to dd/mm/yy by taking characters 0-1, 3-4 and the
                ' last two of the year at 8-9.
                row.Item("Campo14") = fechafac.Substring(0, 2) & "/" & fechafac.Substring(3, 2) & "/" & fechafac.Substring(8, 2)
                ' A missing application date arrives as DBNull, whose ToString is empty, so
                ' Campo16 is left unset instead of failing on Substring.
                If fechapro.Length > 0 Then
                    row.Item("Campo16") = "RA" & " - " & fechapro.Substring(0, 2) & "/" & fechapro.Substring(3, 2) & "/" & fechapro.Substring(8, 2)
                End If
                row.Item("Campo15") = dt1.Rows(i).Item("NUMERO")
                row.Item("Numero7") = dt1.Rows(i).Item("IMPORTE")


            Next i
        Catch ex As Exception
            ' Any failure in the main block only shows the exception text; the connection is still
            ' closed by Finally and the partly filled ds is returned.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' The caller gets the shared ds, which is cleared again by the next call.
        Return (ds)
    End Function
End Class
