' A form for turning a typed user name and password into SHA-256 digests. Loading clears all four
' text boxes. While typing, both input boxes only accept characters found in StringCadena, and
' Enter moves focus forward: user name, then password, then the save button. Clicking btn_Grabar
' hashes each input as UTF-8 and writes the lowercase hex digest into its paired output box.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Public Class ConfiguracfionContraseña
#Region "Variables"

    ''' <summary>
    ''' Whitelist used by the user and password KeyPress handlers. vbBack and vbCr are included so
    ''' Backspace and Enter pass the check like ordinary characters.
    ''' </summary>
    Public StringCadena As String = """,.-; :_´ç¨Ç`+^*¡ºª!·$%&/()=?¿¡\|@#~€¬[]{}<>abcdefghijklmnñopqrstuvwxyzABCDEFGHIJKLMNÑOPQRSTUVWXYZáéíóúÁÉÍÓÚ@0123456789*" & vbBack & vbCr & " "
    ReadOnly sentFuncion As New Funcion.Funcion
    Dim veces As Integer = 1
    ReadOnly codusu As New Funcion.Funcion
    ReadOnly ImagenEncabezado As Object = New PictureBox
    ReadOnly btnMaximizar1 As Object = New PictureBox
    ReadOnly btnCerrar As Object = New PictureBox
    ReadOnly btnMinimizar As Object = New PictureBox
    ReadOnly btnMaximizar2 As Object = New PictureBox
    ReadOnly PanBtn As Object = New Panel
    ReadOnly PictureBox6 As Object = New PictureBox
    Dim intentoAcceso As Integer
    Dim b As Integer
    Private Const sSecretKey As String = "XXXXXXXX"
    Dim color1 As String
    Dim color2 As String
    Dim total As String
    Dim servidor As String
    Dim base As String
    Dim aux As String
    Dim longitud As Integer
#End Region

    Private Sub MetroLabel1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clearing here means the form always opens with empty inputs and empty digests.
        Limpiar()

    End Sub

    Private Sub Limpiar()
        txtPass.Text = ""
        txtpasssha256.Text = ""
        MetroTextBox1.Text = ""
        Txtusu.Text = ""
    End Sub

    Private Sub btn_Cancelar_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btn_Ingreso_Click_1(sender As Object, e As EventArgs) Handles btn_Grabar.Click
        ' Each result is 64 hex characters. An empty box still gets a digest, namely that of zero
        ' bytes.
        MetroTextBox1.Text = GenerarSHA256usu(Txtusu.Text)
        txtpasssha256.Text = GenerarSHA256usu(txtPass.Text)
    End Sub

    Private Sub btn_Cancelar_Click_1(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub txt_user_Click(sender As Object, e As EventArgs) Handles Txtusu.Click

    End Sub

    Public Function Ingresar(ByVal user As String, ByVal passw As String) As Boolean

    End Function

    Private Sub txt_pass_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub txt_user_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Txtusu.KeyPress
        Dim keyAscii As Short = CShort(Asc(e.KeyChar))
        ' InStr is 1-based and returns 0 when the character is absent. For example, Tab (code 9)
        ' is not in the set, so keyAscii becomes 0 and the key is dropped.
        If InStr(StringCadena, Chr(keyAscii)) = 0 Then
            keyAscii = 0
        Else
            If keyAscii = 13 Then
                txtPass.Focus()  'foco al siguiente control
            End If
        End If
        ' Zero marks a rejected key. Setting Handled stops the text box from inserting it.
        If keyAscii = 0 Then
            e.Handled = True
        End If
    End Sub


    Private Sub txt_pass_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' This handler does no whitelist check. Only Enter changes focus, and Handled is set only
        ' for a character whose code is 0.
        Dim keyAscii As Short = CShort(Asc(e.KeyChar))

        If keyAscii = 13 Then
            btn_Grabar.Focus()  'foco al siguiente control
        End If

        If keyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    Function GenerarSHA256usu(input As String) As String
        Try
            ' Crea una instancia de SHA256
            Using sha256Hash As SHA256 = SHA256.Create()
                ' Convierte la cadena de entrada en un arreglo de bytes y calcula el hash
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(input)
                Dim hash As Byte() = sha256Hash.ComputeHash(bytes)

                ' Convierte el arreglo de bytes del hash en una cadena hexadecimal
                Dim builder As New StringBuilder()
                For Each octeto As Byte In hash
                    ' "x2" pads each byte to two lowercase hex digits, so byte 10 becomes "0a".
                    builder.Append(octeto.ToString("x2"))
                Next

                Return builder.ToString()
            End Using
        Catch ex As Exception
            ' Any failure yields the text "0" instead of a 64-character digest.
            Return "0"
        End Try
    End Function

    Private Sub txtPass_Click(sender As Object, e As EventArgs) Handles txtPass.Click

    End Sub

    Private Sub TxtKudeNCE_KeyDown(sender As Object, e As KeyEventArgs)

    End Sub

    Private Sub txtPass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPass.KeyPress
        Dim keyAscii As Short = CShort(Asc(e.KeyChar))

        ' The same whitelist applies as for the user name. Enter then moves focus to btn_Grabar.
        If InStr(StringCadena, Chr(keyAscii)) = 0 Then
            keyAscii = 0
        Else
            If keyAscii = 13 Then
                btn_Grabar.Focus()  'foco al siguiente control
            End If
        End If
        If keyAscii = 0 Then
            e.Handled = True
        End If
    End Sub


End Class
