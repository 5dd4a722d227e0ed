Imports FacturacionElectronica
Imports Sistema

''' <summary>
''' The settings screens (TiempoEspera, ConfiguracfionKude) read and write appsettings.json
''' beside the program, where the sending reads them.
''' </summary>
<Collection("BD")>
Public Class AjustesTests
    Implements IDisposable

    ''' <summary>
    ''' Snapshot restored in Dispose, because these tests write, truncate and delete the settings
    ''' file.
    ''' </summary>
    Private ReadOnly original As String = IO.File.ReadAllText(ArchivoAjustes)

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.WriteAllText(ArchivoAjustes, original)
    End Sub

    <Fact>
    Sub CargarConfiguracionDejaLaClaveQueFaltaYNoFallaConUnArchivoRoto()
        Dim ajustes = LeerAjustes()
        ajustes("ApiSettings")("KudeFE") = "FacturaTicket"
        CType(ajustes("ApiSettings"), Newtonsoft.Json.Linq.JObject).Remove("KudeREM")
        GuardarAjustes(ajustes)
        ' A value set beforehand survives when its key is missing from the file, so
        ' cargarConfiguracion only overwrites keys that are present.
        Module1.KuDeREM = "anterior"
        Module1.cargarConfiguracion()
        Assert.Equal("FacturaTicket", Module1.KuDeFE)
        Assert.Equal("anterior", Module1.KuDeREM)
        ' Truncated JSON: cargarConfiguracion must not throw and must keep the values already
        ' loaded.
        IO.File.WriteAllText(ArchivoAjustes, "{ ""ApiSettings"": ")
        Module1.cargarConfiguracion()
        Assert.Equal("FacturaTicket", Module1.KuDeFE)
    End Sub

    <Fact>
    Sub TiempoEsperaMuestraGuardaYElEnvioLoLee()
        Dim ajustes = LeerAjustes()
        ' The labels show milliseconds over 60000 with a comma decimal separator: 120000 gives 2
        ' minutes, 2000 gives 0,03.
        ajustes("ApiSettings")("Periodo") = "120000"
        ajustes("ApiSettings")("TiempoPorFactura") = "2000"
        GuardarAjustes(ajustes)
        Dim f As New TiempoEspera
        f.Show()
        Assert.Equal("120000", f.txt_envios.Text)
        Assert.Equal("Tiempo: 2 minutos", f.Label2.Text)
        Assert.Equal("2000", f.txt_envio_fac.Text)
        Assert.Equal("Tiempo: 0,03 minutos", f.Label3.Text)

        f.txt_envios.Text = "90000"
        ' The label follows the text as it changes: 90000 / 60000 = 1,50.
        Assert.Equal("Tiempo: 1,50 minutos", f.Label2.Text)
        f.txt_envio_fac.Text = "500"
        f.btn_Grabar.PerformClick()
        ' Read back through the Fn.Utils readers that the sending uses, as well as from the raw
        ' JSON.
        Assert.Equal(90000, Fn.Utils.ReadJsonConfig_periodo())
        Assert.Equal(500, Fn.Utils.ReadJsonConfig_tiempofac())
        Assert.Equal("90000", LeerAjustes()("ApiSettings")("Periodo").ToString())
        f.Close()
    End Sub

    <Fact>
    Sub TiempoEsperaAvisaCuandoNoPuedeGuardar()
        Dim f As New TiempoEspera
        f.Show()
        Using cajas As New Dialogos
            ' A broken file gives the JSON error message, then a deleted file gives the not-found
            ' message; each failed save shows exactly one box.
            IO.File.WriteAllText(ArchivoAjustes, "{ ""ApiSettings"": ")
            f.btn_Grabar.PerformClick()
            IO.File.Delete(ArchivoAjustes)
            f.btn_Grabar.PerformClick()
            Assert.Equal(2, cajas.Vistos.Count)
            Assert.StartsWith("Error: Error al guardar los valores en el archivo JSON: ", cajas.Vistos(0))
            Assert.Equal("Error: El archivo appsettings.json no se encuentra.", cajas.Vistos(1))
        End Using
        f.Close()
    End Sub

    <Fact>
    Sub TiempoEsperaSoloAceptaDigitos()
        Dim f As New TiempoEspera
        f.Show()
        ' Both boxes accept digits and Backspace and reject letters and Enter.
        For Each caja As TextBox In {f.txt_envios, f.txt_envio_fac}
            Assert.True(Tecla(caja, "7"c))
            Assert.True(Tecla(caja, ControlChars.Back))
            Assert.False(Tecla(caja, "a"c))
            Assert.False(Tecla(caja, ControlChars.Cr))
        Next
        ' Text set directly bypasses the key filter; non-numeric text shows 0 minutes instead of
        ' throwing.
        f.txt_envios.Text = "abc"
        Assert.Equal("Tiempo: 0 minutos", f.Label2.Text)
        f.Close()
    End Sub

    <Fact>
    Sub ConfiguracionKudeMuestraGuardaYElInicioLoLee()
        Dim f As New ConfiguracfionKude
        f.Show()
        ' The form opens showing the four KuDe names stored in ApiSettings.
        Dim ajustes = LeerAjustes()("ApiSettings")
        Assert.Equal(ajustes("KudeFE").ToString(), f.TxtKudeFac.Text)
        Assert.Equal(ajustes("KudeNCE").ToString(), f.TxtKudeNCE.Text)
        Assert.Equal(ajustes("KudeREM").ToString(), f.TxtKudeREM.Text)
        Assert.Equal(ajustes("KudeAFE").ToString(), f.TxtKudeAFE.Text)

        f.TxtKudeFac.Text = "FacturaA4"
        f.TxtKudeNCE.Text = "NotaCreditoA4"
        f.TxtKudeREM.Text = "RemisionA4"
        f.TxtKudeAFE.Text = "AutofacturaA4"
        f.btn_Grabar.PerformClick()
        f.Close()
        ' Rereading the file proves the save wrote all four keys; a second form then opens with
        ' the saved value.
        Module1.cargarConfiguracion()
        Assert.Equal({"FacturaA4", "NotaCreditoA4", "RemisionA4", "AutofacturaA4"}, {Module1.KuDeFE, Module1.KuDeNCE, Module1.KuDeREM, Module1.KuDeAFE})
        Dim otra As New ConfiguracfionKude
        otra.Show()
        Assert.Equal("RemisionA4", otra.TxtKudeREM.Text)
        otra.Close()
    End Sub

    <Fact>
    Sub ConfiguracionKudeAvisaCuandoNoPuedeGuardar()
        Dim f As New ConfiguracfionKude
        f.Show()
        ' Broken before the save, so the save fails and shows a single box.
        IO.File.WriteAllText(ArchivoAjustes, "{ ""ApiSettings"": ")
        Using cajas As New Dialogos
            f.btn_Grabar.PerformClick()
            Assert.StartsWith("Error: Error al guardar los valores en el archivo JSON: ", Assert.Single(cajas.Vistos))
        End Using
        f.Close()
    End Sub
End Class
