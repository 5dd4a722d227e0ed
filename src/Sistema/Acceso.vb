Imports MetroFramework.Forms
Imports Funcion
Imports MetroFramework, System.Data.SqlClient

Public Class Acceso
    Inherits MetroForm

    ''' <summary>
    ''' Whitelist for txt_user_KeyPress: a typed character passes only if it occurs in this string.
    ''' It includes vbBack and vbCr, so Backspace and Enter get through, while a letter such as ü is
    ''' not listed and is swallowed.
    ''' </summary>
    Public StringCadena As String = """,.-; :_´ç¨Ç`+^*¡ºª!·$%&/()=?¿¡\|@#~€¬[]{}<>abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZáéíóúÁÉÍÓÚ@0123456789*" & vbBack & vbCr & " "
    Private ReadOnly sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Failed-login counter shared by the login handlers. It starts at 1 and the test is Not veces
    ''' &gt; 3, so three failures take it to 2, 3 and 4. The next click only shows the limit message
    ''' and closes the form.
    ''' </summary>
    Dim veces As Integer = 1

    Dim ser As New BD.ABD

    Private ReadOnly ImagenEncabezado = New PictureBox
    Private ReadOnly btnMaximizar1 = New PictureBox
    Private ReadOnly btnCerrar = New PictureBox
    Private ReadOnly btnMinimizar = New PictureBox
    Private ReadOnly btnMaximizar2 = New PictureBox
    Private ReadOnly PanBtn = New Panel
    Private ReadOnly PictureBox6 = New PictureBox
    Private ReadOnly codusu As New Funcion.Funcion
    Private color1 As String, color2 As String, total As String
    Private b As Integer
    Private cnn As New SqlConnection
    Private dr As SqlDataReader
    Private servidor As String
    Private base As String
    Private aux As String
    Private longitud As Integer

    Private Sub MetroLabel1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call Limpiar()
        Call CargarEmpresa()
    End Sub

    ''' <summary>
    ''' Fills the company combo from the Table of the DataSet returned by sentFuncion.Empresa,
    ''' showing NOMBRE and keeping CODIGO as the value. Any failure, including a lost connection,
    ''' leaves the combo unbound with both boxes cleared and shows a system-modal message.
    ''' </summary>
    Sub CargarEmpresa()
        cbNombreEmpresa.DataBindings.Clear()
        Try
            ' Mono's ComboBox does not follow "Table.NOMBRE" into a DataSet, so the table itself is bound.
            cbNombreEmpresa.DataSource = sentFuncion.Empresa().Tables("Table")
            cbNombreEmpresa.DisplayMember = "NOMBRE"
            cbNombreEmpresa.ValueMember = "CODIGO"
        Catch ex As Exception
            cbNombreEmpresa.DataSource = Nothing
            Call Limpiar()
            MsgBox("No se pudo realizar la Conexión." + vbCrLf + "Verifique el Servidor.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Acceso")
            txt_user.Focus()
        End Try

    End Sub

    Private Sub Limpiar()
        txt_pass.Text = ""
        txt_user.Text = ""
    End Sub


#Disable Warning IDE1006 ' Estilos de nombres
    Private Sub btniniciarprocesos_Click(sender As Object, e As EventArgs)
#Enable Warning IDE1006 ' Estilos de nombres
        If Not veces > 3 Then
            If VerificarLogin(txt_user.Text, txt_pass.Text) Then
                adentro = 1
                MsgBox("Ingreso exitoso!", MsgBoxStyle.Information, "Acceso")
                Call Limpiar()
            Else
                MsgBox("Verifique su usuario y contraseña.", vbInformation + vbOKOnly, "Error")
                veces += 1
            End If
        Else
            MsgBox("Ha excedido el número de intentos. La aplicación se cerrará.", vbCritical + vbOKOnly, "Intentos Excedidos")
            Me.Close()
        End If
    End Sub


    Private Sub MetroButton1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Ingreso_Click(sender As Object, e As EventArgs)
        If Not veces > 3 Then
            If VerificarLogin(txt_user.Text, txt_pass.Text) Then
                adentro = 1
                MsgBox("Ingreso exitoso!", MsgBoxStyle.Information, "Acceso")
                Call Limpiar()
            Else
                MsgBox("Verifique su usuario y contraseña.", vbInformation + vbOKOnly, "Error")
                veces += 1
            End If
        Else
            MsgBox("Ha excedido el número de intentos. La aplicación se cerrará.", vbCritical + vbOKOnly, "Intentos Excedidos")
            Me.Close()
        End If
    End Sub

    Private Sub btn_Cancelar_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handler wired to btn_Ingreso. On success it copies the combo's displayed company name,
    ''' trimmed, into EmpDescripcion, sets adentro to 1 and closes the form, leaving the caller to
    ''' act on adentro. On failure it clears both boxes and raises veces.
    ''' </summary>
    Private Sub btn_Ingreso_Click_1(sender As Object, e As EventArgs) Handles btn_Ingreso.Click
        If Not veces > 3 Then
            If VerificarLogin(txt_user.Text, txt_pass.Text) Then
                EmpDescripcion = cbNombreEmpresa.Text
                EmpDescripcion = EmpDescripcion.Trim()
                adentro = 1
                Me.Close()
                ' Close does not leave the method, so the boxes are still cleared after the form
                ' closes.
                Call Limpiar()
            Else
                MsgBox("Verifique su usuario y contraseña.", vbInformation + vbOKOnly, "Error")
                Call Limpiar()
                veces += 1
            End If
        Else
            MsgBox("Ha excedido el número de intentos. La aplicación se cerrará.", vbCritical + vbOKOnly, "Intentos Excedidos")
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Looks up the user by DESUSUARIO through a parameter and compares the typed password with the
    ''' stored one. It returns True only for an existing user whose password matches, after setting
    ''' UsuCodigo and UsuDescripcion. An unknown user, a wrong password or any exception gives
    ''' False.
    ''' </summary>
    Private Function VerificarLogin(usuario As String, password As String) As Boolean

        cnn = ser.Abrir()

        Dim sel As SqlCommand = New SqlCommand("SELECT CODUSUARIO,  RTRIM(DESUSUARIO) AS DESUSUARIO , RTRIM(PASSUSUARIO) AS PASSUSUARIO FROM USUARIO WHERE DESUSUARIO = @usuario ", cnn)

        sel.Parameters.AddWithValue("@usuario", usuario)


        Try
            Dim myReader As SqlDataReader = sel.ExecuteReader
            ' Only the first returned row is compared. If several rows share the user name, the
            ' others are ignored.
            If myReader.HasRows Then
                myReader.Read()

                ' The query right-trims PASSUSUARIO, so stored trailing spaces are ignored, but a
                ' typed trailing space makes the comparison fail.
                If password.ToString() = myReader("PASSUSUARIO").ToString() Then
                    UsuCodigo = myReader("CODUSUARIO").ToString()
                    UsuDescripcion = myReader("DESUSUARIO").ToString()
                    Return True
                Else

                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Error al intentar conectar con la base de datos: " & ex.Message, vbCritical + vbOKOnly, "Error")
            Return False
        Finally
            ' Finally runs after each Return above, so the connection from ser.Abrir is closed on
            ' every path.
            cnn.Close()
        End Try


    End Function

    Private Sub btn_Cancelar_Click_1(sender As Object, e As EventArgs) Handles btn_Cancelar.Click
        Me.Close()
    End Sub

    Private Sub txt_user_Click(sender As Object, e As EventArgs) Handles txt_user.Click

    End Sub

    Private intentoAcceso As Integer
    ''' <summary>
    ''' Compares the hashes of user and password with the values from Fn.Utils.ReadExtras. And
    ''' evaluates both hashes even when the first one differs. Returning Nothing gives False to a
    ''' Boolean caller, so success shows only through adentro. A failure while intentoAcceso is
    ''' already 2 closes the form.
    ''' </summary>
    Function Ingresar(user As String, passw As String) As Boolean
        Dim varios As Fn.Utils.extras = Fn.Utils.ReadExtras()
        If Fn.Utils.HashText(user) = varios.varios.u And Fn.Utils.HashText(passw) = varios.varios.p Then
            adentro = 1
            Me.Close()
        Else
            If intentoAcceso = 2 Then
                Me.Close()
            End If
            txt_pass.Text = ""
            txt_user.Text = ""
            intentoAcceso += 1
        End If
        Return Nothing
    End Function

    Private Sub txt_pass_Click(sender As Object, e As EventArgs) Handles txt_pass.Click

    End Sub

    Private Sub txt_user_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_user.KeyPress
        Dim Key As Short

        Key = Asc(e.KeyChar)
        ' InStr returns 0 for a character missing from StringCadena, and CBool(0) is False. Key
        ' then becomes 0, so the keystroke is marked handled and never reaches the box.
        If Not CBool(InStr(StringCadena, Chr(Key))) Then
            Key = 0
        Else
            If Key = 13 Then
                txt_pass.Focus()
            End If
        End If
        If Key = 0 Then
            e.Handled = True

        End If
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

    End Sub

    Private Sub MetroLabel2_Click(sender As Object, e As EventArgs) Handles MetroLabel2.Click

    End Sub

    ''' <summary>
    ''' No filtering happens here: Key is 0 only for a NUL character. Enter moves focus to
    ''' btn_Ingreso, so a second Enter presses it.
    ''' </summary>
    Private Sub txt_pass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_pass.KeyPress
        Dim Key As Short

        Key = Asc(e.KeyChar)

        If Key = 13 Then
            btn_Ingreso.Focus()
        End If


        If Key = 0 Then
            e.Handled = True

        End If
    End Sub
End Class
