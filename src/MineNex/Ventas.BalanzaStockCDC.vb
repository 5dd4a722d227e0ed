' These Ventas members cover several jobs: they load a scale ticket into a header table and its
' line table, read the pending lines back with prices, check stock, apply or undo the SEDECO
' rounding adjustment on invoice lines, and store the CDC taken from a signed electronic document.
' Most methods share the class's connection sqlc, command cmd, transaction myTrans, string sql and
' the cached tables dtDetalle and dtVentasEstado. Each method therefore opens and closes through
' ser and clears cmd.Parameters. guardarCDC and guardarCDCInsitu first resolve the table and key
' column for a movement type through tablamov and campoCodmov. Only then do they build their
' UPDATE.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Partial Public Class Ventas


    ''' <summary>
    ''' Returns 1 only after the commit, and 0 on any failure. Row 0 of DtTicket supplies the
    ''' header's ticket number, date and branch, and every row becomes one line. An empty table
    ''' makes Rows(0) throw, which is rolled back and returns 0.
    ''' </summary>
    Public Function InsertarDeBalanza(ByVal DtTicket As DataTable, ByVal UsuCodigo As Long, ByVal codempresa As Integer) As Long
        InsertarDeBalanza = 0
        Dim CodTicketBal As Long = 0
        Try
            ser.Abrir(sqlc)

            ' The transaction is named so that the Rollback call in the catch can refer to the
            ' same name.
            myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarBalanza")
            cmd.Connection = sqlc
            cmd.Transaction = myTrans

            Try
                Dim nroticket As String = DtTicket.Rows(0).Item("ticket")
                Dim fechaTicket As String = DtTicket.Rows(0).Item("Fecha")
                Dim suc As String = DtTicket.Rows(0).Item("SucPertenece")

                ' The batch starts from the header table's highest CODTICKET plus one. While that
                ' code already appears in VENTASBALANZA, it jumps to the line table's highest code
                ' plus one and checks again. For example, with a header max of 40 and lines
                ' already holding 41, 41 is taken, so the code becomes 42. The header is inserted
                ' and the chosen code is selected back as CODIGO.
                sql = " DECLARE @EXISTE AS NUMERIC(18), @CODTICKET AS NUMERIC(9) , @CONDICION INTEGER " &
                      "  SET @CODTICKET = (SELECT ISNULL(MAX(CODTICKET),0) + 1 FROM VENTASBALCABEZERA ) " &
                      "    SET  @CONDICION = 10 WHILE @CONDICION = 10 " &
                      "	BEGIN " &
                      "		SELECT @EXISTE= ISNULL(MAX(CODTICKET),0) FROM VENTASBALANZA     " &
                      "   WHERE CODTICKET = @CODTICKET " &
                      "		IF @EXISTE = 0 " &
                      "			BEGIN " &
                      "				SET @CONDICION= 20 " &
                      "			END " &
                      "		ELSE " &
                      "			BEGIN   " &
                      "                            SET @CODTICKET = (SELECT ISNULL(MAX(CODTICKET),0) FROM VENTASBALANZA ) " &
                      "				SET @CODTICKET = @CODTICKET  + 1 " &
                      "			END " &
                      "		END  " &
                      "INSERT INTO VENTASBALCABEZERA (CODTICKET,  NUMTICKET, FECHA,  CODUSUARIO, CODEMPRESA, CODSUCURSALPERTENECE, FECGRA) " &
                      " VALUES (@CODTICKET, @NUMTICKET, @FECHA , " & UsuCodigo & ", " & codempresa & ", @SUCURSAL, GETDATE()) " &
                      "SELECT @CODTICKET AS CODIGO "

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMTICKET", nroticket)
                cmd.Parameters.AddWithValue("@FECHA", fechaTicket)
                cmd.Parameters.AddWithValue("@SUCURSAL", suc)
                ' If the batch returns no row, CodTicketBal stays 0 and the lines are written with
                ' ticket 0.
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    CodTicketBal = dr.Item("CODIGO")
                    ' The reader has to be closed before the loop below runs ExecuteNonQuery on
                    ' the same connection.
                    dr.Close()
                End If

                Dim i As Integer
                ' LINEABALANZA is the highest value in the whole table plus one, not a number per
                ' ticket. Because each insert runs inside the transaction, the next row sees it.
                ' With a max of 500, three rows get 501, 502 and 503. ESTADO 0 marks the line as
                ' pending, and DsRecorrerBalanza filters on that.
                For i = 0 To DtTicket.Rows.Count - 1
                    sql = " DECLARE @CODIGO AS NUMERIC(18) " &
                    " SET @CODIGO = ISNULL((SELECT ISNULL(MAX(LINEABALANZA), 0) + 1 FROM VENTASBALANZA),0) " &
                    " INSERT INTO VENTASBALANZA (CODTICKET, LINEABALANZA, NUMTICKET, CODVENDEDOR, CODIGOPRODUCTO, PESOTOTAL, " &
                    " PRECIO, IMPORTE, FECHA, HORA, ESTADO, CODUSUARIO, CODEMPRESA, CODSUCURSALPERTENECE, FECGRA) " &
                    " VALUES (" & CodTicketBal & ", @CODIGO, @NUMTICKET, @CODVENDEDOR, @CODIGOPRODUCTO, @PESOTOTAL, @PRECIO, @IMPORTE, @FECHA, @HORA, 0 , " & UsuCodigo & ", " & codempresa & ", @SUCURSAL, GETDATE())"

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@NUMTICKET", DtTicket.Rows(i).Item("ticket"))
                    cmd.Parameters.AddWithValue("@CODVENDEDOR", DtTicket.Rows(i).Item("vendedor"))
                    cmd.Parameters.AddWithValue("@CODIGOPRODUCTO", DtTicket.Rows(i).Item("CodigoOriginal"))
                    cmd.Parameters.AddWithValue("@PESOTOTAL", DtTicket.Rows(i).Item("Cantidad"))
                    cmd.Parameters.AddWithValue("@PRECIO", DtTicket.Rows(i).Item("Precio"))
                    cmd.Parameters.AddWithValue("@IMPORTE", DtTicket.Rows(i).Item("Importe"))
                    cmd.Parameters.AddWithValue("@FECHA", DtTicket.Rows(i).Item("Fecha"))
                    cmd.Parameters.AddWithValue("@HORA", DtTicket.Rows(i).Item("Hora"))
                    cmd.Parameters.AddWithValue("@SUCURSAL", DtTicket.Rows(i).Item("SucPertenece"))
                    cmd.ExecuteNonQuery()
                Next

                Dim NombreSucursal As String = funcion.Descripcion_Tabla("RTRIM(LTRIM(NUMSUCURSAL)) + ' ' + LTRIM(RTRIM(DESSUCURSAL))", "SUCURSAL", "CODSUCURSAL", suc, codempresa)

                myTrans.Commit()

                InsertarDeBalanza = 1
            Catch ex As Exception
                ' A SqlException from the rollback while the transaction still has a connection
                ' returns 0 at once. Otherwise the function falls through, and the result is still
                ' 0.
                Try
                    myTrans.Rollback("insertarBalanza")
                Catch ex2 As SqlException
                    If myTrans.Connection IsNot Nothing Then
                        InsertarDeBalanza = 0
                        Return InsertarDeBalanza
                    End If
                End Try
            End Try
        Catch ex As Exception
            InsertarDeBalanza = 0
        Finally
            ' This runs on success and failure alike, so the shared command carries no stale
            ' parameters and the connection is closed.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function


    ''' <summary>
    ''' Fills and returns the shared dtDetalle, so a caller still holding an earlier result sees it
    ''' replaced. It finds the pending lines of one ticket by date, time and number, and joins each
    ''' to PRODUCTOS on the original product code. PRECIOBRUTO is the sale price for client type 2
    ''' at branch sucPrecio times the coefficient of the product's IVA. PRECIONETO is that price
    ''' without the coefficient.
    ''' </summary>
    Public Function DsRecorrerBalanza(ByVal nroTicket As String, ByVal fecha As String, ByVal hora As String, ByVal codempresa As Long, ByVal sucPrecio As Long) As DataTable
        ser.Abrir(sqlc)

        dtDetalle.Rows.Clear()

        sql = " SELECT VB.CODTICKET, P.CODPRODUCTO, P.CODIGOBARRA, P.DESPRODUCTO,  VB.PESOTOTAL, VB.IMPORTE ," &
                " (SELECT PR.PRECIOVENTA * I.COHEFICIENTE FROM PRECIO PR , IVA I " &
                " WHERE(PR.CODPRODUCTO = P.CODPRODUCTO And P.CODIVA = I.CODIVA) " &
                " AND PR.CODTIPOCLIENTE = 2 AND PR.CODSUCURSAL = " & sucPrecio & ") AS PRECIOBRUTO, " &
                " (SELECT PRECIOVENTA  FROM PRECIO PR WHERE PR.CODPRODUCTO = P.CODPRODUCTO AND PR.CODTIPOCLIENTE = 2 AND PR.CODSUCURSAL = " & sucPrecio & ") AS PRECIONETO, P.ULTIMOCOSTO,  " &
                " P.CODMONEDA, P.CODIVA, VB.CODSUCURSALPERTENECE  " &
                " FROM VENTASBALANZA VB " &
                " INNER JOIN PRODUCTOS P ON P.CODIGOORIGINAL = VB.CODIGOPRODUCTO " &
                " WHERE VB.FECHA = @FECHA " &
                " AND CONVERT(VARCHAR(5),VB.HORA,108) = @HORA " &
                " AND VB.NUMTICKET = @NUMTICKET " &
                " AND VB.ESTADO = 0 AND VB.CODEMPRESA = " & codempresa

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@HORA", hora)
            cmd.Parameters.AddWithValue("@NUMTICKET", nroTicket)
            da = New SqlDataAdapter(cmd)
            ' Any exception is swallowed, so a failed query returns the table empty or partly
            ' filled.
            da.Fill(dtDetalle)
        Catch ex As Exception
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function


    Public Function calcularCantLinea(ByVal detVentas As DataTable, ByVal EstadoDetalle As Integer, ByVal linea As Integer, ByVal codProducto As Long) As Decimal
        Dim i As Integer
        Dim cantLinea As Decimal = 0

        For i = 1 To detVentas.Rows.Count
            If EstadoDetalle = 2 And i <> linea Then
                If detVentas.Rows(i - 1).Item("CodProducto") = codProducto Then
                    cantLinea = cantLinea + detVentas.Rows(i - 1).Item("Cantidad")
                End If
            ElseIf EstadoDetalle = 0 Then
                If detVentas.Rows(i - 1).Item("CodProducto") = codProducto Then
                    cantLinea = cantLinea + detVentas.Rows(i - 1).Item("Cantidad")
                End If
            End If
        Next
        Return cantLinea
    End Function


    ''' <summary>
    ''' True only when the product's ACTUALIZARSTOCK is 1 and its family is not the one stored under
    ''' number "71". Any other nombreClase returns False.
    ''' </summary>
    Public Function condicionControlStock(ByVal codProducto As Long, ByVal codSucursal As Long, ByVal empCodigo As Long, ByVal nombreClase As String) As Boolean

        condicionControlStock = False
        Dim numsucursal As String = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, empCodigo)
        Dim codfamProducto As Long = funcion.Descripcion_Tabla("CODFAMILIA", "PRODUCTOS", "CODPRODUCTO", codProducto, empCodigo)
        Dim codigoFamiliaAsistenciaTecnica As Long = funcion.Descripcion_Tabla("CODFAMILIA", "FAMILIA", "NUMFAMILIA", "71", empCodigo)

        Dim codsucurPertProveedor As String
        codsucurPertProveedor = funcion.Descripcion_Tabla("CODSUCURSALPERTENECE", "SUCURSAL", "CODSUCURSAL", codSucursal, empCodigo)
        Dim codsucurProveedor As String
        codsucurProveedor = funcion.Descripcion_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "6", empCodigo)

        Select Case nombreClase
            Case "VentasMinoristas"
                ' And binds tighter than Or, so the two branch comparisons cancel out. The test
                ' reduces to the product's family differing from the family looked up.
                If codsucurPertProveedor <> codsucurProveedor And codfamProducto <> codigoFamiliaAsistenciaTecnica Or codsucurPertProveedor = codsucurProveedor And codfamProducto <> codigoFamiliaAsistenciaTecnica Then
                    If funcion.Descripcion_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", codProducto, empCodigo) = 1 Then
                        condicionControlStock = True
                    End If
                End If
            Case "VentasMinoristasCaja"
                ' The Caja variant also rejects the branch whose number is "11021".
                Dim codsucur30Norte As Long = funcion.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "11021", empCodigo)
                If (codsucurPertProveedor <> codsucurProveedor And codfamProducto <> codigoFamiliaAsistenciaTecnica Or codsucurPertProveedor = codsucurProveedor And codfamProducto <> codigoFamiliaAsistenciaTecnica) And codSucursal <> codsucur30Norte Then
                    If funcion.Descripcion_Tabla("ACTUALIZARSTOCK", "PRODUCTOS", "CODPRODUCTO", codProducto, empCodigo) = 1 Then
                        condicionControlStock = True
                    End If
                End If
        End Select
    End Function
    Public Function verificarExistencia(ByVal codProducto As Long, ByVal codSusursal As Long, ByVal cantidadVenta As Decimal, ByVal cantidadLinea As Decimal, ByVal STOCKNEGATIVO As Long, ByVal EmpCodigo As Long, ByVal nombreClase As String) As Decimal
        Dim resExiste As Decimal
        Dim numerosucursalDepOrigen As String = funcion.Descripcion_Tabla("NUMSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSusursal, EmpCodigo)

        resExiste = ProductoSucursal(codProducto, codSusursal)
        verificarExistencia = resExiste
        If resExiste = 0 And STOCKNEGATIVO = 0 Then
            verificarExistencia = 0
        End If
        If (cantidadVenta + cantidadLinea) > resExiste And STOCKNEGATIVO = 0 Then
            verificarExistencia = -Math.Round(resExiste, 2)
        End If

    End Function

    ''' <summary>
    ''' The last two characters of the total's string form give the adjustment, which is stored in
    ''' SEDECO on the last row. The adjustment divided by Cantidad is then added to the gross price
    ''' to get the net price. Example: a total of 12345 takes "45" and gives -45. A gross price of
    ''' 1000 and a quantity of 3 then give a net price of 985. The return value is the index of the
    ''' changed row, or 0 when nothing changed. A single-row table also returns 0.
    ''' </summary>
    Public Function AgregarDescuentoSedeco(ByVal totalFactura As Decimal, ByRef detalles As DataTable, ByVal nombreClase As String, ByVal EmpCodigo As Long) As Integer
        Try
            Dim ImporteFac As String = totalFactura, decena, DescuentoSedeco As String, precioVentaBruto, Cantidad As String, precioVentaNeto, Iva As Decimal

            ' A total shorter than two characters makes Substring throw, and the catch returns 0.
            Dim inicio As Integer = ImporteFac.Length - 2
            decena = ImporteFac.Substring(inicio)
            DescuentoSedeco = CalcularDescuentoSedeco(decena).ToString

            ' Rows.Count is used as a Boolean, so an empty table skips the adjustment.
            If CInt(DescuentoSedeco) <> 0 And detalles.Rows.Count Then
                Dim UltimoDetalle As Integer = detalles.Rows.Count - 1

                detalles.Rows(UltimoDetalle)("SEDECO") = DescuentoSedeco

                precioVentaBruto = detalles.Rows(UltimoDetalle)("precioventabruto")
                Cantidad = detalles.Rows(UltimoDetalle)("Cantidad")
                precioVentaNeto = CDec(precioVentaBruto) + (CDec(DescuentoSedeco) / CDec(Cantidad))
                detalles.Rows(UltimoDetalle)("precioVentaNeto") = precioVentaNeto

                Iva = calcularIVASedeco(detalles.Rows(UltimoDetalle)("PorIva"), detalles.Rows(UltimoDetalle)("Cantidad"), precioVentaNeto)
                detalles.Rows(UltimoDetalle)("Iva") = Iva

                AgregarDescuentoSedeco = UltimoDetalle
                Exit Function
            End If
            AgregarDescuentoSedeco = 0
        Catch ex As Exception
            AgregarDescuentoSedeco = 0
        End Try
    End Function

    ''' <summary>
    ''' Always 0 or negative. 80 gives 50 - 80 = -30, 45 gives -45, and exactly 50 gives 0.
    ''' </summary>
    Public Function CalcularDescuentoSedeco(ByVal decena As Integer) As Integer
        If decena > 50 Then
            Return (50 - decena)
        ElseIf decena < 50 Then
            Return -(decena)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Treats the price as including IVA and returns the tax part of quantity times price. Example:
    ''' 2 × 550 at 10% gives 1100 / 1.1 × 0.1 = 100.
    ''' </summary>
    Public Function calcularIVASedeco(ByVal porIva As Decimal, ByVal cantidad As Decimal, ByVal precioVentaNeto As Decimal) As Decimal
        Dim iva As Decimal
        Dim porIvastr As String
        porIvastr = porIva
        porIvastr = porIvastr.Replace(".", "")
        porIvastr = porIvastr.Replace(",", ".")
        iva = 1 + porIva / 100
        Return ((cantidad * precioVentaNeto) / (iva)) * (porIva / 100)
    End Function

    ''' <summary>
    ''' Undoes AgregarDescuentoSedeco on row nrolinea. It sets SEDECO to 0 and rebuilds the net
    ''' price as gross minus the line's porDesc percentage, rounded to canDecimales. It then
    ''' recomputes Iva. Example: gross 1000 with 5% gives 950. An empty table returns 0, and so does
    ''' an index out of range, through the catch.
    ''' </summary>
    Public Function revertirDescuentoSedeco(ByVal nrolinea As Integer, ByVal canDecimales As Integer, ByRef detalles As DataTable, ByVal nombreClase As String, ByVal EmpCodigo As Long) As Integer
        Try
            Dim precioVentaBruto As String
            Dim linea As Integer
            Dim precioVentaNeto, Iva As Decimal
            If detalles.Rows.Count Then
                linea = nrolinea
                detalles.Rows(linea)("SEDECO") = 0
                precioVentaBruto = detalles.Rows(linea)("precioventabruto")
                Dim porDescLinea As Decimal
                porDescLinea = detalles.Rows(linea)("porDesc")
                Dim MontoPorcLinea As Decimal
                MontoPorcLinea = CDbl(precioVentaBruto) * Convert.ToDouble(porDescLinea) / 100
                precioVentaNeto = CDbl(precioVentaBruto) - Convert.ToDouble(MontoPorcLinea)
                precioVentaNeto = Math.Round(precioVentaNeto, canDecimales)
                detalles.Rows(linea)("precioVentaNeto") = precioVentaNeto
                Iva = calcularIVASedeco(detalles.Rows(linea)("PorIva"), detalles.Rows(linea)("Cantidad"), precioVentaNeto)
                detalles.Rows(linea)("Iva") = Iva
            Else
                linea = Nothing
            End If
            revertirDescuentoSedeco = linea
        Catch ex As Exception
            revertirDescuentoSedeco = 0
        End Try
    End Function

    ''' <summary>
    ''' True only when the taxpayer number stored for company 1 equals the fixed literal below.
    ''' </summary>
    Public Function EsMolinos() As Boolean
        Dim ruc As String
        ruc = funcion.Descripcion_Tabla("RUCCONTRIBUYENTE", "EMPRESA", "CODEMPRESA", 1, 1)
        If ruc = "80005366-4" Then
            EsMolinos = True
        Else
            EsMolinos = False
        End If

    End Function

    ''' <summary>
    ''' TIPOMOVIMIENTO maps a movement type to the key column name, which guardarCDC splices into
    ''' its dynamic SQL.
    ''' </summary>
    Public Function campoCodmov(ByVal codtipomov As Short) As String
        campoCodmov = funcion.ExecuteScalar("SELECT DESCODIGO FROM TIPOMOVIMIENTO WHERE CODTIPOMOV = " & codtipomov)
    End Function
    ''' <summary>
    ''' Gives the table name for the movement type, used the same way as campoCodmov.
    ''' </summary>
    Public Function tablamov(ByVal codtipomov As Short) As String
        tablamov = funcion.ExecuteScalar("SELECT DESTABLA FROM TIPOMOVIMIENTO WHERE CODTIPOMOV = " & codtipomov)
    End Function
    ''' <summary>
    ''' Reads the signed XML of the movement row and extracts the CDC. It writes the CDC and then
    ''' reads it back. A value that is not numeric, or is "0", opens the error dialog.
    ''' </summary>
    Public Sub guardarCDC(ByVal codigo As Long, ByVal codEmpresa As Short, ByVal direccion As String, ByVal codtipomov As Short)
        Dim tablamov As String = Me.tablamov(codtipomov)
        Dim campoCodmov As String = Me.campoCodmov(codtipomov)
        Dim cdc As String = ExtraerCDC(funcion.Descripcion_Tabla("XML_FIRMADO", tablamov, campoCodmov, codigo, codEmpresa))
        ' The CDC is spliced in directly because ExtraerCDC already returns either a quoted SQL
        ' literal or the word NULL.
        funcion.ExecuteScalar("UPDATE " & tablamov & "  SET CDC = " & cdc & " WHERE " & campoCodmov & " = " & codigo)
        cdc = funcion.Descripcion_Tabla("CDC", tablamov, campoCodmov, codigo, codEmpresa)
        If Not IsNumeric(cdc) Then
            ErrorDocumentoElectronico(codigo, codEmpresa, direccion, codtipomov)

        ElseIf cdc = "0" Then
            ErrorDocumentoElectronico(codigo, codEmpresa, direccion, codtipomov)
        End If
    End Sub

    ''' <summary>
    ''' Does the same as guardarCDC with a CDC supplied by the caller in literal form, which
    ''' ValorCDC turns into a parameter value. Update errors are swallowed, but the read-back check
    ''' still decides whether the error dialog appears.
    ''' </summary>
    Public Sub guardarCDCInsitu(ByVal codigo As Long, ByVal codEmpresa As Short, ByVal direccion As String, ByVal codtipomov As Short, ByVal cdc1 As String)
        Dim tablamov As String = Me.tablamov(codtipomov)
        Dim campoCodmov As String = Me.campoCodmov(codtipomov)

        Try
            ser.Abrir(sqlc)
            cmd.Connection = sqlc
            cmd.CommandText = "UPDATE " & tablamov & "  SET CDC = @CDC WHERE " & campoCodmov & " = " & codigo
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CDC", ValorCDC(cdc1))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Dim cdc As String = funcion.Descripcion_Tabla("CDC", tablamov, campoCodmov, codigo, codEmpresa)

        If Not IsNumeric(cdc) Then
            ErrorDocumentoElectronico(codigo, codEmpresa, direccion, codtipomov)

        ElseIf cdc = "0" Then
            ErrorDocumentoElectronico(codigo, codEmpresa, direccion, codtipomov)
        End If
    End Sub

    ''' <summary>
    ''' Reverses ExtraerCDC's literal form. Nothing or "NULL" in any case becomes DBNull. 'ab''c'
    ''' becomes ab'c, and any other text is passed through trimmed.
    ''' </summary>
    Private Function ValorCDC(ByVal literal As String) As Object
        If literal Is Nothing Then Return DBNull.Value
        Dim texto As String = literal.Trim()
        If texto.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            Return texto.Substring(1, texto.Length - 2).Replace("''", "'")
        End If
        Return texto
    End Function

    ''' <summary>
    ''' Base64-decodes the signed document after stripping quotes, then parses it as UTF-8. It
    ''' returns the Id attribute of the DE child of the root rDE as a quoted literal with its quotes
    ''' doubled. If no DE is found, or on any error, it returns "NULL", and an error is also shown
    ''' in a message box.
    ''' </summary>
    Public Function ExtraerCDC(ByVal XmlFirmado As String) As String
        Console.WriteLine(XmlFirmado)
        Try
            Dim base64EncodedBytes As Byte() = Convert.FromBase64String(XmlFirmado.Trim.Replace("'", ""))
            Dim xml As String = Encoding.UTF8.GetString(base64EncodedBytes)
            Dim doc = New XmlDocument
            ' With no resolver, the parser does not fetch external resources referenced by the
            ' document.
            doc.XmlResolver = Nothing
            doc.LoadXml(xml)
            ' A document without rDE makes doc("rDE") Nothing, so the loop throws, and that case
            ' ends in the catch.
            For Each nodo As XmlNode In doc("rDE")
                If nodo.Name = "DE" Then
                    Return "'" & nodo.Attributes.GetNamedItem("Id").Value.Replace("'", "''") & "'"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return "NULL"
    End Function

    ''' <summary>
    ''' Shows the description logged for this movement with Retry and Cancel. Only Retry calls
    ''' EnviarComprobanteElectronico again.
    ''' </summary>
    Private Sub ErrorDocumentoElectronico(ByVal codigo As Long, ByVal codEmpresa As Short, ByVal direccion As String, ByVal codtipomov As Short)
        Dim descripcionError As String = funcion.Descripcion_Tabla("DESCRIPCION", "LOG_FAC_ELECTRONICA", "CODIGO = " & codigo & " AND CODTIPOMOV = " & codtipomov & " ----", codigo, codEmpresa)
        Dim Result = MsgBox(descripcionError, MsgBoxStyle.RetryCancel, "Ha ocurrido un error al enviar la factura electrónica")
        If Result = MsgBoxResult.Retry Then
            EnviarComprobanteElectronico(codigo, direccion, codEmpresa, codtipomov)
        End If

    End Sub

    ''' <summary>
    ''' Returns XML_DATA as text, or "0" if the lookup throws.
    ''' </summary>
    Public Function TraerXMLmovimiento(ByVal codtipomov As Short, ByVal codigo As Long) As String
        Try
            TraerXMLmovimiento = funcion.Descripcion_Tabla("CAST(XML_DATA AS VARCHAR(MAX))", tablamov(codtipomov), campoCodmov(codtipomov) & " = " & codigo & "----", "", 1)
        Catch ex As Exception
            TraerXMLmovimiento = "0"
        End Try
    End Function

    Public Sub EnviarComprobanteElectronico(ByVal codigo As Long, ByVal direccion As String, ByVal codEmpresa As Short, ByVal codtipomov As Short)
    End Sub
    ''' <summary>
    ''' Clears and refills the shared dtVentasEstado. CODMOTIVO falls back to 0, and FECHAVENTA uses
    ''' style 103 (dd/mm/yyyy) with an empty string for null. A query error is swallowed and leaves
    ''' the table empty.
    ''' </summary>
    Public Function DtVentas(ByVal codventa As Long) As DataTable

        ser.Abrir(sqlc)

        dtVentasEstado.Rows.Clear()

        sql = "SELECT 
 NUMVENTA, CDC, FECGRA, ESTADO, ISNULL(CODMOTIVO,0) AS CODMOTIVO, ISNULL(CONVERT(VARCHAR(10),FECHAVENTA,103),'') AS FECHAVENTA FROM VENTAS
 WHERE CODVENTA = " & codventa & ""


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtVentasEstado)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtVentasEstado
    End Function


    Public Function RegenerarXML(ByVal codigo As Long, ByVal codempresa As Long, ByVal comprobante As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "RegenerarXMLVentas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            ' Each listed document type runs its own XML-saving procedure inside a transaction.
            ' True is returned only after the commit; a type with no procedure runs nothing and
            ' returns False.
            sql = ""
            Select Case comprobante
                Case 1
                    sql = " EXEC dbo.SP_FACTURA_GUARDA_XML " & codigo & " "
                Case 2

                Case 3

                Case 4
                    sql = " EXEC dbo.SP_AUTOFACTURA_GUARDA_XML " & codigo & " "
                Case 5
                    sql = " EXEC dbo.SP_NOTACREDITO_GUARDA_XML " & codigo & " "
                Case 6

                Case 7
                    sql = " EXEC dbo.SP_TRANSFERENCIA_GUARDA_XML " & codigo & " "
            End Select

            ' For types 2, 3 and 6, or any value outside 1 to 7, sql stays empty. ExecuteNonQuery
            ' then throws on the empty command text, and the catch returns False.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()

            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("RegenerarXMLVentas")
            Catch ex2 As SqlException
                ' A SqlException from the rollback returns False here when the connection is still
                ' attached. Every other path reaches the False below.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs even after the Return statements above, so the connection is always handed back
            ' to ser.
            ser.Cerrar(sqlc)
        End Try
    End Function


End Class
