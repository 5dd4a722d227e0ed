Option Strict Off
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Global.Fn
    ''' <summary>
    ''' Readers of appsettings.json (beside the executing assembly) and small shared helpers.
    ''' </summary>
    Public Class Utils

        ''' <summary>
        ''' The database the pending documents are read from: SQL Server (ms) or Oracle.
        ''' </summary>
        Public Enum TipoBase
            ms
            oracle
        End Enum

        ''' <summary>
        ''' Kinds of answer of the e-invoicing service. IntegradorFe and ProcesosFe name them
        ''' differently, so both sets of names are here.
        ''' </summary>
        Public Enum ResponseTypes
            EnvioDe
            Consulta
            Cancelacion
            Inutilizacion
            Estado
            EstadoConsulta
            EnvioEstado
            ConsultaEstado
            CancelandoComprobante
            CloseTransaction
            CloseTransactionConsulta
        End Enum

        ''' <summary>
        ''' Section "extras" of appsettings.json: varios.u and varios.p are the SHA-256 (HashText) of the
        ''' user and of the password that the hash login compares with.
        ''' </summary>
        Public Class extras
            Public Property varios As Varios
        End Class

        Public Class Varios
            Public Property u As String
            Public Property p As String
        End Class

        ''' <summary>
        ''' ApiSettings.Periodo: milliseconds between two timed sending runs.
        ''' </summary>
        Public Shared Function ReadJsonConfig_periodo() As Integer
            Return CInt(Ws.ApiCliente.LeerAppSettings().SelectToken("ApiSettings.Periodo"))
        End Function

        ''' <summary>
        ''' ApiSettings.TiempoPorFactura: milliseconds to wait after each document sent.
        ''' </summary>
        Public Shared Function ReadJsonConfig_tiempofac() As Integer
            Return CInt(Ws.ApiCliente.LeerAppSettings().SelectToken("ApiSettings.TiempoPorFactura"))
        End Function

        Public Shared Function ReadExtras() As extras
            Dim seccion As JToken = Ws.ApiCliente.LeerAppSettings().SelectToken("extras")
            If seccion Is Nothing Then
                Return New extras With {.varios = New Varios}
            End If
            Return seccion.ToObject(Of extras)()
        End Function

        ''' <summary>
        ''' SHA-256 of the UTF-8 bytes of the text, as 64 lowercase hex digits.
        ''' </summary>
        Public Shared Function HashText(ByVal texto As String) As String
            Using sha256Hash As SHA256 = SHA256.Create()
                Dim hash As Byte() = sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(texto))
                Dim builder As New StringBuilder()
                For Each b As Byte In hash
                    builder.Append(b.ToString("x2"))
                Next
                Return builder.ToString()
            End Using
        End Function
    End Class
End Namespace
