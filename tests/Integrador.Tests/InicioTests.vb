Imports System.IO

Public Class InicioTests
    <Fact>
    Sub CargarConfiguracionLeeLasPlantillasKudeDelArchivoEntregado()
        ' cargarConfiguracion fills the KuDe fields of Sistema.Module1. The expected values are
        ' read straight from the appsettings.json beside the test assembly, so the test follows
        ' whatever template names that file holds.
        Sistema.Module1.cargarConfiguracion()
        Dim ajustes = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "appsettings.json")))
        Assert.Equal(ajustes("ApiSettings")("KudeFE").ToString(), Sistema.Module1.KuDeFE)
        Assert.Equal(ajustes("ApiSettings")("KudeNCE").ToString(), Sistema.Module1.KuDeNCE)
        Assert.Equal(ajustes("ApiSettings")("KudeREM").ToString(), Sistema.Module1.KuDeREM)
        Assert.Equal(ajustes("ApiSettings")("KudeAFE").ToString(), Sistema.Module1.KuDeAFE)
    End Sub
End Class
