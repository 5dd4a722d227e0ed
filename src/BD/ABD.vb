' Builds the SQL Server connection string at construction, from Total.xml and then
' appsettings.json, and hands out connections opened with it. Abrir keeps one connection per
' instance, while the ByRef overloads open and close a connection the caller owns.
Option Strict Off
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO

Public Class ABD
    Public Conect As String
    Private cnn As New SqlConnection

    Public Function Abrir() As SqlConnection
        ' A closed held connection is replaced by a new one opened on Conect; an open one is
        ' returned as is, shared by every caller of this instance.
        If cnn.State = ConnectionState.Closed Then
            cnn = New SqlConnection(Conect)
            cnn.Open()
        End If
        Return cnn
    End Function
    Public Sub Abrir(ByRef sqlc As SqlConnection)
        If sqlc.State = ConnectionState.Closed Then
            sqlc.ConnectionString = Conect
            sqlc.Open()
        End If
    End Sub
    Public Sub Cerrar(ByRef sqlc As SqlConnection)
        sqlc.Close()
    End Sub
    Public Sub Leer()
        Dim ConexionStr As New SqlConnectionStringBuilder()
        Dim Dir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim xDoc As New XmlDocument
        xDoc.Load(Path.Combine(Dir, "Total.xml"))
        ' Each add child of configuration/Usuario keyed Conect sets the value, so the last one
        ' wins.
        For Each xN As XmlNode In xDoc("configuration")("Usuario")
            If xN.Name = "add" Then
                If xN.Attributes.GetNamedItem("key").Value = "Conect" Then
                    ConexionStr.ConnectionString = xN.Attributes.GetNamedItem("value").Value
                    Conect = ConexionStr.ConnectionString
                End If
            End If
        Next
        ' As in ABD_O, the shared JSON value always replaces whatever Total.xml supplied.
        ConexionStr.ConnectionString = Ws.ApiCliente.ReadJsonConfig_ConnectionString()
        Conect = ConexionStr.ConnectionString
    End Sub

    ''' <summary>
    ''' Every instance reads Total.xml and appsettings.json; the constructor throws if either is missing.
    ''' </summary>
    Public Sub New()
        Leer()
    End Sub
End Class
