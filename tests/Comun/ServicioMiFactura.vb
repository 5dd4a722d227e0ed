Imports System.IO

''' <summary>
''' Starts the e-invoicing service stand-in (stubs/MiFactura) on a free port, documents kept in memory.
''' Url is what VENTASCONFIG.FAC_URL and FAC_URL3 point at.
''' </summary>
Public Class ServicioMiFactura
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly proceso As Process

    Public Sub New()
        Dim puerto As Integer = BaseDeDatos.PuertoLibre()
        Dim dll As String = Path.Combine(BaseDeDatos.Raiz, "stubs", "MiFactura", "bin", "Debug", "net10.0", "MiFactura.dll")
        proceso = Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1}", dll, puerto)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim linea As String = proceso.StandardOutput.ReadLine()
        If linea Is Nothing OrElse Not linea.StartsWith("MiFactura escuchando") Then Throw New InvalidOperationException("MiFactura no arrancó: " & linea)
        proceso.StandardOutput.ReadToEndAsync() ' keeps the pipe drained
        Url = "http://127.0.0.1:" & puerto & "/ws/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proceso.HasExited Then proceso.Kill()
    End Sub
End Class
