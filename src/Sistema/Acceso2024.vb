' Prompts for a user name and password and checks them against hashed values read through
' Utils.ReadExtras. A match sets the shared adentro flag to 1 and closes the form. Each mismatch
' clears both boxes and counts toward a limit of three failed tries. Enter and the arrow keys move
' focus around the user box, password box, accept button and cancel button.
Imports Funcion
Imports System.Security.Cryptography
Imports Fn
Imports FacturacionElectronica
Imports Newtonsoft.Json.Linq

Public Class Acceso2024
    ''' <summary>
    ''' Counts failed attempts, starting at 0, for the life of this form instance only.
    ''' </summary>
    Dim intentoAcceso As Integer

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Class1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Hashes both inputs and accepts only when both equal the stored values. Because And is not
    ''' short-circuiting, both sides are always evaluated. The function returns False on every path,
    ''' so success shows only through adentro. Example: failures with the counter at 0 and 1 just
    ''' clear the boxes, and the third failure sees 2 and closes the form.
    ''' </summary>
    Public Function Ingresar(user As String, passw As String) As Boolean
        Dim extra As Utils.extras = Utils.ReadExtras

        If (Utils.HashText(user) = extra.varios.u) And (Utils.HashText(passw) = extra.varios.p) Then


            adentro = 1
            Me.Close()


        Else
            If (intentoAcceso = 2) Then
                Me.Close()
            End If
            txt_pass.Text = ""
            txt_user.Text = ""
            intentoAcceso = intentoAcceso + 1


        End If

        Return False
    End Function

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles txt_user.TextChanged

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btn_aceptar.Click
        ' The inputs are trimmed, so leading or trailing spaces are never part of the hashed text.
        Ingresar(txt_user.Text.Trim, txt_pass.Text.Trim)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btn_cancelar.Click
        Me.Close()
    End Sub

    Private Sub txt_user_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_user.KeyPress
        Dim KeyAscii As Short = Microsoft.VisualBasic.Asc(e.KeyChar)

        ' Key code 13 is Enter, which moves to the password box instead of submitting.
        If KeyAscii = 13 Then
            txt_pass.Focus()
        End If
    End Sub

    Private Sub txt_pass_TextChanged(sender As Object, e As EventArgs) Handles txt_pass.TextChanged

    End Sub

    Private Sub txt_pass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_pass.KeyPress
        Dim KeyAscii As Short = Microsoft.VisualBasic.Asc(e.KeyChar)
        If KeyAscii = 13 Then
            btn_aceptar.Focus()
        End If

    End Sub

    Private Sub txt_user_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_user.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                btn_cancelar.Focus()
            Case Keys.Down
                txt_pass.Focus()
        End Select
    End Sub

    Private Sub txt_pass_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_pass.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                txt_user.Focus()
            Case Keys.Down
                btn_aceptar.Focus()
        End Select
    End Sub

    Private Sub btn_aceptar_KeyDown(sender As Object, e As KeyEventArgs) Handles btn_aceptar.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                txt_pass.Focus()
            Case Keys.Down
                btn_cancelar.Focus()
        End Select
    End Sub

    Private Sub btn_cancelar_KeyDown(sender As Object, e As KeyEventArgs) Handles btn_cancelar.KeyDown
        Select Case e.KeyCode
            Case Keys.Up
                txt_user.Focus()
            Case Keys.Down
                btn_aceptar.Focus()
        End Select
    End Sub
End Class
