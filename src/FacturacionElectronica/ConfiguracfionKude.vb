Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports MetroFramework
Imports Newtonsoft.Json.Linq
Imports Funcion
Imports MiFacturaServices

Public Class ConfiguracfionKude

    ''' <summary>
    ''' Characters accepted in TxtKudeFac. Chr(8) and Chr(13) are included so Backspace and Enter
    ''' still reach the handler.
    ''' </summary>
    Public StringCadena As String = """,.-; :_´ç¨Ç`+^*¡ºª!·$%&/()=?¿¡\|@#~€¬[]{}<>abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZáéíóúÁÉÍÓÚ@0123456789*" & Chr(8) & Chr(13) & " "
    Private ReadOnly sentFuncion As New Funcion.Funcion()
    Dim veces As Integer = 1
    Private ReadOnly codusu As New Funcion.Funcion()
    Dim b As Integer
    Dim intentoAcceso As Integer
    Private ReadOnly ImagenEncabezado As Object = New PictureBox
    Private ReadOnly btnMaximizar1 As Object = New PictureBox, btnCerrar As Object = New PictureBox, btnMinimizar As Object = New PictureBox, btnMaximizar2 As Object = New PictureBox
    Private ReadOnly PanBtn As Object = New Panel
    Private ReadOnly PictureBox6 As Object = New PictureBox
    Dim color1, color2 As String
    Dim total As String

    Dim servidor As String
    Dim base As String
    Dim aux As String
    Dim longitud As Integer

    Private Sub MetroLabel1_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Clearing runs before loading so that absent keys leave blank boxes rather than designer
    ''' text.
    ''' </summary>
    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call Limpiar()
        CargarValoresDesdeJson()
    End Sub


    ''' <summary>
    ''' Only the invoice and credit note boxes are cleared. The other two keep their designer text
    ''' unless the JSON supplies a value.
    ''' </summary>
    Private Sub Limpiar()
        TxtKudeNCE.Text = ""
        TxtKudeFac.Text = ""
    End Sub

    Private Sub btniniciarprocesos_Click(sender As Object, e As EventArgs)
        Ingresar(TxtKudeFac.Text.Trim, TxtKudeNCE.Text.Trim)
    End Sub

    Private Sub MetroButton1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Ingreso_Click(sender As Object, e As EventArgs)
        Ingresar(TxtKudeFac.Text, TxtKudeNCE.Text)
    End Sub

    Private Sub btn_Cancelar_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Ingreso_Click_1(sender As Object, e As EventArgs) Handles btn_Grabar.Click
        Call modificarKude(TxtKudeFac.Text, TxtKudeNCE.Text, TxtKudeREM.Text, TxtKudeAFE.Text)
    End Sub

    Private Sub btn_Cancelar_Click_1(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub txt_user_Click(sender As Object, e As EventArgs) Handles TxtKudeFac.Click

    End Sub


    Function Ingresar(ByVal user As String, ByVal passw As String) As Boolean


    End Function

    Private Sub txt_pass_Click(sender As Object, e As EventArgs) Handles TxtKudeNCE.Click

    End Sub


    ''' <summary>
    ''' Any key not found in StringCadena is swallowed. Enter moves focus to the credit note box.
    ''' </summary>
    Private Sub txt_user_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtKudeFac.KeyPress
        Dim acceso As Short

        acceso = Asc(e.KeyChar)
        'verificamos que el carácter pulsado solo sean permitidos declarando anteriormente
        'Si no es ninguno de los permitidos y/o introducidos entonces acceso se quedaría con valor 0.
        If InStr(StringCadena, Chr(acceso)) = 0 Then
            acceso = 0
        Else
            If acceso = 13 Then 'si presiona Enter
                Me.TxtKudeNCE.Focus()
            End If
        End If
        ' Setting Handled stops the rejected character from reaching the text box.
        If acceso = 0 Then 'si acceso tiene 0 se observará el ; en pantalla.
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' No character filter here. Only a NUL key is swallowed, and Enter moves focus to the save
    ''' button.
    ''' </summary>
    Private Sub txt_pass_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TxtKudeNCE.KeyPress

        Dim acceso As Short

        'se llamará acceso para validar las teclas pulsadas
        acceso = Asc(e.KeyChar)
        If acceso = 13 Then 'si presiona Enter
            Me.btn_Grabar.Focus()
        End If

        If acceso = 0 Then 'si acceso es 0 se observa el ; en pantalla
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the four template names into ApiSettings in appsettings.json. Only keys already
    ''' present are overwritten, so a key missing from the file is never created and that name is
    ''' not saved. If the file is absent or any step throws, the user is told and it returns False.
    ''' </summary>
    Public Function modificarKude(ByVal KudeFE As String, ByVal KudeNCE As String, ByVal KudeREM As String, ByVal KudeAFE As String) As Boolean
        Try
            ' Obtener la ruta del archivo JSON
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim dll As String = assembly.Location
            Dim dir As String = IO.Path.GetDirectoryName(dll)
            ' The path is built from the assembly's folder, not the working directory, so it
            ' points to the file next to the program wherever it is started from.
            Dim rutaArchivoJson As String = IO.Path.Combine(dir, "appsettings.json")

            ' Verificar si el archivo existe
            If Not IO.File.Exists(rutaArchivoJson) Then
                MsgBox("El archivo appsettings.json no se encuentra.", vbCritical, "Error")
                Return False
            End If

            ' Leer el contenido del archivo JSON
            Dim jsonContent As String = IO.File.ReadAllText(rutaArchivoJson)

            ' Parsear el contenido JSON
            Dim jsonObject As JObject = JObject.Parse(jsonContent)

            ' Verificar si la clave "ApiSettings" existe
            If jsonObject.SelectToken("ApiSettings") IsNot Nothing Then
                ' The cast throws if ApiSettings is not a JSON object. The Catch below handles it.
                Dim apiSettings As JObject = jsonObject("ApiSettings")

                ' Verificar y modificar KudeFE
                If apiSettings.SelectToken("KudeFE") IsNot Nothing Then
                    apiSettings("KudeFE") = KudeFE
                End If

                ' Verificar y modificar KudeNCE
                If apiSettings.SelectToken("KudeNCE") IsNot Nothing Then
                    apiSettings("KudeNCE") = KudeNCE
                End If
                If apiSettings.SelectToken("KudeREM") IsNot Nothing Then
                    apiSettings("KudeREM") = KudeREM
                End If

                ' Verificar y modificar KudeAFE
                If apiSettings.SelectToken("KudeAFE") IsNot Nothing Then
                    apiSettings("KudeAFE") = KudeAFE
                End If
            End If

            ' Guardar el JSON modificado de nuevo en el archivo
            IO.File.WriteAllText(rutaArchivoJson, jsonObject.ToString())

            Return True
        Catch ex As Exception
            MsgBox("Error al guardar los valores en el archivo JSON: " & ex.Message, vbCritical, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the text boxes from ApiSettings. A missing file or parse error shows a message instead
    ''' of throwing, and keys that are absent leave their box unchanged.
    ''' </summary>
    Public Sub CargarValoresDesdeJson()
        Try
            ' Obtener la ruta del archivo JSON
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim dll As String = assembly.Location
            Dim dir As String = IO.Path.GetDirectoryName(dll)
            Dim rutaArchivoJson As String = IO.Path.Combine(dir, "appsettings.json")

            ' Verificar si el archivo existe
            If Not IO.File.Exists(rutaArchivoJson) Then
                MsgBox("El archivo appsettings.json no se encuentra.", vbCritical, "Error")
                Return
            End If

            ' Leer el contenido del archivo JSON
            Dim jsonContent As String = IO.File.ReadAllText(rutaArchivoJson)

            ' Parsear el contenido JSON
            Dim jsonObject As JObject = JObject.Parse(jsonContent)

            ' Verificar si la clave "ApiSettings" existe
            If jsonObject.SelectToken("ApiSettings") IsNot Nothing Then
                Dim apiSettings As JObject = jsonObject("ApiSettings")

                ' Verificar y leer KudeFE
                If apiSettings.SelectToken("KudeFE") IsNot Nothing Then
                    Me.TxtKudeFac.Text = apiSettings("KudeFE").ToString()
                End If

                ' Verificar y leer KudeNCE
                If apiSettings.SelectToken("KudeNCE") IsNot Nothing Then
                    Me.TxtKudeNCE.Text = apiSettings("KudeNCE").ToString()
                End If
                If apiSettings.SelectToken("KudeREM") IsNot Nothing Then
                    Me.TxtKudeREM.Text = apiSettings("KudeREM").ToString()
                End If

                ' Verificar y leer KudeAFE
                If apiSettings.SelectToken("KudeAFE") IsNot Nothing Then
                    Me.TxtKudeAFE.Text = apiSettings("KudeAFE").ToString()
                End If
            End If
        Catch ex As Exception
            MsgBox("Error al cargar los valores desde el archivo JSON: " & ex.Message, vbCritical, "Error")
        End Try
    End Sub

    Private Sub TxtKudeNCE_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtKudeNCE.KeyDown

    End Sub
End Class
