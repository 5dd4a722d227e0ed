' Builds DataSets for printed reports. Each public method clears the shared ds, loads the report
' structure from the DsInforme.xsd path that the constructor resolves, runs SQL on the shared cmd
' and sqlc (opened and closed through ser), and copies the results into the Detalle and Cabecera
' tables through generic Campo and Numero columns. InfCaja lists the company's cash registers and
' needs empCodigo and empDescripcion set by the caller first. impRecibo2 prints one collection
' receipt: payment lines come from a five-branch UNION ALL by payment form, and the invoices the
' collection settles are then written into the same Detalle rows beside them. Because ds is a
' field, every call returns the same instance, and a later call clears what an earlier call
' returned.
Imports System.Data.SqlClient
Imports BD.ConstantesBD
Imports Funcion.Numeros.Validacion
Imports BD
Imports BD.Enumerados
Imports Funcion

Partial Public Class Informes

    Dim funcion As New Funcion.Funcion

    Dim funcionCadena As New Funcion.Cadenas
    Dim sistema As New Funcion.Sistema
    ''' <summary>
    ''' Helper that opens and closes sqlc around each report query; both methods call Abrir before
    ''' running cmd and Cerrar in their Finally block.
    ''' </summary>
    Dim ser As New ABD
    Dim cmd As New SqlCommand
    Dim sqlc As New SqlConnection
    Dim sql1 As SqlConnection

    Dim cmd1 As New SqlCommand
    Dim sqlc1 As New SqlConnection
    Dim ser2 As New ABD
    Dim cmd2 As New SqlCommand
    Dim sqlc2 As New SqlConnection
    Dim myTrans As SqlTransaction

    Dim sql As String
    Dim sql2 As String
    Dim cnn As SqlConnection

    ''' <summary>
    ''' Shared result set returned by every report method; each method empties it with Clear before
    ''' filling it, so callers must not keep an earlier result expecting it to stay intact.
    ''' </summary>
    Dim ds As New DataSet("INFORME")

    Dim dr As SqlDataReader
    Dim dr1 As SqlDataReader
    Dim drDias As SqlDataReader
    Dim da As SqlDataAdapter
    Dim row As DataRow
    Dim dar As SqlDataReader
    Dim dar2 As SqlDataReader
    Dim dar3 As SqlDataReader

    ''' <summary>
    ''' Full path of the report schema file, resolved once in the constructor and read by each
    ''' report method before rows are added.
    ''' </summary>
    Dim direccion As String

    Dim vContador As Integer

    ''' <summary>
    ''' Company code written into the InfCaja SQL; it must be set before calling InfCaja, because
    ''' impRecibo2 looks up its own company code instead.
    ''' </summary>
    Public empCodigo As Long
    ''' <summary>
    ''' Text placed in the single Cabecera row that InfCaja adds.
    ''' </summary>
    Public empDescripcion As String
    Dim UltimoTimbrado As String

    ''' <summary>
    ''' Resolves direccion from the application path so both report methods can load DsInforme.xsd.
    ''' A path shorter than three characters makes Substring throw, and with no Catch that exception
    ''' leaves New.
    ''' </summary>
    Public Sub New()
        Try
            direccion = sistema.AppPath(False)
            ' If the path ends in "bin", four characters are cut (the separator and "bin"), so
            ' "X\bin" becomes "X" and the schema is looked for at "X\DsInforme.xsd"; any other
            ' path gets the file name appended directly.
            Dim ss As String = direccion.Substring(direccion.Length - 3, 3)
            If ss = "bin" Then
                direccion = direccion.Substring(0, direccion.Length - 4)
            End If
            'name (nombre del archivo xml que contiene la definicion del reporte
            direccion = direccion + "\" + "DsInforme.xsd"
        Finally

        End Try

    End Sub

    
