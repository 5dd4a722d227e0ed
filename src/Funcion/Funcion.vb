Option Strict Off
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Database lookups shared by the parts. Each call opens its own connection through BD.ABD and
''' closes it, so creating a Funcion touches no file and no database.
''' </summary>
Public Class Funcion

    ''' <summary>
    ''' Runs the statement and returns the first column of the first row (Nothing when no row).
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String) As Object
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cnn)
            Return cmd.ExecuteScalar()
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' One-value lookup: SELECT RTRIM(campo) FROM tabla WHERE campoWhere = 'valor' AND CODEMPRESA = codEmpresa.
    ''' The statement is built on one line by concatenation, because callers cut its tail with "--"
    ''' inside campoWhere or valor (valor "01/01/2024' ----" closes the quote), and count with campo = "''), COUNT(*" (read through the alias).
    ''' Returns "0" when there is no row and "" when the value is NULL.
    ''' </summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoWhere As String, ByVal valor As Object, ByVal codEmpresa As Long) As String
        Dim sql As String = "SELECT RTRIM(" & campo & ") AS DESCRIPCION FROM " & tabla & " WHERE " & campoWhere & " = '" & valor & "' AND CODEMPRESA = " & codEmpresa
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cnn)
            Using dr As SqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    Return "0"
                End If
                If IsDBNull(dr("DESCRIPCION")) Then
                    Return ""
                End If
                Return CStr(dr("DESCRIPCION"))
            End Using
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Numeric lookup of campo in the company's row whose campoWhere equals valor; 0 when there is
    ''' no row or the value is NULL.
    ''' </summary>
    Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoWhere As String, ByVal valor As Object, ByVal codEmpresa As Long) As Long
        Dim sql As String = "SELECT " & campo & " FROM " & tabla & " WHERE " & campoWhere & " = @VALOR AND CODEMPRESA = @CODEMPRESA"
        Return ValorNumerico(sql, valor, codEmpresa)
    End Function

    ''' <summary>
    ''' As Validar_Tabla, for tables without CODEMPRESA.
    ''' </summary>
    Public Function Validar_Tabla_Sin_Empresa(ByVal campo As String, ByVal tabla As String, ByVal campoWhere As String, ByVal valor As Object) As Long
        Dim sql As String = "SELECT " & campo & " FROM " & tabla & " WHERE " & campoWhere & " = @VALOR"
        Return ValorNumerico(sql, valor, 0)
    End Function

    Private Function ValorNumerico(ByVal sql As String, ByVal valor As Object, ByVal codEmpresa As Long) As Long
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim cmd As New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@VALOR", valor)
            If sql.Contains("@CODEMPRESA") Then
                cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            End If
            Dim resultado As Object = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse IsDBNull(resultado) Then
                Return 0
            End If
            Return CLng(resultado)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' The next key of tabla: MAX(campo) + 1 (1 when empty), read on the caller's open connection.
    ''' </summary>
    Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Long
        Dim cmd As New SqlCommand("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla, cnn)
        Return CLng(cmd.ExecuteScalar())
    End Function

    ''' <summary>
    ''' The companies, as table "Table" with columns NOMBRE and CODIGO (login combo).
    ''' </summary>
    Public Function Empresa() As DataSet
        Return Consultar("SELECT RTRIM(NOMCONTRIBUYENTE) AS NOMBRE, CODEMPRESA AS CODIGO FROM EMPRESA ORDER BY CODEMPRESA")
    End Function

    ''' <summary>
    ''' The company's default row of tabla (campoPrioridad = 1), with the code, number and
    ''' description columns, as table "Table".
    ''' </summary>
    Public Function Predeterminado(ByVal campoCodigo As String, ByVal campoNumero As String, ByVal campoDescripcion As String, ByVal tabla As String, ByVal codEmpresa As Long, ByVal campoPrioridad As String) As DataSet
        Dim sql As String = "SELECT " & campoCodigo & ", " & campoNumero & ", " & campoDescripcion & " FROM " & tabla & " WHERE " & campoPrioridad & " = 1 AND CODEMPRESA = @CODEMPRESA"
        Return Consultar(sql, New SqlParameter("@CODEMPRESA", codEmpresa))
    End Function

    ''' <summary>
    ''' The buying rate (COTIZACION.FACTORCOBRO, column Cotizacion1Compra) of the currency: the
    ''' latest one recorded on or before the day of fecha (dd/mm/yyyy), as table "Table".
    ''' </summary>
    Public Function Moneda_Cotizacion(ByVal codEmpresa As Long, ByVal codMoneda As Long, ByVal fecha As String) As DataSet
        Dim sql As String = "SELECT TOP 1 FACTORCOBRO AS Cotizacion1Compra FROM COTIZACION WHERE CODEMPRESA = @CODEMPRESA AND CODMONEDA = @CODMONEDA AND FECHAMOVIMIENTO < @FECHA ORDER BY FECHAMOVIMIENTO DESC"
        Return Consultar(sql, New SqlParameter("@CODEMPRESA", codEmpresa), New SqlParameter("@CODMONEDA", codMoneda),
                         New SqlParameter("@FECHA", CDate(fecha).Date.AddDays(1)))
    End Function

    ''' <summary>
    ''' Runs the query with its parameters on a connection of its own; the rows come back as table "Table".
    ''' </summary>
    Friend Function Consultar(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter) As DataSet
        Dim ds As New DataSet
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            da.SelectCommand.Parameters.AddRange(parametros)
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' The amount in Spanish words, upper case, nothing before or after: 150000 gives
    ''' "CIENTO CINCUENTA MIL"; cents are added as "CON 46/100".
    ''' </summary>
    Public Shared Function NumeroaLetrasDec(ByVal valor As Decimal) As String
        valor = Math.Abs(valor)
        Dim entero As Decimal = Decimal.Truncate(valor)
        Dim centavos As Integer = CInt(Math.Round((valor - entero) * 100))
        Dim letras As String = NumeroaLetras(entero)
        If centavos > 0 Then
            letras &= " CON " & centavos.ToString("00") & "/100"
        End If
        Return letras
    End Function

    Private Shared ReadOnly Unidades() As String = {"CERO", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE",
        "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE",
        "VEINTE", "VEINTIUNO", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
    Private Shared ReadOnly Decenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
    Private Shared ReadOnly Centenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

    Private Shared Function NumeroaLetras(ByVal n As Decimal) As String
        If n < 30 Then
            Return Unidades(CInt(n))
        ElseIf n < 100 Then
            Return Decenas(CInt(Decimal.Truncate(n / 10))) & If(n Mod 10 > 0, " Y " & Unidades(CInt(n Mod 10)), "")
        ElseIf n = 100 Then
            Return "CIEN"
        ElseIf n < 1000 Then
            Return Centenas(CInt(Decimal.Truncate(n / 100))) & Resto(n Mod 100)
        ElseIf n < 1000000 Then
            Dim miles As Decimal = Decimal.Truncate(n / 1000)
            Return If(miles = 1, "MIL", Apocope(NumeroaLetras(miles)) & " MIL") & Resto(n Mod 1000)
        Else
            Dim millones As Decimal = Decimal.Truncate(n / 1000000)
            Return If(millones = 1, "UN MILLON", Apocope(NumeroaLetras(millones)) & " MILLONES") & Resto(n Mod 1000000)
        End If
    End Function

    Private Shared Function Resto(ByVal n As Decimal) As String
        Return If(n > 0, " " & NumeroaLetras(n), "")
    End Function

    ' "UNO" becomes "UN" before MIL and MILLONES (VEINTIUN MIL, TREINTA Y UN MILLONES).
    Private Shared Function Apocope(ByVal letras As String) As String
        Return If(letras.EndsWith("UNO"), letras.Substring(0, letras.Length - 1), letras)
    End Function
End Class
