Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms

Imports System.Drawing
Imports Org.BouncyCastle.Security
Imports System.Drawing.Imaging

''' <summary>
''' Manages receipt PDFs for digital signing. The constructor prepares a working folder next to the
''' assembly. CrearPDF exports a report into that folder and derives the signed file's name.
''' FirmarPDF loads the collector's PKCS#12 certificate and password from the CERTIFICADO table and
''' signs the receipt. Shared helpers store and read certificates in that table and encrypt text
''' with AES. DBconecction and codEmpresa must be set before FirmarPDF runs.
''' </summary>
Public Class ProcesosArchivos
    ''' <summary>
    ''' Used by the constructor to resolve the base folder.
    ''' </summary>
    Private sistema As New Sistema
    ''' <summary>
    ''' Direccion is the base folder and Directorio the subfolder name. Together they form the
    ''' working folder "Direccion\Directorio" used by CrearDirectorio and CrearPDF.
    ''' </summary>
    Public Direccion, Directorio, Ubicacion As String
    Public Motivo As String
    Public NombreSello As String
    ''' <summary>
    ''' CrearPDF sets these and FirmarPDF reads them. CrearPDF must run first, or the signer
    ''' receives Nothing as both paths.
    ''' </summary>
    Private ReciboSinFirma, ReciboFirmado As String
    Public CertContraseña, CertAlias, CertName As String

    ''' <summary>
    ''' Used for every certificate query in FirmarPDF. Several helpers close it when they finish, so
    ''' callers must not assume it stays open afterwards.
    ''' </summary>
    Public DBconecction As SqlConnection
    ''' <summary>
    ''' Kept as text and converted with CInt at each use, so a non-numeric value makes FirmarPDF
    ''' throw.
    ''' </summary>
    Public codEmpresa As String


    Public Enum FirmarPagina
        Primera
        Todas
        Ultima
    End Enum

    ''' <summary>
    ''' Each new instance either creates the working folder or empties it of PDFs, so leftover
    ''' receipts from earlier runs are removed.
    ''' </summary>
    Public Sub New()
        Ubicacion = "Asuncion"
        Try
            ' AppPath uses GetCallingAssembly, so from here it resolves to the folder of the
            ' assembly holding this class.
            Direccion = sistema.AppPath()
            Directorio = "RecibosFirmaDigital"
            CrearDirectorio()
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' On the first run this creates the folder and prompts the user to check the certificate. On
    ''' later runs it deletes the existing .pdf files instead. Errors go to the console and a
    ''' message box and are not rethrown, so the constructor always completes.
    ''' </summary>
    Public Sub CrearDirectorio()
        Try
            ' Verificar si el directorio existe
            If Not Directory.Exists(Direccion & "\" & Directorio) Then
                Directory.CreateDirectory(Direccion & "\" & Directorio)
                MsgBox("Directorio creado exitosamente. Favor verifique si el certificado ha sido agregado al programa")
            Else

                Dim carpeta As New DirectoryInfo(Direccion & "\" & Directorio)
                For Each archivo As FileInfo In carpeta.GetFiles().Where(Function(f) f.Extension = ".pdf")
                    ' A locked or in-use file is skipped, so one open PDF does not stop cleanup of
                    ' the rest.
                    Try
                        archivo.Delete()
                    Catch ex As Exception
                        ' El archivo está bloqueado o en uso, ignorar y continuar con el siguiente archivo
                    End Try
                Next
                Console.WriteLine("El directorio ya existe.")
            End If
        Catch ex As Exception
            Console.WriteLine("Error al crear el directorio: " & ex.Message)
            MsgBox("Error al crear el directorio: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Export failures are only written to the console. If ExportToDisk throws, ReciboSinFirma
    ''' already holds the new path but ReciboFirmado keeps its previous value.
    ''' </summary>
    Public Sub CrearPDF(reporte As CrystalDecisions.CrystalReports.Engine.ReportDocument, recibo As String)
        Try

            ' recibo should be a bare file name with extension. If it is a rooted path,
            ' Path.Combine returns it unchanged and the PDF lands outside the working folder.
            ReciboSinFirma = System.IO.Path.Combine(Direccion & "\" & Directorio, recibo)
            reporte.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, ReciboSinFirma)
            ' Drops the last four characters, assumed to be ".pdf". For example, "...\R001.pdf"
            ' becomes "...\R001_Firmado.pdf". A name without an extension, such as "...\R001",
            ' loses its own last four characters and becomes "...\_Firmado.pdf".
            ReciboFirmado = (ReciboSinFirma.Substring(0, ReciboSinFirma.Length - 4)) & "_Firmado.pdf"

            Console.WriteLine("Informe exportado exitosamente en: " & ReciboSinFirma)
        Catch ex As Exception
            Console.WriteLine("Error al exportar el informe: " & ex.Message)
        End Try
    End Sub

    Public Sub CrearPdfFirmado(reporte As CrystalDecisions.CrystalReports.Engine.ReportDocument, DireccionEntrega As String)
    End Sub
    ''' <summary>
    ''' Reads the certificate bytes and password for the collector and company, builds the PDF
    ''' signer, and refreshes the stored visual signature image. It then signs according to the
    ''' requested page mode.
    ''' </summary>
    Public Sub FirmarPDF(mfpTmp As FirmarPagina, codcobrador As Integer)
        Try
            Dim cpdf As CPDFFirmar

            ' GetCertFromDB calls ExecuteReader directly, so DBconecction must already be open
            ' here. It throws when the collector has no row or a null certificate.
            Dim memoryStream As New IO.MemoryStream(GetCertFromDB(DBconecction, codcobrador, CInt(codEmpresa)))
            ' GetPassFromDB returns the PASSCER column as stored and closes the connection
            ' afterwards. If no row matches, it shows the error and returns Nothing, and the next
            ' step then fails.
            Dim certPassword As String = GetPassFromDB(DBconecction, codcobrador, CInt(codEmpresa))

            cpdf = New CPDFFirmar(memoryStream, certPassword)
            GenerarFirmaVisualYGuardar(DBconecction, codcobrador, CInt(codEmpresa), memoryStream, certPassword)

            Select Case mfpTmp
                Case FirmarPagina.Primera

                Case FirmarPagina.Todas
                    ' Signs the file from the last CrearPDF call into the derived "_Firmado" path.
                    cpdf.Todo(ReciboSinFirma, ReciboFirmado, codcobrador, CInt(codEmpresa), DBconecction)
                Case FirmarPagina.Ultima

            End Select
        Catch ex As Exception
            ' A bare Throw rethrows the exception and keeps its original stack trace.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Draws a 450x235 PNG stamp showing the certificate alias and the current time. It stores the
    ''' image in FIRMAIMG on the collector's CERTIFICADO row.
    ''' </summary>
    Public Sub GenerarFirmaVisualYGuardar(cnn As SqlConnection, codUsuario As Integer, codEmpresa As Integer, certStream As IO.Stream, certPassword As String)
        Try
            Dim storeCert As New Org.BouncyCastle.Pkcs.Pkcs12Store(certStream, certPassword.ToCharArray())

            ' Obtener el alias de la clave privada
            Dim [alias] As String = storeCert.Aliases.Cast(Of String)().
                    FirstOrDefault(Function(a) storeCert.IsKeyEntry(a))

            ' Uses the first alias that holds a private key. With none, it stops before drawing or
            ' writing anything.
            If [alias] Is Nothing Then Throw New Exception("No se encontró una clave privada válida en el certificado.")

            Dim certEntry = storeCert.GetCertificate([alias])
            Dim cert = certEntry.Certificate
            ' The printed name is the PKCS#12 alias, not a field read from the certificate.
            Dim certSubject As String = [alias] ' Sujeto del certificado
            ' Local time, day first, with a 24-hour clock.
            Dim signDate As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")

            ' Dibujar toda la información en una sola imagen
            Dim firmaVisualImage As New Bitmap(450, 235) ' Tamaño general aumentado
            Using graphics As Graphics = Graphics.FromImage(firmaVisualImage)
                graphics.Clear(Color.White) ' Fondo blanco

                ' Configurar fuentes
                Dim titleFont As New Font("Arial", 18, FontStyle.Bold) ' Título, más grande
                Dim detailFont As New Font("Arial", 16, FontStyle.Regular) ' Detalles, más grande

                ' Configurar márgenes y espacio entre líneas
                Dim currentY As Integer = 30 ' Posición vertical inicial
                Dim lineSpacing As Integer = 30 ' Espaciado entre líneas de texto
                Dim x As Integer = 20 ' Posición horizontal del texto

                ' Dibujar el contenido con ajustes
                graphics.DrawString("Firmado digitalmente por:", titleFont, Brushes.Black, x, currentY)
                ' The layout runs down the image: title at y=30, alias at 70, "Fecha:" at 120 and
                ' the date at 155. This leaves room above the border drawn 5 pixels inside the
                ' 235-pixel height.
                currentY += 40 ' Aumentar espacio entre título y siguiente línea
                graphics.DrawString(certSubject, detailFont, Brushes.Black, x, currentY)
                currentY += 50

                graphics.DrawString("Fecha:", titleFont, Brushes.Black, x, currentY)
                currentY += 35
                graphics.DrawString(signDate, detailFont, Brushes.Black, x, currentY)

                ' Dibujar borde
                graphics.DrawRectangle(Pens.Black, 5, 5, firmaVisualImage.Width - 10, firmaVisualImage.Height - 10)
            End Using

            ' Convertir la imagen a bytes
            Dim firmaVisualBytes As Byte()
            Dim memStream As New MemoryStream()
            ' Stored as PNG so the bytes carry their own image format.
            firmaVisualImage.Save(memStream, ImageFormat.Png)
            firmaVisualBytes = memStream.ToArray()

            ' Guardar la imagen en la base de datos
            Using cmdUpdateImage As New SqlCommand("
            UPDATE CERTIFICADO
            SET FIRMAIMG = @FIRMAIMG, FECGRA = GETDATE()
            WHERE CODEMPRESA = @CODEMPRESA AND CODCOBRADOR = @CODCOBRADOR", cnn)

                ' This only updates an existing row. If the company and collector pair has no row,
                ' zero rows change and no error is raised.
                cmdUpdateImage.Parameters.AddWithValue("@FIRMAIMG", firmaVisualBytes)
                cmdUpdateImage.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                cmdUpdateImage.Parameters.AddWithValue("@CODCOBRADOR", codUsuario)

                ' Opens the connection only if needed and closes it after the update, so the
                ' caller gets it back closed.
                If cnn.State <> ConnectionState.Open Then cnn.Open()
                cmdUpdateImage.ExecuteNonQuery()
                cnn.Close()
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a certificate file and enter a password through InputBoxMT. After
    ''' confirmation, it inserts or updates the CERTIFICADO row for the collector and company. The
    ''' file bytes, the AES-encrypted entered password and PASSCER (as received) are saved together.
    ''' </summary>
    Public Shared Sub GuardarCertificado(cnn As SqlConnection, codUsuario As Integer, codEmpresa As Integer, PASSCER As String)
        Dim openFileDialog As New OpenFileDialog()
        ' The first filter entry matches only *.pfx, so .p12 files appear under the second entry.
        openFileDialog.Filter = "Archivos P12 (*.p12)|*.pfx|Todos los archivos (*.*)|*.*"
        openFileDialog.RestoreDirectory = True

        If openFileDialog.ShowDialog() = DialogResult.OK Then
            ' Capturar la contraseña y el archivo del certificado
            Dim frm As New InputBoxMT("Por favor, ingrese la contraseña:", "Ingresar Contraseña", True)
            frm.ShowDialog()
            Dim certBytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)

            ' Confirmar antes de guardar
            If MessageBox.Show("Desea guardar el Certificado en la base?", "IMPORTANTE", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' Only the entered password is encrypted. PASSCER is stored as given, and that
                ' column is what GetPassFromDB reads back for signing.
                Dim encryptedPass As String = Encrypt(frm.UserInput)

                ' Crear un nuevo cmd para esta consulta
                Using cmd As SqlCommand = cnn.CreateCommand()
                    Dim tran As SqlTransaction = Nothing
                    ' BeginTransaction needs cnn to be open already. If it is not, the Catch
                    ' reports the error, tran stays Nothing and no rollback is attempted.
                    Try
                        ' Iniciar la transacción antes de usar el cmd
                        tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GuardarCertificado")

                        cmd.Connection = cnn
                        cmd.Transaction = tran

                        ' Verificar si el usuario ya tiene un certificado en esta empresa
                        cmd.CommandText = "SELECT CODCERTIFICADO FROM CERTIFICADO WHERE CODCOBRADOR = @CODCOBRADOR AND CODEMPRESA = @CODEMPRESA"
                        ' Each statement reuses the same command, so its earlier parameters are
                        ' cleared before new ones are added.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@CODCOBRADOR", codUsuario)
                        cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                        Dim certResult = cmd.ExecuteScalar()

                        Dim sqlToExecute As String
                        Dim newCodCertificado As Integer
                        ' An existing row keeps its key and is overwritten in place. Otherwise a
                        ' new key is computed below.
                        If certResult IsNot Nothing AndAlso Not IsDBNull(certResult) Then
                            newCodCertificado = Convert.ToInt32(certResult)
                            sqlToExecute = "UPDATE CERTIFICADO SET CODEMPRESA = @CODEMPRESA, CODCOBRADOR = @CODCOBRADOR, CERTIFICADO = @CERTIFICADO, PASSWORD = @PASSWORD, PASSCER=@PASSCER, FECGRA = GETDATE() WHERE CODCERTIFICADO = @CODCERTIFICADO"
                        Else
                            ' The next key is MAX plus one, starting at 1 when the table is empty.
                            ' For example, if the highest CODCERTIFICADO is 7, the new row gets 8.
                            cmd.CommandText = "SELECT ISNULL(MAX(CODCERTIFICADO), 0) + 1 FROM CERTIFICADO"
                            cmd.Parameters.Clear()
                            newCodCertificado = Convert.ToInt32(cmd.ExecuteScalar())
                            sqlToExecute = "INSERT INTO CERTIFICADO (CODCERTIFICADO, CODEMPRESA, CODCOBRADOR, CERTIFICADO, PASSWORD, PASSCER, FECGRA) VALUES (@CODCERTIFICADO, @CODEMPRESA, @CODCOBRADOR, @CERTIFICADO, @PASSWORD, @PASSCER, GETDATE())"
                        End If

                        cmd.CommandText = sqlToExecute
                        cmd.Parameters.Clear()
                        ' One parameter set serves both the UPDATE and the INSERT, since both use
                        ' all seven names.
                        cmd.Parameters.AddWithValue("@CODCERTIFICADO", newCodCertificado)
                        cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                        cmd.Parameters.AddWithValue("@CODCOBRADOR", codUsuario)
                        cmd.Parameters.AddWithValue("@CERTIFICADO", certBytes)
                        cmd.Parameters.AddWithValue("@PASSWORD", encryptedPass)
                        cmd.Parameters.AddWithValue("@PASSCER", PASSCER)
                        cmd.ExecuteNonQuery()

                        ' Commit de la transacción
                        tran.Commit()

                        MsgBox("Se ha guardado correctamente. CODCERTIFICADO: " & newCodCertificado)

                    Catch ex As Exception
                        ' On any failure this shows the message and stack trace, then rolls back
                        ' the named transaction. The Finally closes cnn whether the save succeeds
                        ' or fails.
                        MessageBox.Show("SQL Error: " & ex.Message)
                        MsgBox("Error: " & ex.Message & vbCrLf & "StackTrace: " & ex.StackTrace)
                        Try
                            tran?.Rollback("GuardarCertificado")
                        Catch rollbackEx As SqlException
                            MsgBox("Error al deshacer la transacción: " & rollbackEx.Message)
                        End Try
                    Finally
                        ' Cerrar conexión cafecito
                        cnn.Close()
                    End Try
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' AES with the provider's default mode and padding, using fixed key and IV bytes taken from
    ''' UTF-8 strings. Those strings must encode to valid AES sizes. The same input always produces
    ''' the same Base64 output, and Decrypt reverses it only with identical key and IV bytes.
    ''' </summary>
    Public Shared Function Encrypt(plainText As String) As String
        Dim encryptedText As String = Nothing
        Dim key() As Byte = System.Text.Encoding.UTF8.GetBytes("PLACEHOLDER_AES_KEY_32_BYTES_000")
        Dim iv() As Byte = System.Text.Encoding.UTF8.GetBytes("PLACEHOLDER_IV16")

        Using aesAlg As New System.Security.Cryptography.AesCryptoServiceProvider()
            aesAlg.Key = key
            aesAlg.IV = iv

            Dim encryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            Using msEncrypt As New IO.MemoryStream()
                Using csEncrypt As New System.Security.Cryptography.CryptoStream(msEncrypt, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                    Using swEncrypt As New IO.StreamWriter(csEncrypt)
                        swEncrypt.Write(plainText)
                    End Using
                End Using
                ' The buffer is read only after the writer and CryptoStream are disposed.
                ' Disposing flushes the final padded block, so reading earlier would lose it.
                encryptedText = Convert.ToBase64String(msEncrypt.ToArray())
            End Using
        End Using

        Return encryptedText
    End Function

    Public Shared Function Decrypt(encryptedText As String) As String
        Dim decryptedText As String = Nothing
        Dim key() As Byte = System.Text.Encoding.UTF8.GetBytes("PLACEHOLDER_AES_KEY_32_BYTES_000")
        Dim iv() As Byte = System.Text.Encoding.UTF8.GetBytes("PLACEHOLDER_IV16")

        Using aesAlg As New System.Security.Cryptography.AesCryptoServiceProvider()
            aesAlg.Key = key
            aesAlg.IV = iv

            Dim decryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            ' Text that is not valid Base64 throws FormatException here, before any decryption.
            Dim cipher() As Byte = Convert.FromBase64String(encryptedText)

            Using msDecrypt As New IO.MemoryStream(cipher)
                Using csDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
                    Using srDecrypt As New IO.StreamReader(csDecrypt)
                        decryptedText = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using

        Return decryptedText
    End Function

    ''' <summary>
    ''' Returns PASSCER for the company and collector from the first matching row. cnn must be open
    ''' on entry and is closed in every case. On any error it shows a message and returns Nothing.
    ''' </summary>
    Public Shared Function GetPassFromDB(cnn As SqlConnection, codcobrador As Integer, codEmpresa As Integer) As String
        Dim reader As SqlDataReader = Nothing
        Using cmd As SqlCommand = cnn.CreateCommand()


            Try
                cmd.Connection = cnn
                Dim Sql As String = " SELECT [passcer] FROM CERTIFICADO WHERE CODEMPRESA = @codEmpresa and codcobrador=@codcobrador"
                cmd.CommandText = Sql
                cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
                cmd.Parameters.AddWithValue("@codcobrador", codcobrador)

                reader = cmd.ExecuteReader()
                ' With no matching row, the Item access below throws. The Catch shows the message
                ' and the function returns Nothing.
                reader.Read()
                ' The query selects "passcer" while this reads "PASSCER"; SqlDataReader falls back
                ' to a case-insensitive name match.
                GetPassFromDB = reader.Item("PASSCER")

            Catch ex As Exception
                ' Manejar cualquier excepción
                MsgBox(ex.Message)
            Finally

                ' Cerrar la conexión una vez que se terminen todas las operaciones
                cnn.Close()
                reader?.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Unlike GetPassFromDB, this leaves the connection open. It reports a missing row and a null
    ''' certificate with different messages.
    ''' </summary>
    Public Shared Function GetCertFromDB(cnn As SqlConnection, codcobrador As Integer, codEmpresa As Integer) As Byte()
        Using cmd = cnn.CreateCommand()
            cmd.CommandText = "SELECT CERTIFICADO FROM CERTIFICADO WHERE CODEMPRESA = @codEmpresa AND CODCOBRADOR = @codcobrador"
            cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa)
            cmd.Parameters.AddWithValue("@codcobrador", codcobrador)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    If Not IsDBNull(reader("CERTIFICADO")) Then
                        Return CType(reader("CERTIFICADO"), Byte())
                    Else
                        Throw New Exception("El cobrador no tiene un certificado asignado.")
                    End If
                Else
                    Throw New Exception("No se encontró el cobrador o no tiene certificado asignado.")
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Runs a command inside a transaction on cnn, which must already be open. On failure it
    ''' reports the error and rolls back, and it always closes cnn at the end.
    ''' </summary>
    Public Sub CrearTabla(cnn As SqlConnection)
        Using cmd As SqlCommand = cnn.CreateCommand()
            Dim tran As SqlTransaction = Nothing

            Try
                ' Iniciar la transacción antes de usar el cmd
                tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GuardarCertificado")

                cmd.Connection = cnn
                cmd.Transaction = tran

                cmd.CommandText = "  "
                cmd.ExecuteNonQuery()


            Catch ex As Exception
                MsgBox(ex.Message)
                Try
                    tran?.Rollback("GuardarCertificado")
                Catch rollbackEx As SqlException
                    ' A rollback error is shown only while the transaction still has a connection.
                    If tran.Connection IsNot Nothing Then
                        MsgBox("Error" & vbCrLf & rollbackEx.Message)
                    End If
                End Try

                MsgBox("Error" & vbCrLf & ex.Message)


            Finally
                ' Cerrar conexión cafecito
                cnn.Close()
            End Try
        End Using
    End Sub
End Class
