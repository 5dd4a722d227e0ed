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
            Dim dir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            Dim json As JObject = JObject.Parse(File.ReadAllText(Path.Combine(dir, "appsettings.json")))
            Dim valor As JToken = json.SelectToken("ConnectionStrings.Conect")
            If valor Is Nothing Then
                Return Nothing
            End If
            Return valor.ToString()
        End Function
    End Class
End Namespace
