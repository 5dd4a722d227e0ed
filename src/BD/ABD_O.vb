' Opens Oracle connections using a connection string that the constructor loads through Leer, so
' Conect is set before Abrir is called. probarConexion reads the articulo table into a DataTable
' through a fresh instance's connection and closes it afterwards.
Option Strict Off
Imports System
Imports System.Data
Imports System.Xml
Imports Ws.ApiCliente
Imports System.IO
Imports Oracle.ManagedDataAccess.Client
Imports Oracle.ManagedDataAccess.Types
Imports Newtonsoft.Json
Imports System.Windows.Forms

Public Class ABD_O
    Public Conect As String
    Private cnn As New OracleConnection

    Public Function Abrir() As OracleConnection
        ' A closed connection is replaced by a new one built from Conect; an open one is returned
        ' as is.
        If cnn.State = ConnectionState.Closed Then
            cnn = New OracleConnection(Conect)
            cnn.Open()
        End If
        Return cnn
    End Function
    Public Sub Abrir(ByRef sqlc As OracleConnection)
        ' The string is assigned only while closed, since an open connection keeps its own.
        If sqlc.State = ConnectionState.Closed Then
            sqlc.ConnectionString = Conect
            sqlc.Open()
        End If
    End Sub
    Public Sub Cerrar(ByRef sqlc As OracleConnection)
        sqlc.Close()
    End Sub
    Public Function probarConexion() As DataTable
        Dim bd As New ABD_O
        Me.cnn = bd.Abrir
        Dim sSQL As String = "select * from articulo"
        Dim dt As New DataTable("dtResultado")
        Try
            Dim dba As New OracleDataAdapter(sSQL, cnn)
            dba.Fill(dt)
            Return dt
        Finally
            cnn.Close()
        End Try
    End Function
    Public Sub Leer()
        Dim ConexionStr As New OracleConnectionStringBuilder()
        Dim Location As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim Dir As String = Path.GetDirectoryName(Location)
        Dim File As New FileInfo(Dir & "\Total.xml")
        Dim xDoc As New XmlDocument
        xDoc.Load(File.FullName)
        ' Only add elements under configuration/Usuario with key Conect set the string; with
        ' several matches, the last wins.
        For Each xN As XmlNode In xDoc("configuration")("Usuario")
            If xN.Name = "add" Then
                If xN.Attributes.GetNamedItem("key").Value = "Conect" Then
                    ConexionStr.ConnectionString = xN.Attributes.GetNamedItem("value").Value
                    Conect = ConexionStr.ConnectionString
                End If
            End If
        Next
        ' Runs after the XML loop, so the JSON config value replaces whatever Total.xml supplied.
        ConexionStr.ConnectionString = Ws.ApiCliente.ReadJsonConfig_ConnectionString()
        Conect = ConexionStr.ConnectionString
    End Sub

    Public Sub New()
        Leer()
    End Sub
End Class
