Imports System.IO
Imports FirmaDigital

' Pruebas de 007_FirmaDigital: certificado de prueba Datos\FirmaPrueba.p12 (RSA 2048, autofirmado)
Public Class FirmaDigitalTests
    Private Const Clave As String = "prueba123"
    Private Const AliasCert As String = "cobrador prueba"
    Private ReadOnly certArchivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "FirmaPrueba.p12")

    Private Function Procesos() As ProcesosFirmaTxt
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
        Assert.Equal(256, Convert.FromBase64String(firma).Length)
        Assert.True(Procesos().FirmaValidar("CDC 01800123456001001000000122024010112345678", firma))
        Assert.False(Procesos().FirmaValidar("CDC 01800123456001001000000122024010112345679", firma))
    End Sub

    <Fact>
    Public Sub MostrarCertificados_ListaElAliasConSuLlavePrivada()
        Assert.Equal("Alias -->> [" & AliasCert & "], ¿Llave privada? -->> [Si]" & vbCrLf & vbCrLf, Procesos().MostrarCertificados())
    End Sub

    <Fact>
    Public Sub Firmar_ConContraseniaErrada_Falla()
        Assert.ThrowsAny(Of Exception)(Function() New ProcesosFirmaTxt(certArchivo, "otra", AliasCert).Firmar("texto"))
    End Sub

    <Fact>
    Public Sub EncryptYDecrypt_DevuelvenLaContrasenia()
        Dim cifrado = ProcesosArchivos.Encrypt("contraseña del certificado")
        Assert.NotEqual("contraseña del certificado", cifrado)
        Assert.Equal("contraseña del certificado", ProcesosArchivos.Decrypt(cifrado))
    End Sub

    ' Carpeta de recibos junto a FirmaDigital.dll; creada de antemano, New no muestra su aviso
    Private Function CarpetaRecibos() As String
        Dim carpeta = Path.Combine(Path.GetDirectoryName(GetType(ProcesosArchivos).Assembly.Location), "RecibosFirmaDigital")
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    <Fact>
    Public Sub New_CreaLaCarpetaDeRecibosYAvisa()
        Dim carpeta = CarpetaRecibos()
        Directory.Delete(carpeta, True)
        ' Cierra el aviso "Directorio creado exitosamente..." en cuanto aparece
        Dim reloj As New Timer With {.Interval = 200}
        AddHandler reloj.Tick, Sub() Application.OpenForms.Cast(Of Form)().ToList().ForEach(Sub(f) f.Close())
        reloj.Start()

        Dim procesos As New ProcesosArchivos()
        reloj.Stop()

        Assert.True(Directory.Exists(carpeta))
    End Sub

    <Fact>
    Public Sub New_VaciaDePdfLaCarpetaDeRecibos()
        Dim carpeta = CarpetaRecibos()
        File.WriteAllText(Path.Combine(carpeta, "viejo.pdf"), "%PDF-1.4")
        File.WriteAllText(Path.Combine(carpeta, "nota.txt"), "se queda")

        Dim procesos As New ProcesosArchivos()

        Assert.Equal("RecibosFirmaDigital", procesos.Directorio)
        Assert.False(File.Exists(Path.Combine(carpeta, "viejo.pdf")))
        Assert.True(File.Exists(Path.Combine(carpeta, "nota.txt")))
    End Sub

    <Fact>
    Public Sub CrearPDF_ExportaElReciboALaCarpeta()
        CarpetaRecibos()
        Dim procesos As New ProcesosArchivos()
        procesos.CrearPDF(New CrystalDecisions.CrystalReports.Engine.ReportDocument(), "recibo_prueba.pdf")

        Dim pdf = File.ReadAllText(Path.Combine(procesos.Direccion, procesos.Directorio, "recibo_prueba.pdf"))
        Assert.StartsWith("%PDF-", pdf)
        Assert.EndsWith("%%EOF" & vbLf, pdf)
    End Sub
End Class
