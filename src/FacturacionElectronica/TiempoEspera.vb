' A Windows Forms form for editing two timing values kept in milliseconds, Periodo and
' TiempoPorFactura, under the ApiSettings section of the appsettings.json file that sits beside
' the running assembly. On load it first clears both text boxes and then fills them from the JSON
' file. Each change to a box rewrites a label with the value converted to minutes. The keypress
' handlers let only digits and backspace into the boxes. The Grabar button writes both box values
' back into the same file.
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Public Class TiempoEspera
    ''' <summary>
    ''' Allowed-character set for the first keypress check on txt_envios; InStr returns 0 when the
    ''' typed character is absent, which marks the key for suppression. Chr(8), Chr(13) and Chr(32)
    ''' add backspace, Enter and space.
    ''' </summary>
    Public StringCadena As String = """,.-; :_´ç¨Ç`+^*¡ºª!·$%&/()=?¿¡\|@#~€¬[]{}<>abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZáéíóúÁÉÍÓÚ" & "@0123456789" & "*" & Chr(8) & Chr(13) & Chr(32)
    Private ReadOnly sentFuncion As New Funcion.Funcion
    Dim veces As Integer = 1
    Private ReadOnly codusu As New Funcion.Funcion
    Private ReadOnly ImagenEncabezado As Object = New PictureBox()
    Private ReadOnly btnMaximizar1 As Object = New PictureBox()
    Private ReadOnly btnCerrar As Object = New PictureBox()
    Private ReadOnly btnMinimizar As Object = New PictureBox()
    Private ReadOnly btnMaximizar2 As Object = New PictureBox()
    Private ReadOnly PanBtn As Object = New Panel()
    Private ReadOnly PictureBox6 As Object = New PictureBox()
    Dim color1 As String
    Dim color2 As String
    Dim total, servidor, base, aux As String
    Dim longitud As Integer
    Dim b As Integer
    Dim intentoAcceso As Integer
    Private Sub MetroLabel1_Click(sender As Object, e As EventArgs)

    End Sub
    ''' <summary>
    ''' Clearing runs before loading, so a box whose key is missing, or a file that fails to load,
    ''' leaves that box empty. Each Text assignment raises TextChanged, so the labels are refreshed
    ''' by both steps.
    ''' </summary>
    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles Me.Load
        Limpiar()
        CargarValoresDesdeJson()
    End Sub
    Private Sub Limpiar()
        Me.txt_envio_fac.Text = ""
        Me.txt_envios.Text = ""
    End Sub
    Private Sub btniniciarprocesos_Click(sender As Object, e As EventArgs)
        Ingresar(txt_envios.Text.Trim, txt_envio_fac.Text.Trim)
    End Sub

    Private Sub MetroButton1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Ingreso_Click(sender As Object, e As EventArgs)
        Ingresar(txt_envios.Text, txt_envio_fac.Text)
    End Sub

    Private Sub btn_Cancelar_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the untrimmed box contents. Success shows nothing to the user; only failures raise a
    ''' message box inside modificartiempoespera.
    ''' </summary>
    Private Sub btn_Ingreso_Click_1(sender As Object, e As EventArgs) Handles btn_Grabar.Click
        modificartiempoespera(txt_envios.Text, txt_envio_fac.Text)
    End Sub
    Private Sub btn_Cancelar_Click_1(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
    Private Sub txt_user_Click(sender As Object, e As EventArgs) Handles txt_envios.Click

    End Sub
    Function Ingresar(user As String, passw As String) As Boolean
        Return False
    End Function
    Private Sub txt_pass_Click(sender As Object, e As EventArgs) Handles txt_envio_fac.Click

    End Sub

    ''' <summary>
    ''' Two filters run in turn. Any character not in StringCadena is suppressed, and Enter moves
    ''' focus to txt_envio_fac. Then anything that is not a digit or backspace is also suppressed.
    ''' For example, 'a' passes the first check but is dropped by the second. Enter is dropped as
    ''' text, but its focus change has already happened.
    ''' </summary>
    Private Sub txt_user_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_envios.KeyPress
        Dim intTecla As Int16
        intTecla = Asc(e.KeyChar)
        If (InStr(StringCadena, Chr(intTecla)) = 0) Then
            intTecla = 0
        Else

            If (intTecla = 13) Then
                txt_envio_fac.Focus()
            End If
        End If

        If intTecla = 0 Then
            e.Handled = True
        End If
        If Char.IsDigit(e.KeyChar) = True Or e.KeyChar = ControlChars.Back Then
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Works like the txt_envios filter but without the StringCadena check. intTecla is 0 only for
    ''' a typed null character. Enter moves focus to the save button.
    ''' </summary>
    Private Sub txt_pass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_envio_fac.KeyPress
        Dim intTecla As Int16
        intTecla = Asc(e.KeyChar)

        If (intTecla = 13) Then
            btn_Grabar.Focus()
        End If

        If intTecla = 0 Then
            e.Handled = True
        End If
        If Char.IsDigit(e.KeyChar) = True Or e.KeyChar = ControlChars.Back Then
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' If the file is missing or reading, parsing or writing throws, the user is told and it
    ''' returns False. Only keys already present under ApiSettings are replaced, and they are
    ''' stored as JSON strings, not numbers.
    ''' </summary>
    Public Function modificartiempoespera(periodo As String, TiempoPorFactura As String) As Boolean
        Try
            ' The path comes from the assembly location rather than the working directory, so
            ' loading and saving always address the same file.
            Dim rutaEjecutable As String = Assembly.GetExecutingAssembly().Location
            Dim directorioEjecutable As String = System.IO.Path.GetDirectoryName(rutaEjecutable)
            Dim rutaArchivoJson As String = System.IO.Path.Combine(directorioEjecutable, "appsettings.json")

            If Not IO.File.Exists(rutaArchivoJson) Then
                MsgBox("El archivo appsettings.json no se encuentra.", MsgBoxStyle.Critical, "Error")
                Return False
            End If
            Dim jsonContent = File.ReadAllText(rutaArchivoJson)

            Dim jsonObject As JObject = JObject.Parse(jsonContent)
            If jsonObject.SelectToken("ApiSettings") IsNot Nothing Then
                ' If ApiSettings is not a JSON object, CType throws, and the Catch below reports
                ' the error and returns False.
                Dim apiSettings As JObject = CType(jsonObject("ApiSettings"), JObject)

                If apiSettings.SelectToken("Periodo") IsNot Nothing Then
                    apiSettings("Periodo") = periodo
                End If
                If apiSettings.SelectToken("TiempoPorFactura") IsNot Nothing Then
                    apiSettings("TiempoPorFactura") = TiempoPorFactura
                End If
            End If
            ' The file is rewritten and True is returned even when ApiSettings is absent, so a
            ' successful return does not mean a value changed. JObject.ToString writes the JSON
            ' indented.
            File.WriteAllText(rutaArchivoJson, jsonObject.ToString())
            Return True
        Catch ex As Exception
            MsgBox("Error al guardar los valores en el archivo JSON: " & ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ToString on a string token yields its raw text and on a number its digits, so both stored
    ''' forms fill the boxes. Errors are only shown in a message box, and the boxes keep whatever
    ''' was already in them.
    ''' </summary>
    Public Sub CargarValoresDesdeJson()
        Try
            Dim rutaEjecutable As String = Assembly.GetExecutingAssembly().Location
            Dim directorioEjecutable As String = System.IO.Path.GetDirectoryName(rutaEjecutable)
            Dim rutaArchivoJson As String = System.IO.Path.Combine(directorioEjecutable, "appsettings.json")
            If Not IO.File.Exists(rutaArchivoJson) Then
                MsgBox("El archivo appsettings.json no se encuentra.", MsgBoxStyle.Critical, "Error")

                Return
            End If
            Dim jsonContent As String = File.ReadAllText(rutaArchivoJson)
            Dim jsonObject As JObject = JObject.Parse(jsonContent)
            If jsonObject.SelectToken("ApiSettings") IsNot Nothing Then
                Dim apiSettings As JObject = CType(jsonObject("ApiSettings"), JObject)
                If apiSettings.SelectToken("Periodo") IsNot Nothing Then
                    Me.txt_envios.Text = apiSettings("Periodo").ToString()
                End If
                If apiSettings.SelectToken("TiempoPorFactura") IsNot Nothing Then
                    txt_envio_fac.Text = apiSettings("TiempoPorFactura").ToString()
                End If
            End If

        Catch ex As Exception
            MsgBox("Error al cargar los valores desde el archivo JSON: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Milliseconds are divided by 60000. Whole results print with no decimals, and others print
    ''' rounded to two places. For example, 120000 shows "2", 90000 shows "1.50" and 100000 shows
    ''' "1.67". Empty or non-numeric text shows 0 minutes.
    ''' </summary>
    Private Sub txt_envios_TextChanged(sender As Object, e As EventArgs) Handles txt_envios.TextChanged
        If IsNumeric(Me.txt_envios.Text) Then
            Dim milisegundos As Double = Double.Parse(Me.txt_envios.Text)
            Dim minutos As Double = milisegundos / 60000

            If minutos = Math.Floor(minutos) Then
                Me.Label2.Text = "Tiempo: " & minutos.ToString("0") & " minutos"
            Else
                Me.Label2.Text = "Tiempo: " & minutos.ToString("F2") & " minutos"
            End If
        Else
            Me.Label2.Text = "Tiempo: 0 minutos"
        End If
    End Sub

    ''' <summary>
    ''' Same conversion for txt_envio_fac into Label3. For example, 30000 becomes 0.5, which shows
    ''' as "0.50".
    ''' </summary>
    Private Sub txt_envio_fac_TextChanged(sender As Object, e As EventArgs) Handles txt_envio_fac.TextChanged
        If IsNumeric(Me.txt_envio_fac.Text) Then
            Dim milisegundos As Double = Double.Parse(Me.txt_envio_fac.Text)
            Dim minutos As Double = milisegundos / 60000

            If minutos = Math.Floor(minutos) Then
                Me.Label3.Text = "Tiempo: " & minutos.ToString("0") & " minutos"
            Else
                Me.Label3.Text = "Tiempo: " & minutos.ToString("F2") & " minutos"
            End If
        Else
            Me.Label3.Text = "Tiempo: 0 minutos"
        End If
    End Sub


End Class
