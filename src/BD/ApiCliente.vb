Option Strict Off
Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace Global.Ws
    ''' <summary>
    ''' Reads the shared settings file appsettings.json, which sits beside the executing assembly.
    ''' </summary>
    Public Class ApiCliente
        ''' <summary>
        ''' The database connection string, key ConnectionStrings.Conect. Nothing when the key is absent.
        ''' </summary>
        Public Shared Function ReadJsonConfig_ConnectionString() As String
            Dim valor As JToken = LeerAppSettings().SelectToken("ConnectionStrings.Conect")
            If valor Is Nothing Then
                Return Nothing
            End If
            Return valor.ToString()
        End Function

        ''' <summary>
        ''' The whole of appsettings.json (also read by Fn.Utils).
        ''' </summary>
        Public Shared Function LeerAppSettings() As JObject
            Dim dir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            Return JObject.Parse(File.ReadAllText(Path.Combine(dir, "appsettings.json")))
        End Function
    End Class
End Namespace
