' Reads and writes a company's CONFIGURACION row and the mail settings in CONFIGURACION_EMAIL, and
' opens readers on the related sales and production settings tables. Every method gets its
' connection from ser.Abrir and runs one statement. It then either closes the connection itself or
' returns a SqlDataReader opened with CloseConnection, so that closing the reader ends the
' connection. Insertar and Modificar turn each setting into a SQL literal or the word NULL before
' building the statement text, and the read queries turn NULLs back into defaults such as 0, 8 or
' an empty string. All methods share the same connection, command, adapter and reader fields, so
' one instance should run one call at a time.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Funcion

Public Class Configuracion


    ''' <summary>
    ''' ser supplies every connection through Abrir. The constructor creates it, and
    ''' BuscarConfiguracion, BuscarConfiguracionStock, BuscarConfiguracionProduccion and
    ''' ObtenerCorreo replace it with a new instance before use.
    ''' </summary>
    Dim ser As BD.ABD
    ''' <summary>
    ''' sql, cmd, ds, dr, da and cnn are overwritten on every call, so a DataSet or reader returned
    ''' earlier stays usable only through the caller's own reference. Two overlapping calls on one
    ''' instance would overwrite each other's cnn and cmd.
    ''' </summary>
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim codPlanes As Long
    ''' <summary>
    ''' strFecha and ahora hold the moment of the last Insertar or Modificar call, and the text form
    ''' is what goes into FECGRA.
    ''' </summary>
    Dim strFecha As String
    Dim fecha, ahora As Date

    Public Sub New()
        ser = New BD.ABD()
    End Sub

    ''' <summary>
    ''' Returns one row built from CONFIGURACION_EMAIL. Every column is wrapped in MAX with no GROUP
    ''' BY, so the query yields exactly one row even for an empty table, and then PUERTO reads 0 and
    ''' every other column reads an empty string. With several rows, each column holds its own
    ''' maximum, so the values may come from different rows.
    ''' </summary>
    Public Function DsRecuperarConfiguracionMail(ByVal FILA As Integer) As DataTable

        cnn = ser.Abrir
        sql = "SELECT ISNULL(MAX(PUERTO),'0') AS PUERTO, ISNULL(MAX(HOST),'') AS HOST, ISNULL(MAX(CREDENCIALMAIL),'') AS CREDENCIALMAIL, " & vbCrLf _
            & "ISNULL(MAX(CREDENCIALPASSW),'') AS CREDENCIALPASSW, ISNULL(MAX(CorreoDeEnvio),'') AS CorreoDeEnvio, " & vbCrLf _
            & "ISNULL(MAX(CC),'') AS CC, ISNULL(MAX(BCC),'') AS BCC FROM CONFIGURACION_EMAIL"


        Dim tabla As New DataTable
        ' Fill opens the connection only if it is closed and leaves it as it found it, so the
        ' explicit Close below is what leaves cnn closed after a successful read.
        da = New SqlDataAdapter(sql, cnn)
        da.Fill(tabla)
        cnn.Close()

        DsRecuperarConfiguracionMail = tabla

    End Function

    'Funciones transacciones
    Public Function Insertar(ByVal codConfiguracion As Long,
                             ByVal codigo_usuario As Integer,
                             ByVal codigo_empresa As Long,
                             ByVal canDecimalesImporte As String,
                             ByVal canDecimalesCantidad As String,
                             ByVal Moneda1 As String,
                             ByVal Moneda2 As String,
                             ByVal Producto1 As String,
                             ByVal Producto2 As String,
                             ByVal Producto3 As String,
                             ByVal Producto4 As String,
                             ByVal Producto5 As String,
                             ByVal CalcIva As String,
                             ByVal CalcDesc As String,
                             ByVal PorcenDesc As String,
                             ByVal ConCostopp As String,
                             ByVal Costuc As String,
                             ByVal Color1 As String,
                             ByVal Color2 As String,
                             ByVal Color3 As String,
                             ByVal Color4 As String,
                             ByVal Color5 As String,
                             ByVal Color6 As String,
                             ByVal Color7 As String,
                             ByVal Color8 As String,
                             ByVal Color9 As String,
                             ByVal Color10 As String,
                             ByVal Tamano1 As String,
                             ByVal Tamano2 As String,
                             ByVal Tamano3 As String,
                             ByVal Tamano4 As String,
                             ByVal Tamano5 As String,
                             ByVal Tamano6 As String,
                             ByVal FormatoFecha As String,
                             ByVal ConCompras As String,
                             ByVal ConVentas As String,
                             ByVal ConCaja As String,
                             ByVal ConCobros As String,
                             ByVal ConPagos As String,
                             ByVal ConBancos As String,
                             ByVal ConDevo As String,
                             ByVal ConTransfer As String,
                             ByVal ConAjuste As String,
                             ByVal ConTarje As String,
                             ByVal ConDebito As String,
                             ByVal ConCredito As String,
                             ByVal ConRetenPro As String,
                             ByVal ConRetenCli As String,
                             ByVal CueDifCamPago As String,
                             ByVal CueDifCamCobro As String
                             ) As Long

        ' Insertar builds one complete INSERT for a new CONFIGURACION row and returns the key it
        ' wrote, or 0 when the statement fails. The key is computed here from the table, so the
        ' codConfiguracion value the caller passes is replaced before use. The new SqlConnection
        ' on this line is replaced at once by the one from Abrir.
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim fun As New Funcion.Funcion
        ' MaximoMas1 gets the column, the table and the connection, and its result becomes the
        ' key. A result of 0 is raised to 1, so the key written is never 0. This call runs before
        ' the Try, so an exception here reaches the caller directly instead of the message box.
        codConfiguracion = fun.MaximoMas1("CODCONFIGURACION", "CONFIGURACION", cnn)
        If codConfiguracion = 0 Then
            codConfiguracion = 1
        End If

        ahora = Now
        ' strFecha is written quoted into FECGRA as yyyyMMdd HH:mm:ss, which SQL Server reads the
        ' same under any language or date format and whatever the machine's culture.
        strFecha = ahora.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)

        Try


            ' Each numeric setting follows one rule. Val reads the leading number of the text, a
            ' result of 0 becomes the bare word NULL, and any other value is rewritten by Str and
            ' Trim. Example: "2" gives Val 2, Str gives " 2" with its sign space, and Trim leaves
            ' "2". "3abc" gives 3, and "0" or "" gives NULL, so no setting can be stored as zero
            ' through this method. Str always writes a period as the decimal separator, whatever
            ' the machine's culture.
            If Val(canDecimalesImporte) = 0 Then
                canDecimalesImporte = "NULL"
            Else
                canDecimalesImporte = Str(Val(canDecimalesImporte)).Trim()
            End If

            If Val(canDecimalesCantidad) = 0 Then
                canDecimalesCantidad = "NULL"
            Else
                canDecimalesCantidad = Str(Val(canDecimalesCantidad)).Trim()
            End If

            If Val(Moneda1) = 0 Then
                Moneda1 = "NULL"
            Else
                Moneda1 = Str(Val(Moneda1)).Trim()
            End If

            If Val(Moneda2) = 0 Then
                Moneda2 = "NULL"
            Else
                Moneda2 = Str(Val(Moneda2)).Trim()
            End If

            ' Each text setting becomes a SQL string literal with every single quote doubled, so
            ' A'B is written as 'A''B'. An empty string becomes NULL. VB compares Nothing as equal
            ' to "", so a Nothing argument also becomes NULL and never reaches Replace.
            If Producto1 = "" Then
                Producto1 = "NULL"
            Else
                Producto1 = "'" & Producto1.Replace("'", "''") & "'"
            End If

            If Producto2 = "" Then
                Producto2 = "NULL"
            Else
                Producto2 = "'" & Producto2.Replace("'", "''") & "'"
            End If

            If Producto3 = "" Then
                Producto3 = "NULL"
            Else
                Producto3 = "'" & Producto3.Replace("'", "''") & "'"
            End If

            If Producto4 = "" Then
                Producto4 = "NULL"
            Else
                Producto4 = "'" & Producto4.Replace("'", "''") & "'"
            End If

            If Producto5 = "" Then
                Producto5 = "NULL"
            Else
                Producto5 = "'" & Producto5.Replace("'", "''") & "'"
            End If


            If Val(CalcIva) = 0 Then
                CalcIva = "NULL"
            Else
                CalcIva = Str(Val(CalcIva)).Trim()
            End If

            If Val(CalcDesc) = 0 Then
                CalcDesc = "NULL"
            Else
                CalcDesc = Str(Val(CalcDesc)).Trim()
            End If

            ' The discount may come with a decimal comma (es-PY), where Val would stop.
            If Val(Replace(PorcenDesc, ",", ".")) = 0 Then
                PorcenDesc = "NULL"
            Else
                ' Example: "12,5" becomes "12.5", Val gives 12.5 and the literal written is 12.5.
                ' "0,0" becomes NULL.
                PorcenDesc = Str(Val(Replace(PorcenDesc, ",", "."))).Trim()
            End If

            If Val(ConCostopp) = 0 Then
                ConCostopp = "NULL"
            Else
                ConCostopp = Str(Val(ConCostopp)).Trim()
            End If

            If Val(Costuc) = 0 Then
                Costuc = "NULL"
            Else
                Costuc = Str(Val(Costuc)).Trim()
            End If


            ' The colour texts use the same quoting rule as the product texts: "" or Nothing is
            ' stored as NULL and quotes are doubled.
            If Color1 = "" Then
                Color1 = "NULL"
            Else
                Color1 = "'" & Color1.Replace("'", "''") & "'"
            End If

            If Color2 = "" Then
                Color2 = "NULL"
            Else
                Color2 = "'" & Color2.Replace("'", "''") & "'"
            End If

            If Color3 = "" Then
                Color3 = "NULL"
            Else
                Color3 = "'" & Color3.Replace("'", "''") & "'"
            End If

            If Color4 = "" Then
                Color4 = "NULL"
            Else
                Color4 = "'" & Color4.Replace("'", "''") & "'"
            End If

            If Color5 = "" Then
                Color5 = "NULL"
            Else
                Color5 = "'" & Color5.Replace("'", "''") & "'"
            End If

            If Color6 = "" Then
                Color6 = "NULL"
            Else
                Color6 = "'" & Color6.Replace("'", "''") & "'"
            End If

            If Color7 = "" Then
                Color7 = "NULL"
            Else
                Color7 = "'" & Color7.Replace("'", "''") & "'"
            End If

            If Color8 = "" Then
                Color8 = "NULL"
            Else
                Color8 = "'" & Color8.Replace("'", "''") & "'"
            End If

            If Color9 = "" Then
                Color9 = "NULL"
            Else
                Color9 = "'" & Color9.Replace("'", "''") & "'"
            End If

            If Color10 = "" Then
                Color10 = "NULL"
            Else
                Color10 = "'" & Color10.Replace("'", "''") & "'"
            End If

            ' Sizes use the numeric rule, so a size of 0 or blank is stored as NULL, which
            ' DsRecorrerDescripcion and BuscarConfiguracion return as 8.
            If Val(Tamano1) = 0 Then
                Tamano1 = "NULL"
            Else
                Tamano1 = Str(Val(Tamano1)).Trim()
            End If

            If Val(Tamano2) = 0 Then
                Tamano2 = "NULL"
            Else
                Tamano2 = Str(Val(Tamano2)).Trim()
            End If

            If Val(Tamano3) = 0 Then
                Tamano3 = "NULL"
            Else
                Tamano3 = Str(Val(Tamano3)).Trim()
            End If

            If Val(Tamano4) = 0 Then
                Tamano4 = "NULL"
            Else
                Tamano4 = Str(Val(Tamano4)).Trim()
            End If

            If Val(Tamano5) = 0 Then
                Tamano5 = "NULL"
            Else
                Tamano5 = Str(Val(Tamano5)).Trim()
            End If

            If Val(Tamano6) = 0 Then
                Tamano6 = "NULL"
            Else
                Tamano6 = Str(Val(Tamano6)).Trim()
            End If

            ' FormatoFecha is quoted like the other texts. Unlike them, the read queries return it
            ' without ISNULL, so a NULL stored here comes back to callers as DBNull rather than an
            ' empty string.
            If FormatoFecha = "" Then
                FormatoFecha = "NULL"
            Else
                FormatoFecha = "'" & FormatoFecha.Replace("'", "''") & "'"
            End If


            ' The settings from ConCompras onward use the numeric rule. A non-zero value is
            ' written as a number, zero or blank becomes NULL, and the read queries return that
            ' NULL as 0.
            If Val(ConCompras) = 0 Then
                ConCompras = "NULL"
            Else
                ConCompras = Str(Val(ConCompras)).Trim()
            End If

            If Val(ConVentas) = 0 Then
                ConVentas = "NULL"
            Else
                ConVentas = Str(Val(ConVentas)).Trim()
            End If

            If Val(ConCaja) = 0 Then
                ConCaja = "NULL"
            Else
                ConCaja = Str(Val(ConCaja)).Trim()
            End If

            If Val(ConCobros) = 0 Then
                ConCobros = "NULL"
            Else
                ConCobros = Str(Val(ConCobros)).Trim()
            End If

            If Val(ConPagos) = 0 Then
                ConPagos = "NULL"
            Else
                ConPagos = Str(Val(ConPagos)).Trim()
            End If

            If Val(ConBancos) = 0 Then
                ConBancos = "NULL"
            Else
                ConBancos = Str(Val(ConBancos)).Trim()
            End If


            If Val(ConDevo) = 0 Then
                ConDevo = "NULL"
            Else
                ConDevo = Str(Val(ConDevo)).Trim()
            End If

            If Val(ConTransfer) = 0 Then
                ConTransfer = "NULL"
            Else
                ConTransfer = Str(Val(ConTransfer)).Trim()
            End If

            If Val(ConAjuste) = 0 Then
                ConAjuste = "NULL"
            Else
                ConAjuste = Str(Val(ConAjuste)).Trim()
            End If

            If Val(ConTarje) = 0 Then
                ConTarje = "NULL"
            Else
                ConTarje = Str(Val(ConTarje)).Trim()
            End If


            If Val(ConDebito) = 0 Then
                ConDebito = "NULL"
            Else
                ConDebito = Str(Val(ConDebito)).Trim()
            End If

            If Val(ConCredito) = 0 Then
                ConCredito = "NULL"
            Else
                ConCredito = Str(Val(ConCredito)).Trim()
            End If

            If Val(ConRetenPro) = 0 Then
                ConRetenPro = "NULL"
            Else
                ConRetenPro = Str(Val(ConRetenPro)).Trim()
            End If

            If Val(ConRetenCli) = 0 Then
                ConRetenCli = "NULL"
            Else
                ConRetenCli = Str(Val(ConRetenCli)).Trim()
            End If

            ' The two exchange-difference account codes are written as plain numbers. The read
            ' queries look them up in PLANCUENTAS by CODPLANCUENTA, so a code with no matching
            ' account reads back as 0 with an empty description.
            If Val(CueDifCamPago) = 0 Then
                CueDifCamPago = "NULL"
            Else
                CueDifCamPago = Str(Val(CueDifCamPago)).Trim()
            End If


            If Val(CueDifCamCobro) = 0 Then
                CueDifCamCobro = "NULL"
            Else
                CueDifCamCobro = Str(Val(CueDifCamCobro)).Trim()
            End If

            ' Column names and values are matched only by position, so adding or moving a setting
            ' means changing both lists at the same place. Some parameters feed columns with other
            ' names: ConCostopp goes to COSTOPP, Costuc to COSTOUC, ConDebito to CONNDEBITO and
            ' ConCredito to CONNCREDITO. FECGRA sits between FORMATOFECHA and CONCOMPRAS, and its
            ' value is the only one that gets its quotes added during this concatenation.
            sql = "INSERT INTO CONFIGURACION" _
                & "(CODCONFIGURACION, " _
                & "CODUSUARIO, " _
                & "CODEMPRESA, " _
                & "CANDECIMALESIMPORTE, " _
                & "CANDECIMALESCANTIDAD, " _
                & "MONEDA1, " _
                & "MONEDA2, " _
                & "PRODUCTO1, " _
                & "PRODUCTO2, " _
                & "PRODUCTO3, " _
                & "PRODUCTO4, " _
                & "PRODUCTO5, " _
                & "CALCIVA, " _
                & "CALCDESC, " _
                & "PORCENDESC, " _
                & "COSTOPP, " _
                & "COSTOUC, " _
                & "COLOR1, " _
                & "COLOR2, " _
                & "COLOR3, " _
                & "COLOR4, " _
                & "COLOR5, " _
                & "COLOR6, " _
                & "COLOR7, " _
                & "COLOR8, " _
                & "COLOR9, " _
                & "COLOR10, " _
                & "TAMANO1, " _
                & "TAMANO2, " _
                & "TAMANO3, " _
                & "TAMANO4, " _
                & "TAMANO5, " _
                & "TAMANO6, " _
                & "FORMATOFECHA, " _
                & "FECGRA, " _
                & "CONCOMPRAS, " _
                & "CONVENTAS, " _
                & "CONCAJA, " _
                & "CONCOBROS, " _
                & "CONPAGOS, " _
                & "CONBANCOS, " _
                & "CONDEVO, " _
                & "CONTRANSFER, " _
                & "CONAJUSTE, " _
                & "CONTARJE, " _
                & "CONNDEBITO, " _
                & "CONNCREDITO, " _
                & "CONRETENPRO, " _
                & "CONRETENCLI, " _
                & "CUEDIFCAMPAGO, " _
                & "CUEDIFCAMCOBRO) " _
                & "VALUES (" _
                & codConfiguracion & ", " _
                & codigo_usuario & ", " _
                & codigo_empresa & ", " _
                & canDecimalesImporte & ", " _
                & canDecimalesCantidad & ", " _
                & Moneda1 & ", " _
                & Moneda2 & ", " _
                & Producto1 & ", " _
                & Producto2 & "," _
                & Producto3 & ", " _
                & Producto4 & ", " _
                & Producto5 & "," _
                & CalcIva & ", " _
                & CalcDesc & ", " _
                & PorcenDesc & ", " _
                & ConCostopp & ", " _
                & Costuc & ", " _
                & Color1 & ", " _
                & Color2 & ", " _
                & Color3 & ", " _
                & Color4 & ", " _
                & Color5 & ", " _
                & Color6 & ", " _
                & Color7 & ", " _
                & Color8 & ", " _
                & Color9 & ", " _
                & Color10 & ", " _
                & Tamano1 & ", " _
                & Tamano2 & ", " _
                & Tamano3 & ", " _
                & Tamano4 & ", " _
                & Tamano5 & ", " _
                & Tamano6 & ", " _
                & FormatoFecha & ",'" _
                & strFecha & "', " _
                & ConCompras & ", " _
                & ConVentas & ", " _
                & ConCaja & ", " _
                & ConCobros & ", " _
                & ConPagos & ", " _
                & ConBancos & ", " _
                & ConDevo & ", " _
                & ConTransfer & ", " _
                & ConAjuste & ", " _
                & ConTarje & ", " _
                & ConDebito & ", " _
                & ConCredito & ", " _
                & ConRetenPro & ", " _
                & ConRetenCli & ", " _
                & CueDifCamPago & ", " _
                & CueDifCamCobro & ")"

            cmd = New SqlCommand(sql, cnn)
            ' ExecuteNonQuery needs cnn open, so success relies on Abrir returning an open
            ' connection. Any SQL error, such as a duplicate key or a NULL in a column that
            ' rejects it, goes to the Catch below.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' On failure the exception text is shown in a message box and 0 is returned. Callers
            ' can tell that apart from a real key because the key written is never 0. The Finally
            ' closes the connection on both paths.
            MsgBox(ex.ToString())
            Return 0
        Finally
            cnn.Close()
        End Try

        Return codConfiguracion

    End Function
    ''' <summary>
    ''' Deletes the row whose CODCONFIGURACION equals the trimmed key. It returns True whenever the
    ''' statement runs, including when no row matched, and returns False without any message on an
    ''' exception. Exit Function inside the Catch still runs the Finally, so the connection is
    ''' closed on both paths.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean

        cnn = ser.Abrir

        Try

            sql = "DELETE FROM CONFIGURACION WHERE CODCONFIGURACION = @CODCONFIGURACION"


            cmd = New SqlCommand(sql, cnn)
            ' AddWithValue sends the key as nvarchar text, and SQL Server converts it to the
            ' column's type. Text that is not a number makes that conversion fail, which ends in
            ' False.
            cmd.Parameters.AddWithValue("@CODCONFIGURACION", valor_de_la_clave_primaria.Trim())
            cmd.ExecuteNonQuery()

        Catch e As Exception
            Eliminar = False
            Exit Function
        Finally
            cnn.Close()
        End Try
        Eliminar = True
    End Function
    ''' <summary>
    ''' Rewrites every setting of the row with key codConfiguracion in one UPDATE and refreshes
    ''' FECGRA. It returns True when the statement runs, including when no row has that key, and
    ''' returns False on any exception with no message. CODEMPRESA is not in the SET list, so the
    ''' row keeps its company.
    ''' </summary>
    Public Function Modificar(ByVal codConfiguracion As Long,
                             ByVal codigo_usuario As Integer,
                             ByVal codigo_empresa As Long,
                             ByVal canDecimalesImporte As String,
                             ByVal canDecimalesCantidad As String,
                             ByVal Moneda1 As String,
                             ByVal Moneda2 As String,
                             ByVal Producto1 As String,
                             ByVal Producto2 As String,
                             ByVal Producto3 As String,
                             ByVal Producto4 As String,
                             ByVal Producto5 As String,
                             ByVal CalcIva As String,
                             ByVal CalcDesc As String,
                             ByVal PorcenDesc As String,
                             ByVal ConCostopp As String,
                             ByVal Costuc As String,
                             ByVal Color1 As String,
                             ByVal Color2 As String,
                             ByVal Color3 As String,
                             ByVal Color4 As String,
                             ByVal Color5 As String,
                             ByVal Color6 As String,
                             ByVal Color7 As String,
                             ByVal Color8 As String,
                             ByVal Color9 As String,
                             ByVal Color10 As String,
                             ByVal Tamano1 As String,
                             ByVal Tamano2 As String,
                             ByVal Tamano3 As String,
                             ByVal Tamano4 As String,
                             ByVal Tamano5 As String,
                             ByVal Tamano6 As String,
                             ByVal FormatoFecha As String,
                             ByVal ConCompras As String,
                             ByVal ConVentas As String,
                             ByVal ConCaja As String,
                             ByVal ConCobros As String,
                             ByVal ConPagos As String,
                             ByVal ConBancos As String,
                             ByVal ConDevo As String,
                             ByVal ConTransfer As String,
                             ByVal ConAjuste As String,
                             ByVal ConTarje As String,
                             ByVal ConDebito As String,
                             ByVal ConCredito As String,
                             ByVal ConRetenPro As String,
                             ByVal ConRetenCli As String,
                             ByVal CueDifCamPago As String,
                             ByVal CueDifCamCobro As String
                             ) As Boolean


        cnn = New SqlConnection
        cnn = ser.Abrir

        ahora = Now
        ' Both Insertar and Modificar stamp FECGRA from the client machine's clock. The mail
        ' methods below use the server's GETDATE() instead.
        strFecha = ahora.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)
        Try
            ' As in Insertar, Val reads only the leading number, so Nothing, "" and non-numeric
            ' text become NULL. A non-zero value is written into the SQL exactly as given, so it
            ' must already be a SQL number literal such as 2 or 12.5; only PorcenDesc also takes a
            ' decimal comma.
            If Val(canDecimalesImporte) = 0 Then
                canDecimalesImporte = "NULL"
            Else
            End If

            If Val(canDecimalesCantidad) = 0 Then
                canDecimalesCantidad = "NULL"
            Else
            End If

            If Val(Moneda1) = 0 Then
                Moneda1 = "NULL"
            Else
            End If

            If Val(Moneda2) = 0 Then
                Moneda2 = "NULL"
            Else
            End If

            ' Unlike the numeric settings in this method, the text settings are still quoted and
            ' escaped exactly as in Insertar.
            If Producto1 = "" Then
                Producto1 = "NULL"
            Else
                Producto1 = "'" & Producto1.Replace("'", "''") & "'"
            End If

            If Producto2 = "" Then
                Producto2 = "NULL"
            Else
                Producto2 = "'" & Producto2.Replace("'", "''") & "'"
            End If

            If Producto3 = "" Then
                Producto3 = "NULL"
            Else
                Producto3 = "'" & Producto3.Replace("'", "''") & "'"
            End If

            If Producto4 = "" Then
                Producto4 = "NULL"
            Else
                Producto4 = "'" & Producto4.Replace("'", "''") & "'"
            End If

            If Producto5 = "" Then
                Producto5 = "NULL"
            Else
                Producto5 = "'" & Producto5.Replace("'", "''") & "'"
            End If


            If Val(CalcIva) = 0 Then
                CalcIva = "NULL"
            Else
            End If

            If Val(CalcDesc) = 0 Then
                CalcDesc = "NULL"
            Else
            End If

            If Val(Replace(PorcenDesc, ",", ".")) = 0 Then
                PorcenDesc = "NULL"
            Else
                ' Example: "7,5" becomes "7.5", Val gives 7.5 and the SQL receives 7.5.
                PorcenDesc = Str(Val(Replace(PorcenDesc, ",", "."))).Trim()
            End If

            If Val(ConCostopp) = 0 Then
                ConCostopp = "NULL"
            Else
            End If

            If Val(Costuc) = 0 Then
                Costuc = "NULL"
            Else
            End If


            If Color1 = "" Then
                Color1 = "NULL"
            Else
                Color1 = "'" & Color1.Replace("'", "''") & "'"
            End If

            If Color2 = "" Then
                Color2 = "NULL"
            Else
                Color2 = "'" & Color2.Replace("'", "''") & "'"
            End If

            If Color3 = "" Then
                Color3 = "NULL"
            Else
                Color3 = "'" & Color3.Replace("'", "''") & "'"
            End If

            If Color4 = "" Then
                Color4 = "NULL"
            Else
                Color4 = "'" & Color4.Replace("'", "''") & "'"
            End If

            If Color5 = "" Then
                Color5 = "NULL"
            Else
                Color5 = "'" & Color5.Replace("'", "''") & "'"
            End If

            If Color6 = "" Then
                Color6 = "NULL"
            Else
                Color6 = "'" & Color6.Replace("'", "''") & "'"
            End If

            If Color7 = "" Then
                Color7 = "NULL"
            Else
                Color7 = "'" & Color7.Replace("'", "''") & "'"
            End If

            If Color8 = "" Then
                Color8 = "NULL"
            Else
                Color8 = "'" & Color8.Replace("'", "''") & "'"
            End If

            If Color9 = "" Then
                Color9 = "NULL"
            Else
                Color9 = "'" & Color9.Replace("'", "''") & "'"
            End If

            If Color10 = "" Then
                Color10 = "NULL"
            Else
                Color10 = "'" & Color10.Replace("'", "''") & "'"
            End If

            If Val(Tamano1) = 0 Then
                Tamano1 = "NULL"
            Else
            End If

            If Val(Tamano2) = 0 Then
                Tamano2 = "NULL"
            Else
            End If

            If Val(Tamano3) = 0 Then
                Tamano3 = "NULL"
            Else
            End If

            If Val(Tamano4) = 0 Then
                Tamano4 = "NULL"
            Else
            End If

            If Val(Tamano5) = 0 Then
                Tamano5 = "NULL"
            Else
            End If

            If Val(Tamano6) = 0 Then
                Tamano6 = "NULL"
            Else
            End If

            If FormatoFecha = "" Then
                FormatoFecha = "NULL"
            Else
                FormatoFecha = "'" & FormatoFecha.Replace("'", "''") & "'"
            End If


            If Val(ConCompras) = 0 Then
                ConCompras = "NULL"
            Else
            End If

            If Val(ConVentas) = 0 Then
                ConVentas = "NULL"
            Else
            End If

            If Val(ConCaja) = 0 Then
                ConCaja = "NULL"
            Else
            End If

            If Val(ConCobros) = 0 Then
                ConCobros = "NULL"
            Else
            End If

            If Val(ConPagos) = 0 Then
                ConPagos = "NULL"
            Else
            End If

            If Val(ConBancos) = 0 Then
                ConBancos = "NULL"
            Else
            End If


            If Val(ConDevo) = 0 Then
                ConDevo = "NULL"
            Else
            End If

            If Val(ConTransfer) = 0 Then
                ConTransfer = "NULL"
            Else
            End If

            If Val(ConAjuste) = 0 Then
                ConAjuste = "NULL"
            Else
            End If

            If Val(ConTarje) = 0 Then
                ConTarje = "NULL"
            Else
            End If


            If Val(ConDebito) = 0 Then
                ConDebito = "NULL"
            Else
            End If

            If Val(ConCredito) = 0 Then
                ConCredito = "NULL"
            Else
            End If

            If Val(ConRetenPro) = 0 Then
                ConRetenPro = "NULL"
            Else
            End If

            If Val(ConRetenCli) = 0 Then
                ConRetenCli = "NULL"
            Else
            End If
            If Val(CueDifCamPago) = 0 Then
                CueDifCamPago = "NULL"
            Else
            End If

            If Val(CueDifCamCobro) = 0 Then
                CueDifCamCobro = "NULL"
            Else
            End If

            ' An UPDATE names each column with its value, so the order of the SET items does not
            ' matter, unlike the positional INSERT. This is why CUEDIFCAMPAGO and CUEDIFCAMCOBRO
            ' can appear early here. codigo_usuario and codConfiguracion are numbers, and they are
            ' joined into the text as plain digits. The WHERE filters only on CODCONFIGURACION.
            sql = "UPDATE CONFIGURACION " _
                & "SET CODUSUARIO = " & codigo_usuario & ", " _
                & "CANDECIMALESIMPORTE = " & canDecimalesImporte & ", " _
                & "CANDECIMALESCANTIDAD = " & canDecimalesCantidad & ", " _
                & "MONEDA1  = " & Moneda1 & " ,  " _
                & "MONEDA2 = " & Moneda2 & " , " _
                & "PRODUCTO1  = " & Producto1 & ", " _
                & "PRODUCTO2 = " & Producto2 & " , " _
                & "PRODUCTO3 = " & Producto3 & ", " _
                & "PRODUCTO4 = " & Producto4 & ", " _
                & "PRODUCTO5 = " & Producto5 & ", " _
                & "CALCIVA = " & CalcIva & ", " _
                & "CALCDESC = " & CalcDesc & " , " _
                & "PORCENDESC = " & PorcenDesc & ", " _
                & "COSTOPP = " & ConCostopp & ", " _
                & "COSTOUC = " & Costuc & " , " _
                & "COLOR1 = " & Color1 & ", " _
                & "COLOR2 = " & Color2 & ", " _
                & "COLOR3 = " & Color3 & ", " _
                & "COLOR4 = " & Color4 & ", " _
                & "COLOR5 = " & Color5 & ", " _
                & "COLOR6 = " & Color6 & ", " _
                & "COLOR7 = " & Color7 & ", " _
                & "COLOR8 = " & Color8 & ", " _
                & "COLOR9 = " & Color9 & ", " _
                & "COLOR10 = " & Color10 & " , " _
                & "TAMANO1 = " & Tamano1 & ", " _
                & "TAMANO2 = " & Tamano2 & ", " _
                & "TAMANO3 = " & Tamano3 & ", " _
                & "TAMANO4 = " & Tamano4 & ", " _
                & "TAMANO5 = " & Tamano5 & ", " _
                & "TAMANO6 =" & Tamano6 & ", " _
                & "FORMATOFECHA = " & FormatoFecha & ", " _
                & "FECGRA = '" & strFecha & "', " _
                & "CUEDIFCAMPAGO = " & CueDifCamPago & ", " _
                & "CUEDIFCAMCOBRO = " & CueDifCamCobro & ", " _
                & "CONCOMPRAS = " & ConCompras & " , " _
                & "CONVENTAS = " & ConVentas & ", " _
                & "CONCAJA = " & ConCaja & ", " _
                & "CONCOBROS = " & ConCobros & ", " _
                & "CONPAGOS = " & ConPagos & ", " _
                & "CONBANCOS = " & ConBancos & ", " _
                & "CONDEVO = " & ConDevo & ", " _
                & "CONTRANSFER = " & ConTransfer & " , " _
                & "CONAJUSTE = " & ConAjuste & ", " _
                & "CONTARJE = " & ConTarje & ", " _
                & "CONNDEBITO = " & ConDebito & ", " _
                & "CONNCREDITO = " & ConCredito & ", " _
                & "CONRETENPRO = " & ConRetenPro & ", " _
                & "CONRETENCLI = " & ConRetenCli & " " _
                & "WHERE CODCONFIGURACION = " & codConfiguracion & ""


            cmd = New SqlCommand(sql, cnn)
            cmd.ExecuteNonQuery()

        Catch e As Exception
            Return False
        Finally
            cnn.Close()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns a DataSet whose first table lists the CODCONFIGURACION of each row for the company,
    ''' and that table is empty when the company has none. codigo_empresa is a Long, so it enters
    ''' the statement as plain digits. There is no Try, so errors reach the caller.
    ''' </summary>
    Function DsRecorrerCodigo(codigo_empresa As Long) As System.Data.DataSet

        cnn = New SqlConnection

        cnn = ser.Abrir

        da = New SqlDataAdapter("SELECT CODCONFIGURACION FROM CONFIGURACION WHERE CODEMPRESA = " & codigo_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        DsRecorrerCodigo = ds

    End Function
    ''' <summary>
    ''' Returns the company's configuration rows in display form. NULL settings come back as 0, as 8
    ''' for sizes, or as a blank that RTRIM reduces to an empty string. Currencies are shown by
    ''' their NUMMONEDA from MONEDA rather than by the stored codes. Each exchange-difference
    ''' account is shown by its code, number and description from PLANCUENTAS. On error the
    ''' exception text is shown in a message box and the function returns Nothing, so callers must
    ''' check for it.
    ''' </summary>
    Function DsRecorrerDescripcion(codigo_de_busqueda As Long, codigo_empresa As Long) As System.Data.DataSet

        Try


            cnn = New SqlConnection
            cnn = ser.Abrir


            ' RTRIM turns the numeric settings into text, so most columns in the result are
            ' strings, for example "2" rather than 2. CANDECIMALESCANTIDAD keeps its numeric type
            ' because it is not wrapped in RTRIM. Each lookup is a scalar subquery on the stored
            ' code, so it must match at most one row, or SQL Server raises an error.
            sql = "SELECT C.CODCONFIGURACION, ISNULL(C.CODEMPRESA, 0) AS CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE , isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " _
                    & " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " _
                    & " rtrim(isnull(C.PRODUCTO4, ' ')) as PRODUCTO4, rtrim(isnull(C.PRODUCTO5, ' ')) as PRODUCTO5, " _
                    & "rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " _
                    & " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " _
                    & " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " _
                    & " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " _
                    & " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " _
                    & " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " _
                    & " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10, " _
                    & " rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, " _
                    & "rtrim(C.FORMATOFECHA) as FORMATOFECHA, " _
                    & "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " _
                    & " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, rtrim(isnull(C.CONBANCOS, 0)) as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER, rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0))  AS CUEDIFCAMPAGO,  " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0))  AS NUMDIFCAMPAGO, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' '))  AS DesDIFCAMPAGO, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO," _
                    & " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO," _
                    & " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' '))  AS DesDIFCAMCOBRO  " _
                    & " FROM CONFIGURACION C WHERE C.CODEMPRESA = " & codigo_empresa & ""

            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
            cnn.Close()
            DsRecorrerDescripcion = ds

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try

    End Function
    ''' <summary>
    ''' Returns an open SqlDataReader with the same columns as DsRecorrerDescripcion plus
    ''' FORMATOCUENTA. A caller that reads by column name sees the same values in both. It first
    ''' replaces ser with a new instance and then gets the connection that the reader will own.
    ''' </summary>
    Function BuscarConfiguracion(ByVal Codigo_Empresa As Long) As SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir


        ' FORMATOCUENTA comes from CONPARAMETRO for the same company and is '' when that table has
        ' no row for it. The company code appears twice in the text: once in that subquery and
        ' once in the outer WHERE.
        sql = "SELECT C.CODCONFIGURACION, ISNULL(C.CODEMPRESA, 0) AS CODEMPRESA, rtrim(isnull(C.CANDECIMALESIMPORTE,0)) as CANDECIMALESIMPORTE , isnull(C.CANDECIMALESCANTIDAD, 0) as CANDECIMALESCANTIDAD, " _
                    & " rtrim(isnull(C.PRODUCTO1, ' ')) as PRODUCTO1, rtrim(isnull(C.PRODUCTO2, ' ')) as PRODUCTO2, rtrim(isnull(C.PRODUCTO3, ' ')) as PRODUCTO3, " _
                    & "rtrim(isnull(C.PRODUCTO4, ' ')) as PRODUCTO4, rtrim(isnull(C.PRODUCTO5, ' ')) as PRODUCTO5, " _
                    & "rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " _
                    & " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA11 FROM MONEDA M WHERE C.MONEDA1 = M.CODMONEDA), ' ')) AS MONEDA1, " _
                    & " rtrim(isnull((SELECT RTRIM(M.NUMMONEDA) AS MONEDA12 FROM MONEDA M WHERE C.MONEDA2 = M.CODMONEDA), ' ')) AS MONEDA2, " _
                    & " rtrim(isnull(C.CALCIVA, 0)) as CALCIVA, rtrim(isnull(C. CALCDESC, 0)) as CALCDESC, rtrim(isnull(C.PORCENDESC, 0 )) as PORCENDESC,  " _
                    & " rtrim(isnull(C.COSTOPP, 0)) as COSTOPP, rtrim(isnull(C.COSTOUC, 0)) as COSTOUC, rtrim(isnull(C.COLOR1, ' ')) as COLOR1, " _
                    & " rtrim(isnull(C.COLOR2, ' ')) as COLOR2, rtrim(isnull(C.COLOR3, ' ')) as COLOR3, rtrim(isnull(C.COLOR4, ' ')) as COLOR4, " _
                    & " rtrim(isnull(C.COLOR5, ' ')) as COLOR5, rtrim(isnull(C.COLOR6, ' ')) as COLOR6, rtrim(isnull(C.COLOR7, ' ')) as COLOR7, rtrim(isnull(C.COLOR8, ' ')) as COLOR8, rtrim(isnull(C.COLOR9, ' ')) as COLOR9, rtrim(isnull(C.COLOR10, ' ')) as COLOR10, " _
                    & " rtrim(isnull(C.TAMANO1, 8)) as TAMANO1, rtrim(isnull(C.TAMANO2, 8)) as TAMANO2, rtrim(isnull(C.TAMANO3, 8)) as TAMANO3, rtrim(isnull(C.TAMANO4, 8)) as TAMANO4, rtrim(isnull(C.TAMANO5, 8)) as TAMANO5, rtrim(isnull(C.TAMANO6, 8)) as TAMANO6, " _
                    & "rtrim(C.FORMATOFECHA) as FORMATOFECHA, " _
                    & "rtrim(isnull(C.CONCOMPRAS, 0)) as CONCOMPRAS, rtrim(isnull(C.CONVENTAS, 0)) as CONVENTAS, " _
                    & " rtrim(isnull(C.CONCAJA, 0)) as CONCAJA, rtrim(isnull(C.CONCOBROS, 0)) as CONCOBROS, rtrim(isnull(C.CONPAGOS, 0)) as CONPAGOS, rtrim(isnull(C.CONBANCOS, 0)) as CONBANCOS, rtrim(isnull(C.CONDEVO, 0)) as CONDEVO, rtrim(isnull(C.CONTRANSFER, 0)) as CONTRANSFER, rtrim(isnull(C.CONAJUSTE, 0)) as CONAJUSTE, rtrim(isnull(C.CONTARJE, 0)) as CONTARJE, rtrim(isnull(C.CONNDEBITO, 0)) as CONNDEBITO, rtrim(isnull(C.CONNCREDITO, 0)) AS CONNCREDITO, rtrim(isnull(C.CONRETENPRO, 0)) AS CONRETENPRO, rtrim(isnull(C.CONRETENCLI, 0)) AS CONRETENCLI, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodCuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0))  AS CUEDIFCAMPAGO,  " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta1 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), 0))  AS NUMDIFCAMPAGO, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMPAGO = PLA.CODPLANCUENTA), ' '))  AS DesDIFCAMPAGO, " _
                    & " rtrim(isnull((SELECT RTRIM(PLA.CODPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS CUEDIFCAMCOBRO," _
                    & " rtrim(isnull((SELECT RTRIM(PLA.NUMPLANCUENTA) AS Cuenta3 FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), 0)) AS NUMDIFCAMCOBRO," _
                    & " rtrim(isnull((SELECT RTRIM(PLA.DESPLANCUENTA) AS Descripcion FROM PLANCUENTAS PLA WHERE C.CUEDIFCAMCOBRO = PLA.CODPLANCUENTA), ' '))  AS DesDIFCAMCOBRO, " _
                    & "ISNULL((SELECT FORMATOCUENTA FROM CONPARAMETRO WHERE CODEMPRESA = " & Codigo_Empresa & "),'') AS FORMATOCUENTA " _
                    & "FROM CONFIGURACION C WHERE C.CODEMPRESA = " & Codigo_Empresa & ""

        Try
            cmd = New SqlCommand(sql, cnn)
            ' The reader stays open on cnn, and the caller must read and close it. CloseConnection
            ' closes cnn along with the reader. On error the connection is closed and the function
            ' returns Nothing.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch e As Exception
            cnn.Close()
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Opens a reader on the company's VENTASCONFIG rows, with every NULL flag, percentage or range
    ''' returned as 0. CLIENTE is returned under the alias CLIENTES, so callers must read it by that
    ''' name. On error the connection is closed and the function returns Nothing. Otherwise the
    ''' caller owns the reader, and closing it closes the connection.
    ''' </summary>
    Function BuscarConfiguracionStock(ByVal Codigo_Empresa As Long) As SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir

        sql = "SELECT V.CODCONFIG, V.CODEMPRESA, ISNULL(V.VENCIMIENTOFACTURA, 0) AS VENCIMIENTOFACTURA, " _
            & " ISNULL(V.PORCIENTODESCUENTO, 0) AS PORCIENTODESCUENTO, " _
            & " ISNULL(V.CONTROLLIMITE, 0) AS CONTROLLIMITE, " _
            & " ISNULL(V.MODIFICAPRECIO, 0) AS MODIFICAPRECIO, " _
            & " ISNULL(V.STOCKNEGATIVO, 0) AS STOCKNEGATIVO, " _
            & " ISNULL(V.MAYORISTA,0) AS MAYORISTA, ISNULL(V.MINORISTA,0) AS MINORISTA, ISNULL(V.CLIENTE, 0) AS CLIENTES, ISNULL(V.RANGOCOMPROBANTE,0) AS RANGOCOMPROBANTE, ISNULL(V.RANGOTICKET,0) AS RANGOTICKET, ISNULL(V.PRODUCTODESCUENTO,0) AS PRODUCTODESCUENTO" _
            & " FROM VENTASCONFIG V WHERE V.CODEMPRESA = " & Codigo_Empresa & ""

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch e As Exception
            cnn.Close()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Opens a reader with CODPOLLITO and CODPOLLO for the company from PRODUCCIONCONFIG. These
    ''' columns have no ISNULL, so the caller must expect DBNull. Reader ownership and the Nothing
    ''' result on error are the same as in BuscarConfiguracionStock.
    ''' </summary>
    Function BuscarConfiguracionProduccion(ByVal Codigo_Empresa As Long) As SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir

        sql = "SELECT PC.CODPOLLITO, PC.CODPOLLO FROM PRODUCCIONCONFIG PC" _
                & " WHERE PC.CODEMPRESA = " & Codigo_Empresa & ""

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch e As Exception
            cnn.Close()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the mail columns stored on the CONFIGURACION row that matches both the key and the
    ''' company. NULL texts come back as '', and NULL PUERTO and SSL come back as 0. If the pair
    ''' matches no row, the reader's first Read returns False.
    ''' </summary>
    Function ObtenerCorreo(Codconfiguracion As String, Codempresa As String) As SqlDataReader
        Dim TablaMail As New DataTable
        cnn = New SqlConnection
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = "SELECT ISNULL(USUARIOEMAIL, '') AS USUARIOEMAIL, ISNULL(PASSEMAIL, '') AS PASSEMAIL, ISNULL(PUERTO, 0) AS PUERTO, " & vbCrLf _
            & "ISNULL(HOST, '') AS HOST, ISNULL(CORREO, '') AS CORREO, ISNULL(NOMBRECORREO, '') AS NOMBRECORREO, ISNULL(SSL, 0) AS SSL, ISNULL(CC, '') AS CC" & vbCrLf _
            & "FROM CONFIGURACION WHERE" & vbCrLf _
            & "CODCONFIGURACION = @CODCONFIGURACION AND CODEMPRESA = @CODEMPRESA"

        cmd = New SqlCommand(sql, cnn)
        ' Both keys go as nvarchar parameters, and SQL Server converts them. There is no Try, so
        ' errors reach the caller, and the returned reader is left open for the caller to close;
        ' closing it closes the connection.
        cmd.Parameters.AddWithValue("@CODCONFIGURACION", Codconfiguracion)
        cmd.Parameters.AddWithValue("@CODEMPRESA", Codempresa)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    ''' <summary>
    ''' Runs the same single-row MAX query as the overload that takes FILA and adds CORREODEACUSE
    ''' under the alias CORREO_DE_ACUSE, which is the name callers must use. An empty table still
    ''' gives one row of defaults here.
    ''' </summary>
    Public Function DsRecuperarConfiguracionMail() As DataTable

        cnn = ser.Abrir
        sql = "SELECT ISNULL(MAX(PUERTO),'0') AS PUERTO, ISNULL(MAX(HOST),'') AS HOST, ISNULL(MAX(CREDENCIALMAIL),'') AS CREDENCIALMAIL, " & vbCrLf _
            & "ISNULL(MAX(CREDENCIALPASSW),'') AS CREDENCIALPASSW, ISNULL(MAX(CorreoDeEnvio),'') AS CorreoDeEnvio, " & vbCrLf _
            & "ISNULL(MAX(CC),'') AS CC, ISNULL(MAX(BCC),'') AS BCC, ISNULL(MAX(CORREODEACUSE),'') AS CORREO_DE_ACUSE FROM CONFIGURACION_EMAIL"

        Dim tabla As New DataTable
        da = New SqlDataAdapter(sql, cnn)
        da.Fill(tabla)
        cnn.Close()

        DsRecuperarConfiguracionMail = tabla

    End Function

    ''' <summary>
    ''' Writes the given values into CONFIGURACION_EMAIL and sets FECGRA with the server's
    ''' GETDATE(). The UPDATE has no WHERE, so every row of the table receives the same values, and
    ''' with all rows equal the MAX in DsRecuperarConfiguracionMail returns exactly these values. It
    ''' returns True when the statement runs, including when the table is empty and nothing changes,
    ''' and False on any exception.
    ''' </summary>
    Public Function ModificarConfiguracionMail(ByVal txtPuerto As String, ByVal txtHost As String, ByVal txtCredencial As String, ByVal txtCredencialPassw As String, txtCorreoDeEnvio As String, ByVal txtCC As String, txtBCC As String, txtCorreoDeAcuse As String) As Boolean
        ' VB's = treats Nothing as equal to "", so each of these checks turns a Nothing argument
        ' into an empty string. As a result txtBCC, txtCorreoDeAcuse and txtCC are never passed on
        ' as Nothing, and a non-empty value is left as it is.
        If txtBCC = "" Then
            txtBCC = ""
        End If
        If txtCorreoDeAcuse = "" Then
            txtCorreoDeAcuse = ""
        End If
        If txtCC = "" Then
            txtCC = ""
        End If

        Try

            ' Abrir is inside the Try here, so failing to get a connection also ends in False
            ' rather than an exception.
            cnn = ser.Abrir
            sql = "UPDATE CONFIGURACION_EMAIL SET PUERTO = @PUERTO," & vbCrLf _
                & "HOST = @HOST, CREDENCIALMAIL = @CREDENCIALMAIL," & vbCrLf _
                & "CREDENCIALPASSW=@CREDENCIALPASSW, FECGRA =  GETDATE(),  CorreoDeEnvio = @CORREODEENVIO," & vbCrLf _
                & "CC = @CC, BCC = @BCC, CORREODEACUSE  = @CORREODEACUSE "
            cmd = New SqlCommand(sql, cnn)
            ' txtPuerto, txtHost, txtCredencial, txtCredencialPassw and txtCorreoDeEnvio are
            ' trimmed before sending, while CC, BCC and CORREODEACUSE go exactly as given, spaces
            ' included. All of them are sent as nvarchar, so SQL Server converts the text for
            ' PUERTO. A Nothing in one of the trimmed arguments throws inside the Try and gives
            ' False.
            cmd.Parameters.AddWithValue("@PUERTO", txtPuerto.Trim())
            cmd.Parameters.AddWithValue("@HOST", txtHost.Trim())
            cmd.Parameters.AddWithValue("@CREDENCIALMAIL", txtCredencial.Trim())
            cmd.Parameters.AddWithValue("@CREDENCIALPASSW", txtCredencialPassw.Trim())
            cmd.Parameters.AddWithValue("@CORREODEENVIO", txtCorreoDeEnvio.Trim())
            cmd.Parameters.AddWithValue("@CC", txtCC)
            cmd.Parameters.AddWithValue("@BCC", txtBCC)
            cmd.Parameters.AddWithValue("@CORREODEACUSE", txtCorreoDeAcuse)
            ' ExecuteScalar runs the UPDATE and its result is ignored. Success is judged only by
            ' the absence of an exception.
            cmd.ExecuteScalar()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Close has its own Try because, when Abrir throws, cnn may be Nothing or a connection
            ' left from an earlier call. An exception raised in the Finally would otherwise
            ' replace the method's return value.
            Try
                cnn.Close()
            Catch ex As Exception
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Adds a new CONFIGURACION_EMAIL row, with FECGRA from GETDATE(). It returns True when the
    ''' INSERT runs and False on any exception. Unlike the update, it trims all eight values. If a
    ''' row already exists, the table then holds two, and DsRecuperarConfiguracionMail combines them
    ''' column by column through MAX.
    ''' </summary>
    Public Function InsertarConfiguracionMail(ByVal txtPuerto As String, ByVal txtHost As String, ByVal txtCredencial As String, ByVal txtCredencialPassw As String, ByVal txtCorreoDeEnvio As String, ByVal txtCC As String, txtBCC As String, txtCorreoAcuse As String) As Boolean

        ' As in the update, these checks turn a Nothing argument into an empty string, so the Trim
        ' calls below run on text and not on Nothing.
        If txtBCC = "" Then
            txtBCC = ""
        End If
        If txtCorreoAcuse = "" Then
            txtCorreoAcuse = ""
        End If
        If txtCC = "" Then
            txtCC = ""
        End If

        Try

            cnn = ser.Abrir
            sql = "INSERT INTO CONFIGURACION_EMAIL(PUERTO, HOST, CREDENCIALMAIL, CREDENCIALPASSW, FECGRA, CorreoDeEnvio, CC, BCC, CORREODEACUSE) VALUES" & vbCrLf _
                & "(@PUERTO,@HOST, " & vbCrLf _
                & "@CREDENCIALMAIL," & vbCrLf _
                & "@CREDENCIALPASSW, GETDATE(), @CORREODEENVIO, " & vbCrLf _
                & "@CC, @BCC, @CORREODEACUSE)"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@PUERTO", txtPuerto.Trim())
            cmd.Parameters.AddWithValue("@HOST", txtHost.Trim())
            cmd.Parameters.AddWithValue("@CREDENCIALMAIL", txtCredencial.Trim())
            cmd.Parameters.AddWithValue("@CREDENCIALPASSW", txtCredencialPassw.Trim())
            cmd.Parameters.AddWithValue("@CORREODEENVIO", txtCorreoDeEnvio.Trim())
            cmd.Parameters.AddWithValue("@CC", txtCC.Trim())
            cmd.Parameters.AddWithValue("@BCC", txtBCC.Trim())
            cmd.Parameters.AddWithValue("@CORREODEACUSE", txtCorreoAcuse.Trim())
            cmd.ExecuteScalar()
            ' The return value is set by assigning to the function name, so the Finally still
            ' closes the connection before True or False reaches the caller.
            InsertarConfiguracionMail = True
        Catch ex As Exception
            InsertarConfiguracionMail = False
        Finally
            Try
                cnn.Close()
            Catch ex As Exception
            End Try
        End Try
    End Function
End Class