#Region "Caja"
    ''' <summary>
    ''' Lists every cash register of company empCodigo, one Detalle row each, with the company name
    ''' in Cabecera. Errors are swallowed, so a failed query still returns ds with whatever rows
    ''' were added before the failure.
    ''' </summary>
    Public Function InfCaja() As DataSet


        ' Removes rows left by any earlier report so they do not mix into this one.
        ds.Clear()

        'definiedo el archivo de donde saca la esctructura de informe
        ds.ReadXml(direccion)

        ' Plan account number and description come from correlated subqueries wrapped in ISNULL,
        ' so a register without an account still appears with empty text. The cost center uses a
        ' LEFT JOIN for the same reason, while registers lacking a branch, collector or user are
        ' dropped by the inner joins. FECHA is text in style 103, dd/mm/yyyy.
        sql = "SELECT RTRIM(C.NUMEROCAJA) AS NUMEROCAJA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " _
        & "ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & empCodigo & " AND C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, " _
        & "ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " & empCodigo & " AND C.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, " _
        & "RTRIM(CO.NUMCOBRADOR)AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, U.DESUSUARIO AS USUARIO, CONVERT(VARCHAR(10), C.FECGRA, 103) AS FECHA, " _
        & "ISNULL(C.CODCENTRO, 0) AS CODCENTRO, ISNULL(RTRIM(CC.NUMCENTRO),'') AS NUMCENTRO, ISNULL(RTRIM(CC.DESCENTRO),'') AS DESCENTRO  " _
        & "FROM CAJA C INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " _
        & "INNER JOIN COBRADOR CO ON C.CODCOBRADOR = CO.CODCOBRADOR " _
        & "INNER JOIN USUARIO U ON C.CODUSUARIO = U.CODUSUARIO " _
        & "LEFT OUTER JOIN CENTROCOSTO CC ON CC.CODCENTRO = C.CODCENTRO " _
        & "WHERE C.CODEMPRESA = " & empCodigo & " " _
        & "ORDER BY C.NUMCAJA"

        Try
            ds.ReadXml(direccion)
            'abrir la conexcion
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            'caja
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            While dr.Read()
                row = ds.Tables("Detalle").NewRow


                row.Item("Campo1") = dr.Item("NUMEROCAJA")
                row.Item("Campo2") = dr.Item("NUMSUCURSAL")
                row.Item("Campo3") = dr.Item("DESSUCURSAL")
                ' A register with no cost center yields " - ", because both parts come back as
                ' empty strings from ISNULL.
                row.Item("Campo4") = dr.Item("NUMCENTRO") & " - " & dr.Item("DESCENTRO")
                row.Item("Campo5") = dr.Item("DESPLANCUENTA")

                row.Item("Campo6") = dr.Item("NUMCOBRADOR")
                row.Item("Campo7") = dr.Item("DESCOBRADOR")
                row.Item("Campo8") = dr.Item("USUARIO")
                row.Item("Campo9") = dr.Item("FECHA")

                ds.Tables("Detalle").Rows.Add(row)


            End While

            '-------------------VALORES PARA CABECERA----------------
            row = ds.Tables("Cabecera").NewRow
            ' Cabecera always receives exactly one row per call, even when no registers were read.
            row.Item("Campo1") = empDescripcion
            ds.Tables("Cabecera").Rows.Add(row)

        Catch ex As Exception

        Finally

            'cerrando la conecxcion
            ser.Cerrar(sqlc)
        End Try


        ' The exception in the Catch above is discarded, so the caller cannot tell an empty result
        ' from a failed query.
        Return ds

    End Function

#End Region

    ''' <summary>
    ''' Builds one collection receipt: a Detalle row for each payment line of codCobranza, padded
    ''' with blank rows, then the invoices it settles written into the leading rows. Errors are
    ''' shown in a message box and ds is still returned.
    ''' </summary>
    Public Function impRecibo2(codCobranza As Long) As DataSet
        Dim empCod As Integer
        ' Company code used for the helper lookups below, taken as the highest CODEMPRESA in
        ' EMPRESA instead of from empCodigo.
        empCod = funcion.ExecuteScalar("SELECT MAX(CODEMPRESA) FROM EMPRESA")
        ds.Clear()

        ' Five UNION ALL branches, one per payment form: EFE gives one row per bill denomination
        ' from the bill breakdown (or the whole IMPORTECOBRO when there is no breakdown); CHE and
        ' DEP give bank, document number and date; TAR gives card number and card type; any other
        ' form gives DEFINIDOS lines. Column names come from the first SELECT, so the card number
        ' still arrives as CHEQUE.
        sql = " SELECT C.CODCOBRANZA, C.CODMONEDA,MO.NUMMONEDA, C.CODFORCOBRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " _
        & " RTRIM(U.DESUSUARIO) AS USUARIO, " _
        & " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " _
        & " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " _
        & " C.IMPORTERECIBO, " _
        & " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " _
        & " ISNULL(RTRIM(B.DESBILLETE), RTRIM(TF.DESFORCOBRO)) AS CHEQUE, '' AS BANCO, '' AS VENCIMIENTO, " _
        & " ISNULL((DBDD.CANTIDAD * DBDD.IMPORTE), C.IMPORTECOBRO) AS MONTO, ISNULL(DBDD.IMPORTE, 0) AS VALORBILLETE " _
        & " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " _
        & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " _
        & " INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA " _
        & " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " _
        & " AND U.CODEMPRESA = C.CODEMPRESA " _
        & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " _
        & " LEFT OUTER JOIN DESGLOSEBILLETE DB ON DB.CODCOBRANZA = C.CODCOBRANZA " _
        & " AND DB.MON_CODMONEDA = C.MON_CODMONEDA " _
        & " AND DB.CODFORCOBRO = C.CODFORCOBRO " _
        & " LEFT OUTER JOIN DESGLOSEBILLETEDETALLE DBD ON DBD.CODDESGLOSE = DB.CODDESGLOSE " _
        & " LEFT OUTER JOIN DESGLOSEBILLETEDET DBDD ON DBDD.CODDESGLOSE = DBD.CODDESGLOSE " _
        & " AND DBDD.CODMONEDA = DBD.CODMONEDA " _
        & " LEFT OUTER JOIN BILLETES B ON DBDD.CODBILLETE = B.CODBILLETE " _
        & " WHERE TF.NUMFORCOBRO = 'EFE' AND C.CODCOBRANZA = " & codCobranza _
        & " UNION ALL " _
        & " SELECT C.CODCOBRANZA, C.CODMONEDA,MO.NUMMONEDA, C.CODFORCOBRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " _
        & " RTRIM(U.DESUSUARIO) AS USUARIO, " _
        & " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " _
        & " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " _
        & " C.IMPORTERECIBO, " _
        & " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " _
        & " UPPER(RTRIM(D.DESDEFINIDO)) AS CHEQUE, RTRIM(TF.DESFORCOBRO) AS BANCO, '' AS VENCIMIENTO, " _
        & " ISNULL(D.IMPORTE,0) AS MONTO, 0 AS VALORBILLETE " _
        & " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " _
        & " INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA " _
        & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " _
        & " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " _
        & " AND U.CODEMPRESA = C.CODEMPRESA " _
        & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " _
        & " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA " _
        & " AND D.CODFORCOBRO = C.CODFORCOBRO " _
        & " AND D.CODMONEDA = C.CODMONEDA " _
        & " WHERE TF.NUMFORCOBRO NOT IN ('EFE', 'CHE', 'TAR', 'DEP' ) AND C.CODCOBRANZA = " & codCobranza _
        & " UNION ALL " _
        & " SELECT C.CODCOBRANZA, C.CODMONEDA,MO.NUMMONEDA, C.CODFORCOBRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " _
        & " RTRIM(U.DESUSUARIO) AS USUARIO, " _
        & " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " _
        & " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " _
        & " C.IMPORTERECIBO, " _
        & " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " _
        & " RTRIM(CR.NUMCHEQUE) AS CHEQUE, RTRIM(B.DESBANCO) AS BANCO, CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS VENCIMIENTO, " _
        & " ISNULL(CR.IMPORTE,0) AS MONTO, 0 AS VALORBILLETE " _
        & " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " _
        & " INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA " _
        & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " _
        & " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " _
        & " AND U.CODEMPRESA = C.CODEMPRESA " _
        & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA " _
        & " AND CR.COB_CODMONEDA = C.CODMONEDA " _
        & " AND CR.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO " _
        & " WHERE TF.NUMFORCOBRO = 'CHE' AND C.CODCOBRANZA = " & codCobranza _
        & " UNION ALL " _
        & " SELECT C.CODCOBRANZA, C.CODMONEDA,MO.NUMMONEDA, C.CODFORCOBRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " _
        & " RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " _
        & " RTRIM(U.DESUSUARIO) AS USUARIO, " _
        & " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " _
        & " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " _
        & "  C.IMPORTERECIBO, " _
        & " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " _
        & "  RTRIM(CR.NUMDEPOSITO) AS CHEQUE, RTRIM(B.DESBANCO) AS BANCO, CONVERT(VARCHAR(10), CR.FECHAEMISION, 103) AS VENCIMIENTO, " _
        & "  ISNULL(CR.IMPORTE,0) AS MONTO, 0 AS VALORBILLETE " _
        & " FROM COBRANZAS C " _
        & " INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA " _
        & " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " _
        & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " _
        & " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " _
        & " AND U.CODEMPRESA = C.CODEMPRESA " _
        & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN DEPOSITORECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA " _
        & " AND CR.COB_CODMONEDA = C.CODMONEDA " _
        & " AND CR.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO " _
        & " WHERE TF.NUMFORCOBRO = 'DEP' AND C.CODCOBRANZA = " & codCobranza _
        & " UNION ALL " _
        & " SELECT C.CODCOBRANZA, C.CODMONEDA,MO.NUMMONEDA, C.CODFORCOBRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, " _
        & " RTRIM(U.DESUSUARIO) AS USUARIO, " _
        & " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, " _
        & " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " _
        & " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " _
        & " C.IMPORTERECIBO, " _
        & " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, " _
        & " CR.NUMTARJETA AS NUMTARJETA, " _
        & " LTRIM(RTRIM(TTA.DESTARJETA)) AS BANCO , '' AS VENCIMIENTO, " _
        & " ISNULL(CR.IMPORTE,0) AS MONTO, 0 AS VALORBILLETE " _
        & " FROM COBRANZAS C " _
        & " INNER JOIN MONEDA MO ON C.CODMONEDA = MO.CODMONEDA " _
        & " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " _
        & " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE " _
        & " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO " _
        & " AND U.CODEMPRESA = C.CODEMPRESA " _
        & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN TARJETA CR ON CR.CODCOBRANZA = C.CODCOBRANZA " _
        & " AND CR.CODMONEDATAR = C.CODMONEDA " _
        & " AND CR.CODFORCOBRO = C.CODFORCOBRO " _
        & " INNER JOIN TIPOTARJETA TTA ON TTA.CODTARJETA = CR.CODTARJETA " _
        & " WHERE TF.NUMFORCOBRO = 'TAR' AND C.CODCOBRANZA = " & codCobranza _
        & " ORDER BY DESFORCOBRO, VALORBILLETE DESC, CHEQUE, BANCO, VENCIMIENTO "

        Try
            Dim n As Decimal

            'definiedo el archivo de donde saca la esctructura de informe
            ds.ReadXml(direccion)

            'abrir la conexcion
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Holds every payment line at once, because the second query reuses cmd and the
            ' connection before these rows are copied.
            Dim dt As New DataTable("RECIBO")

            'creando el objeto DataAdapter
            da = New SqlDataAdapter(cmd)
            ' Rows arrive grouped by payment form description, with cash bills from largest
            ' denomination down (VALORBILLETE DESC), then by document, bank and date text.
            da.Fill(dt)

            Dim fechaVenta As String
            Dim fechaAplicacion As String

            'cargando los datos leidos en el DataSet para su impresion
            For i = 0 To dt.Rows.Count - 1
                row = ds.Tables("Detalle").NewRow

                ' Every Detalle row, including the padding rows below, gets Campo1 = 1.
                row.Item("Campo1") = 1

                row.Item("Campo2") = "( " & dt.Rows(i).Item("NUMTIPOCOMPRO") & " - " & dt.Rows(i).Item("NUMERO") & " )"
                row.Item("Campo10") = "( OPERADOR :" & dt.Rows(i).Item("USUARIO") & " )"
                ' FECHACOBRO is a dd/mm/yyyy string; assigning it to a Date uses VB's implicit
                ' conversion, which reads it by the current culture.
                Dim fechacob As Date = dt.Rows(i).Item("FECHACOBRO")
                ' Gives day, month name from textomes in upper case, and year, joined by " DE ".
                row.Item("Campo5") = fechacob.Day & " DE " & textomes(fechacob.Month).ToUpper & " DE " & fechacob.Year
                row.Item("Campo6") = dt.Rows(i).Item("CLIENTE") & " ( " & dt.Rows(i).Item("NUMCLIENTE") & " )"
                ' The RUC is printed when present; otherwise the identity card number is used.
                If dt.Rows(i).Item("RUC") = "" Then
                    row.Item("Campo7") = dt.Rows(i).Item("NUMCEDULA")
                Else
                    row.Item("Campo7") = dt.Rows(i).Item("RUC")
                End If
                ' Row 0's currency is used for every line; all rows share one collection, so they
                ' share C.CODMONEDA. DECIMALES 0 sets Numero1 to 0, and any other value sets it to
                ' 2.
                If funcion.Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", dt.Rows(0).Item("CODMONEDA"), empCod) = 0 Then
                    row.Item("Numero1") = 0
                Else
                    row.Item("Numero1") = 2
                End If

                ' The receipt total is repeated on every line, in words and as a number in
                ' Numero9.
                row.Item("Campo9") = Global.Funcion.Funcion.NumeroaLetrasDec(dt.Rows(i).Item("IMPORTERECIBO")) & ".------"


                row.Item("Numero9") = CDec(dt.Rows(i).Item("IMPORTERECIBO"))

                'EFECTIVO CHEQUE TARJETA


                row.Item("Campo11") = dt.Rows(i).Item("CHEQUE")
                row.Item("Campo12") = dt.Rows(i).Item("BANCO")
                row.Item("Campo13") = dt.Rows(i).Item("VENCIMIENTO")

                row.Item("Campo3") = dt.Rows(i).Item("NUMMONEDA")
                ' A positive MONTO is printed as is. Zero comes from non-cash branches whose
                ' DEFINIDOS row is missing or has IMPORTE 0, and those lines share IMPORTECOBRO
                ' instead.
                If CDec(dt.Rows(i).Item("MONTO")) > 0 Then
                    row.Item("Numero8") = dt.Rows(i).Item("MONTO")
                Else
                    ' n is read from DEFINIDOS using the helper with a filter on this collection,
                    ' currency and payment form and IMPORTE = 0.
                    n = funcion.Descripcion_Tabla("''), COUNT(*", "DEFINIDOS", _
                                                  "CODCOBRANZA = " & dt.Rows(i).Item("CODCOBRANZA") & " " _
                                                  & "AND CODMONEDA = " & dt.Rows(i).Item("CODMONEDA") & " " _
                                                  & "AND CODFORCOBRO = " & dt.Rows(i).Item("CODFORCOBRO") & " " _
                                                  & "AND IMPORTE = 0 --", "", empCod)

                    ' With n > 0, IMPORTECOBRO is split evenly, so 300 over n = 3 prints 100 on
                    ' each line; otherwise the whole IMPORTECOBRO is printed on this line.
                    If n > 0 Then
                        row.Item("Numero8") = dt.Rows(i).Item("IMPORTECOBRO") / n
                    Else
                        row.Item("Numero8") = dt.Rows(i).Item("IMPORTECOBRO")
                    End If

                End If
                ds.Tables("Detalle").Rows.Add(row)
            Next

            ' Invoices settled by this collection, with the amount applied from FACTURAAFECTADA.
            ' AP is joined by collection but none of its columns are selected or grouped, so GROUP
            ' BY folds the duplicate rows it produces. The ORDER BY casts FECHAVENTA so sorting
            ' follows the date, not the dd/mm/yyyy text.
            sql = " SELECT CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " _
            & " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTATIMBRADO) AS NUMERO, " _
            & " FA.IMPORTE AS IMPORTE, M.NUMMONEDA AS NUMMONEDA , CONVERT(VARCHAR(10), APL.FECHAAPLICACION, 103) AS FECHAPROCESO " _
            & " FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " _
            & " INNER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = V.CODVENTA " _
            & " INNER JOIN MONEDA M ON M.CODMONEDA = V.CODMONEDA " _
            & " INNER JOIN COBRANZAS CO ON CO.CODCOBRANZA = FA.CODCOBRANZA " _
            & " LEFT OUTER JOIN APLICACIONRECIBO AP ON CO.CODCOBRANZA = AP.CODCOBRANZA " _
            & " LEFT OUTER JOIN APLICACIONRECIBO APL ON APL.CODAFECTADA = fa.CODAFECTADA " _
            & " WHERE FA.CODCOBRANZA = " & codCobranza & " " _
            & " GROUP BY V.NUMVENTATIMBRADO,V.FECHAVENTA, APL.CODAFECTADA, TC.NUMTIPOCOMPRO, FA.IMPORTE, M.NUMMONEDA, APL.FECHAAPLICACION  " _
            & " ORDER BY CAST(V.FECHAVENTA AS DATETIME), NUMCOMPROBANTE, NUMERO"

            ' Runs on the connection already opened above; it stays open until the Finally block.
            cmd.CommandText = sql

            Dim dV As New DataTable("VENTA")

            da = New SqlDataAdapter(cmd)
            da.Fill(dV)

            ' Blank rows bring the detail up to 11 lines for the fixed receipt layout, or to one
            ' line per invoice when there are more. With 4 payment lines and up to 11 invoices,
            ' 11 - 4 = 7 blank rows are added. With more lines than that the loop does not run.
            For p = 1 To (Math.Max(11, dV.Rows.Count) - dt.Rows.Count)
                row = ds.Tables("Detalle").NewRow
                row.Item("Campo1") = 1
                row.Item("Campo11") = ""
                row.Item("Campo12") = ""
                row.Item("Campo13") = ""

                ds.Tables("Detalle").Rows.Add(row)
            Next

            ' Invoice i is written into Detalle row i, the same row as payment line i. The padding
            ' above leaves a row for every invoice.
            For i = 0 To dV.Rows.Count - 1
                ' Overwrites only invoice columns (Campo4, Campo14 to Campo16, Numero7) on a row
                ' that may already hold a payment line.
                row = ds.Tables("Detalle").Rows.Item(i)
                fechaVenta = dV.Rows(i).Item("FECHAVENTA").ToString
                fechaAplicacion = dV.Rows(i).Item("FECHAPROCESO").ToString
                row.Item("Campo4") = dV.Rows(i).Item("NUMMONEDA").ToString.Trim

                ' FECHAVENTA holds text in style 103, dd/mm/yyyy. Characters 0-1, 3-4 and 8-9
                ' rebuild it as dd/mm/yy.
                row.Item("Campo14") = fechaVenta.Substring(0, 2) & "/" & fechaVenta.Substring(3, 2) & "/" & fechaVenta.Substring(8, 2)
                ' A null FECHAPROCESO becomes an empty string through ToString, so invoices with
                ' no application date get no "RA - " text.
                If fechaAplicacion.Length > 0 Then
                    row.Item("Campo16") = "RA - " & fechaAplicacion.Substring(0, 2) & "/" & fechaAplicacion.Substring(3, 2) & "/" & fechaAplicacion.Substring(8, 2)
                End If
                row.Item("Campo15") = dV.Rows(i).Item("NUMCOMPROBANTE") + " - " + dV.Rows(i).Item("NUMERO")
                row.Item("Numero7") = dV.Rows(i).Item("IMPORTE")
            Next

        Catch ex As Exception
            ' Shows the full exception text, then falls through to close the connection and return
            ' the partly filled ds.
            MsgBox(ex.ToString)
        Finally

            'cerrando la conecxcion
            ser.Cerrar(sqlc)
        End Try


        ' The same ds field is returned, so a later call to either report method clears this
        ' result.
        Return ds
    End Function

End Class
