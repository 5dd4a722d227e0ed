Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' Helpers for driving the program's forms in tests: the modal boxes they open, their controls and
''' events, the sample rows of db/ejemplo.sql, and appsettings.json beside the test assembly.
''' </summary>
Public Module Formularios

    Public ReadOnly ArchivoAjustes As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "appsettings.json")

    Public Function Ctl(Of T As Control)(f As Control, nombre As String) As T
        Return CType(f.Controls.Find(nombre, True)(0), T)
    End Function

    ''' <summary>Raises a control's event as Windows does (On&lt;Event&gt;), so the form's Handles run.</summary>
    Public Sub Evento(control As Control, metodo As String, e As EventArgs)
        control.GetType().GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(control, {e})
    End Sub

    ''' <summary>Types one key into the box; True when the form let it through (not Handled).</summary>
    Public Function Tecla(caja As Control, c As Char) As Boolean
        Dim e As New KeyPressEventArgs(c)
        Evento(caja, "OnKeyPress", e)
        Return Not e.Handled
    End Function

    Public Function LeerAjustes() As JObject
        Return JObject.Parse(File.ReadAllText(ArchivoAjustes))
    End Function

    Public Sub GuardarAjustes(json As JObject)
        File.WriteAllText(ArchivoAjustes, json.ToString())
    End Sub

    ''' <summary>Company 1, user ADMIN/1234 and the service URL, as in db/ejemplo.sql.</summary>
    Public Sub DatosDeEjemplo(bd As BaseDeDatos, Optional url As String = "http://127.0.0.1:1/ws/")
        bd.Ejecutar("DELETE FROM EMPRESA WHERE CODEMPRESA = 1")
        bd.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE) VALUES (1, 'EMPRESA DEMO S.A.', '80000001-3')")
        bd.Ejecutar("DELETE FROM USUARIO WHERE CODUSUARIO = 1")
        bd.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, PASSUSUARIO, USUGRA, CODEMPRESA) VALUES (1, 'ADMIN', '1234', 'ADMIN', 1)")
        bd.Ejecutar("DELETE FROM VENTASCONFIG WHERE CODCONFIG = 1")
        bd.Ejecutar("INSERT INTO VENTASCONFIG (CODCONFIG, CODEMPRESA, FAC_URL, FAC_URL3) VALUES (1, 1, '" & url & "', '" & url & "')")
    End Sub
End Module

''' <summary>
''' Answers the modal boxes (MsgBox, InputBox, dialogs) a form opens while the test drives it, from a
''' timer on the test's thread: each box is noted as "title: text", then handed to the test's answer
''' or, without one, closed with OK.
''' </summary>
Public Class Dialogos
    Implements IDisposable

    Public ReadOnly Vistos As New List(Of String)
    Private ReadOnly reloj As New Windows.Forms.Timer With {.Interval = 200}
    Private ReadOnly responder As Action(Of Form)
    Private ReadOnly atendidos As New HashSet(Of Form)

    Sub New(Optional responder As Action(Of Form) = Nothing)
        Me.responder = responder
        AddHandler reloj.Tick, AddressOf Revisar
        reloj.Start()
    End Sub

    Private Sub Revisar(sender As Object, e As EventArgs)
        For Each caja As Form In Application.OpenForms.Cast(Of Form).ToList()
            If caja.Modal AndAlso caja.Visible AndAlso atendidos.Add(caja) Then
                Dim texto As FieldInfo = caja.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Vistos.Add(caja.Text & ": " & If(texto IsNot Nothing, texto.GetValue(caja), String.Join(" ", caja.Controls.OfType(Of Label).Select(Function(l) l.Text))))
                If responder IsNot Nothing Then responder(caja) Else caja.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    ''' <summary>Answers an InputBox: types the text and presses its OK button.</summary>
    Public Shared Sub Escribir(caja As Form, texto As String)
        caja.Controls.OfType(Of TextBox).First().Text = texto
        CType(caja.AcceptButton, Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        reloj.Stop()
        reloj.Dispose()
    End Sub
End Class
