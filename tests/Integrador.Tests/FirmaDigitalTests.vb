Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Text.RegularExpressions
Imports FirmaDigital

' Pruebas de FirmaDigital: certificado de prueba Datos\FirmaPrueba.p12 (RSA 2048, autofirmado)
Public Class FirmaDigitalTests
    Private Const Clave As String = "prueba123"
    Private Const AliasCert As String = "cobrador prueba"
    ''' <summary>
    ''' The certificate file sits in the Datos folder beside the test assembly.
    ''' </summary>
    Private ReadOnly certArchivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "FirmaPrueba.p12")

    Private Function Procesos() As ProcesosFirmaTxt
        ' A new instance for each call, so the round trips below also show that one instance can
        ' read what another wrote.
        Return New ProcesosFirmaTxt(certArchivo, Clave, AliasCert)
    End Function

    <Fact>
    Public Sub EncriptarYDesencriptar_DevuelveElTextoOriginal()
        Dim cifrado = Procesos().Encriptar("Recibo Nº 123 - Gs. 150.000")
        Assert.NotEqual("Recibo Nº 123 - Gs. 150.000", cifrado)
        Assert.Equal("Recibo Nº 123 - Gs. 150.000", Procesos().Desencriptar(cifrado))
    End Sub

    <Fact>
    Public Sub FirmaValidar_AceptaLaFirmaYRechazaElTextoAlterado()
        Dim firma = Procesos().Firmar("CDC 01800123456001001000000122024010112345678")
        ' An RSA 2048 signature is 2048 / 8 = 256 bytes.
        Assert.Equal(256, Convert.FromBase64String(firma).Length)
        Assert.True(Procesos().FirmaValidar("CDC 01800123456001001000000122024010112345678", firma))
        ' Only the last digit differs, and validation must fail.
        Assert.False(Procesos().FirmaValidar("CDC 01800123456001001000000122024010112345679", firma))
    End Sub

    <Fact>
    Public Sub MostrarCertificados_ListaElAliasConSuLlavePrivada()
        ' One line per certificate, "Alias -->> [alias], ¿Llave privada? -->> [Si]" and two line
        ' breaks; the file holds exactly one entry.
        Assert.Equal("Alias -->> [" & AliasCert & "], ¿Llave privada? -->> [Si]" & vbCrLf & vbCrLf, Procesos().MostrarCertificados())
    End Sub

    <Fact>
    Public Sub Firmar_ConContraseniaErrada_Falla()
        ' A wrong password must throw; any exception type is accepted.
        Assert.ThrowsAny(Of Exception)(Function() New ProcesosFirmaTxt(certArchivo, "otra", AliasCert).Firmar("texto"))
    End Sub

    <Fact>
    Public Sub EncryptYDecrypt_DevuelvenLaContrasenia()
        ' Shared Encrypt/Decrypt pair, the one that fills and reads CERTIFICADO.PASSWORD in the
        ' database tests.
        Dim cifrado = ProcesosArchivos.Encrypt("contraseña del certificado")
        Assert.NotEqual("contraseña del certificado", cifrado)
        Assert.Equal("contraseña del certificado", ProcesosArchivos.Decrypt(cifrado))
    End Sub

    ' Carpeta de recibos junto a FirmaDigital.dll; creada de antemano, New no muestra su aviso
    Private Function CarpetaRecibos() As String
        ' The folder sits beside FirmaDigital.dll, found from that assembly's location.
        Dim carpeta = Path.Combine(Path.GetDirectoryName(GetType(ProcesosArchivos).Assembly.Location), "RecibosFirmaDigital")
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    <Fact>
    Public Sub New_CreaLaCarpetaDeRecibosYAvisa()
        Dim carpeta = CarpetaRecibos()
        ' Deleted so the constructor has to create it; Dialogos closes the notice it shows.
        Directory.Delete(carpeta, True)
        ' Cierra el aviso "Directorio creado exitosamente..." en cuanto aparece
        Using New Dialogos
            Dim procesos As New ProcesosArchivos()
        End Using

        Assert.True(Directory.Exists(carpeta))
    End Sub

    <Fact>
    Public Sub New_VaciaDePdfLaCarpetaDeRecibos()
        Dim carpeta = CarpetaRecibos()
        ' The constructor must delete the .pdf file and leave the other one.
        File.WriteAllText(Path.Combine(carpeta, "viejo.pdf"), "%PDF-1.4")
        File.WriteAllText(Path.Combine(carpeta, "nota.txt"), "se queda")

        Dim procesos As New ProcesosArchivos()

        ' Directorio holds only the folder name; it is joined to Direccion to build the full path.
        Assert.Equal("RecibosFirmaDigital", procesos.Directorio)
        Assert.False(File.Exists(Path.Combine(carpeta, "viejo.pdf")))
        Assert.True(File.Exists(Path.Combine(carpeta, "nota.txt")))
    End Sub

    <Fact>
    Public Sub CrearPDF_ExportaElReciboALaCarpeta()
        CarpetaRecibos()
        Dim procesos As New ProcesosArchivos()
        ' An empty ReportDocument is exported, then the file is checked for a PDF header and a
        ' trailer ending in LF.
        procesos.CrearPDF(New CrystalDecisions.CrystalReports.Engine.ReportDocument(), "recibo_prueba.pdf")

        Dim pdf = File.ReadAllText(Path.Combine(procesos.Direccion, procesos.Directorio, "recibo_prueba.pdf"))
        Assert.StartsWith("%PDF-", pdf)
        Assert.EndsWith("%%EOF" & vbLf, pdf)
    End Sub

    <Fact>
    Public Sub GenerarFirmaVisualYGuardar_ConContraseniaErrada_Falla()
        CarpetaRecibos()
        Dim procesos As New ProcesosArchivos()
        Assert.ThrowsAny(Of Exception)(Sub() procesos.GenerarFirmaVisualYGuardar(New SqlConnection(), 71, 1, New MemoryStream(File.ReadAllBytes(certArchivo)), "otra"))
    End Sub
End Class

' Trabajos de FirmaDigital contra la tabla CERTIFICADO del sustituto de SQL Server
<Collection("BD")>
Public Class FirmaDigitalBDTests
    Private ReadOnly bd As BaseDeDatos
    Private ReadOnly certArchivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "FirmaPrueba.p12")

    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
    End Sub

    ' Lo que GuardarCertificado deja en CERTIFICADO (su diálogo de archivo no se automatiza aquí)
    Private Sub GuardarCertificadoDePrueba(codCertificado As Integer, codCobrador As Integer)
        ' Writes directly what GuardarCertificado would store: the raw .p12 bytes and the password
        ' through Encrypt, with company 1.
        Using cn As New SqlConnection(bd.Conexion), cmd As New SqlCommand("INSERT INTO CERTIFICADO (CODCERTIFICADO, CODEMPRESA, CODCOBRADOR, CERTIFICADO, PASSWORD, PASSCER, FECGRA) VALUES (@CODCERTIFICADO, 1, @CODCOBRADOR, @CERTIFICADO, @PASSWORD, 'prueba123', GETDATE())", cn)
            cmd.Parameters.AddWithValue("@CODCERTIFICADO", codCertificado)
            cmd.Parameters.AddWithValue("@CODCOBRADOR", codCobrador)
            cmd.Parameters.AddWithValue("@CERTIFICADO", File.ReadAllBytes(certArchivo))
            cmd.Parameters.AddWithValue("@PASSWORD", ProcesosArchivos.Encrypt("prueba123"))
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub FirmarPDF_FirmaElReciboConElCertificadoDelCobrador()
        ' Each test uses its own cobrador code (71, 73, 75), and 72 never gets a certificate, so
        ' the rows in the shared table do not collide.
        GuardarCertificadoDePrueba(901, 71)
        Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(GetType(ProcesosArchivos).Assembly.Location), "RecibosFirmaDigital"))
        ' The connection must be open before use, and codEmpresa "1" matches the row just
        ' inserted.
        Dim procesos As New ProcesosArchivos() With {.DBconecction = New SqlConnection(bd.Conexion), .codEmpresa = "1"}
        procesos.DBconecction.Open()

        procesos.CrearPDF(New CrystalDecisions.CrystalReports.Engine.ReportDocument(), "recibo_71.pdf")
        ' Signs every page, writes <name>_Firmado.pdf next to the original and stores an image in
        ' FIRMAIMG.
        procesos.FirmarPDF(ProcesosArchivos.FirmarPagina.Todas, 71)

        Assert.NotNull(bd.Valor("SELECT FIRMAIMG FROM CERTIFICADO WHERE CODCOBRADOR = 71"))
        Dim pdf = File.ReadAllBytes(Path.Combine(procesos.Direccion, procesos.Directorio, "recibo_71_Firmado.pdf"))
        Dim firma = FirmaDelPdf(pdf)
        ' True checks only the signature, not the certificate chain, which a self-signed
        ' certificate would not pass.
        firma.CheckSignature(True)
        Assert.Contains("CN=Cobrador Prueba", firma.SignerInfos(0).Certificate.Subject)
    End Sub

    <Fact>
    Public Sub GuardarCertificado_InsertaYLuegoActualizaElDelCobrador()
        ' The first pass inserts and the second updates the same row, so the count stays 1 and
        ' PASSWORD follows the last pass.
        For Each pasada In {"clave uno", "clave dos"}
            ' Responde los diálogos: archivo .p12, contraseña, "Desea guardar...?" Sí, y el aviso final
            Using respuestas As New Dialogos(Sub(ventana) ResponderDialogo(ventana, pasada)), cn As New SqlConnection(bd.Conexion)
                cn.Open()
                ProcesosArchivos.GuardarCertificado(cn, 73, 1, "prueba123")
            End Using

            Assert.Equal(1, CInt(bd.Valor("SELECT COUNT(*) FROM CERTIFICADO WHERE CODCOBRADOR = 73")))
            Assert.Equal(pasada, ProcesosArchivos.Decrypt(CStr(bd.Valor("SELECT PASSWORD FROM CERTIFICADO WHERE CODCOBRADOR = 73"))))
        Next
        Using cn As New SqlConnection(bd.Conexion)
            cn.Open()
            Assert.Equal(File.ReadAllBytes(certArchivo), ProcesosArchivos.GetCertFromDB(cn, 73, 1))
            ' GetPassFromDB returns GuardarCertificado's last argument, not the password typed in
            ' the dialog, which goes encrypted to PASSWORD.
            Assert.Equal("prueba123", ProcesosArchivos.GetPassFromDB(cn, 73, 1))
        End Using
    End Sub

    <Fact>
    Public Sub GuardarCertificado_DeOtraEmpresa_NoPisaElDeLaPrimera()
        ' A row for company 1 exists first; saving for company 2 must add a second row rather than
        ' replace it.
        GuardarCertificadoDePrueba(902, 75)
        Using respuestas As New Dialogos(Sub(ventana) ResponderDialogo(ventana, "clave")), cn As New SqlConnection(bd.Conexion)
            cn.Open()
            ProcesosArchivos.GuardarCertificado(cn, 75, 2, "prueba123")
        End Using

        Assert.Equal(1, CInt(bd.Valor("SELECT COUNT(*) FROM CERTIFICADO WHERE CODCOBRADOR = 75 AND CODEMPRESA = 1")))
        Assert.Equal(1, CInt(bd.Valor("SELECT COUNT(*) FROM CERTIFICADO WHERE CODCOBRADOR = 75 AND CODEMPRESA = 2")))
    End Sub

    Private Sub ResponderDialogo(ventana As Form, contrasenia As String)
        ' Walks the whole control tree, since the dialog's boxes and buttons are nested.
        Dim controles = Descendientes(ventana).ToList()
        For Each texto In controles.OfType(Of TextBox)().Where(Function(t) t.UseSystemPasswordChar)
            texto.Text = contrasenia
        Next
        ' The accept button, or a button reading Open, Yes or OK once the & mnemonic is removed.
        Dim boton = controles.OfType(Of Button)().FirstOrDefault(Function(b) b Is ventana.AcceptButton OrElse {"Open", "Yes", "OK"}.Contains(b.Text.Replace("&", "")))
        ' Diálogo de archivo, como una persona: la carpeta del certificado y Abrir, luego su nombre y Abrir
        For Each combo In controles.OfType(Of ComboBox)().Where(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            combo.Text = Path.GetDirectoryName(certArchivo)
            boton.PerformClick()
            combo.Text = Path.GetFileName(certArchivo)
        Next
        boton?.PerformClick()
    End Sub

    Private Function Descendientes(control As Control) As IEnumerable(Of Control)
        ' Recursive, depth-first, each control before its children.
        Return control.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendientes(c)))
    End Function

    <Fact>
    Public Sub GetCertFromDB_SinCertificado_Falla()
        Using cn As New SqlConnection(bd.Conexion)
            cn.Open()
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() ProcesosArchivos.GetCertFromDB(cn, 72, 1))
            Assert.Equal("No se encontró el cobrador o no tiene certificado asignado.", ex.Message)
        End Using
    End Sub

    ' Firma CMS del PDF y los bytes que cubre su /ByteRange
    Private Function FirmaDelPdf(pdf As Byte()) As SignedCms
        ' Code page 28591 maps every byte to one character, so string offsets equal byte offsets
        ' in the PDF.
        Dim texto = Text.Encoding.GetEncoding(28591).GetString(pdf)
        ' /ByteRange [a b c d]: the signed bytes are b bytes from a and d bytes from c, and the
        ' gap between them holds the hex signature inside < and >.
        Dim rango = Regex.Match(texto, "/ByteRange\s*\[\s*(\d+)\s+(\d+)\s+(\d+)\s+(\d+)\s*\]").Groups
        Dim a = CInt(rango(1).Value), b = CInt(rango(2).Value), c = CInt(rango(3).Value), d = CInt(rango(4).Value)
        ' Skips the < at a+b and stops before the > at c-1: with b = 1000 and c = 19002 the hex
        ' runs from 1001 for 18000 characters.
        Dim hex = texto.Substring(a + b + 1, c - (a + b) - 2)
        Dim cms = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        ' Detached (True): the content is the two ranges joined, as the signer hashed them.
        Dim firma As New SignedCms(New ContentInfo(pdf.Skip(a).Take(b).Concat(pdf.Skip(c).Take(d)).ToArray()), True)
        firma.Decode(cms)
        Return firma
    End Function
End Class
