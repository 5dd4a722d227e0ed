' Main MDI shell window: it starts maximized, shows the company name from the EMPRESA table and
' the running executable's product version, and opens child forms from menu items. The title-bar
' buttons go through shared public helpers to close, toggle or minimize. Dragging PictureBox1 with
' the left button moves the window, using the offset captured on mouse down. AbreForm first checks
' the open MDI children so an already-open form is focused instead of shown twice. When a form it
' opened closes, focus goes back to the menu strip.
Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json.Linq
Imports MetroFramework

Public Class MdiIntegrador
    Public funcion As Funcion.Funcion
    ' Variable para almacenar la posición del mouse cuando se hace clic en el PictureBox
    Private mouseX As Integer
    Private mouseY As Integer
    ''' <summary>
    ''' True only between a left-button MouseDown and the next MouseUp; it gates window movement in
    ''' MouseMove.
    ''' </summary>
    Private isDragging As Boolean = False
    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Me.WindowState = FormWindowState.Maximized
        ' Created here so the Load handler can query the database.
        funcion = New Funcion.Funcion()
        ' Agrega cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub MdiIntegrador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any failure here, including the query, is swallowed, so the link and label keep their
        ' designer text.
        Try
            MetroLink4.Text = funcion.ExecuteScalar("SELECT NOMCONTRIBUYENTE FROM EMPRESA")
            ''Version del Sis
            Dim version As String = FileVersionInfo.GetVersionInfo(Application.ExecutablePath).ProductVersion
            MetroLabel1.Text = "Elrivo - Integrador FE - Versión: " & version
        Catch ex As Exception
        End Try

    End Sub
    Public Sub CambiarFondoSegunCondicion()

    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs)
        ' Minimizar el formulario
        MinimizarFormulario()
    End Sub
    Public Sub CerrarAplicacion()
        Application.Exit()
    End Sub
    Public Sub MinimizarFormulario()
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Public Sub CambiarTamaño(ancho As Integer, alto As Integer)
        Me.Size = New System.Drawing.Size(ancho, alto)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        ' Cerrar el formulario
        CerrarAplicacion()
    End Sub
    Private Sub Button2_Click(sender As Object, e As EventArgs)
        ' Alternar entre normal y maximizado
        AlternarTamaño()
    End Sub

    ''' <summary>
    ''' Toggles between maximized and normal; a minimized window goes to maximized.
    ''' </summary>
    Public Sub AlternarTamaño()
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
    End Sub

    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub

    Private Sub PictureBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDown
        ' Iniciar el arrastre solo si se hace clic con el botón izquierdo del mouse
        If e.Button = MouseButtons.Left Then
            isDragging = True
            mouseX = e.X
            mouseY = e.Y
        End If
    End Sub

    Private Sub PictureBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseMove
        ' Verificar si el mouse se movió y se está arrastrando
        If isDragging Then
            ' The offset is taken from the grab point: with a grab at (10,5) and a move to (14,3),
            ' the window shifts 4 right and 2 up. The PictureBox moves with the form, so the
            ' cursor ends up near the grab point again and the offsets don't pile up.
            Me.Left += e.X - mouseX
            Me.Top += e.Y - mouseY
        End If
    End Sub

    Private Sub PictureBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseUp
        ' Detener el arrastre cuando se suelta el botón del mouse
        isDragging = False
    End Sub
    ''' <summary>
    ''' Scans the current MDI children and compares each Name to the new form's Name with Is. On a
    ''' match it discards the new instance and focuses the open one. Otherwise it hooks FormClosed,
    ''' shows the form in normal state and repaints the shell.
    ''' </summary>
    Public Sub AbreForm(formulario As MetroFramework.Forms.MetroForm)
        Dim veces As Integer
        Dim fmdi As Form
        For veces = 0 To Me.MdiChildren.Length - 1
            fmdi = Me.MdiChildren(veces)
            If fmdi.Name Is formulario.Name Then
                ' The new instance was never shown, so it is disposed before the open child is
                ' focused.
                formulario.Dispose()
                fmdi.Focus()
                Exit Sub
            End If
        Next
        ' Lets any closed child return keyboard focus to the menu.
        AddHandler formulario.FormClosed, AddressOf Formulario_FormClosed
        formulario.WindowState = FormWindowState.Normal
        formulario.Show()
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Activates the shell and puts the menu strip in focus so keyboard navigation resumes after a
    ''' child closes.
    ''' </summary>
    Public Sub Formulario_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Establecer el menú como elemento activo
        Me.Activate()
        Me.ActiveControl = MenuStrip1
        Me.Refresh()
        MenuStrip1.Focus() ' Opcional, si deseas darle el foco al menú
    End Sub
    Private Sub IniciarProcesoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IniciarProcesoToolStripMenuItem.Click

        ' The period read from the JSON config is passed to the IntegradorFe constructor.
        Dim periodo As Integer = Fn.Utils.ReadJsonConfig_periodo
        Dim FormularioEmpresas As New IntegradorFe(periodo)
        AbreForm(FormularioEmpresas)


    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

    End Sub

    ''' <summary>
    ''' Loads the image from disk and stretches it to fit PictureBox1; a missing file only shows a
    ''' message and leaves the current image.
    ''' </summary>
    Public Sub CambiarImagenEnPictureBox(rutaImagen As String)
        If System.IO.File.Exists(rutaImagen) Then
            PictureBox1.Image = New Bitmap(rutaImagen)
            PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
        Else
            MsgBox("La imagen no se encuentra.")
        End If
    End Sub
    Private Sub Button1_Click_1(sender As Object, e As EventArgs)

        CerrarAplicacion()

    End Sub
    Private Sub Button2_Click_1(sender As Object, e As EventArgs)

        AlternarTamaño()

    End Sub
    Private Sub Button3_Click_1(sender As Object, e As EventArgs)

        MinimizarFormulario()

    End Sub

    ''' <summary>
    ''' MetroButton3, 2 and 1 are wired to close, toggle size and minimize.
    ''' </summary>
    Private Sub MetroButton3_Click(sender As Object, e As EventArgs) Handles MetroButton3.Click
        CerrarAplicacion()

    End Sub

    Private Sub MetroButton2_Click(sender As Object, e As EventArgs) Handles MetroButton2.Click
        AlternarTamaño()
    End Sub

    Private Sub MetroButton1_Click(sender As Object, e As EventArgs) Handles MetroButton1.Click
        MinimizarFormulario()
    End Sub

    Private Sub TiempoDeEsperaParaEnvíosToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TiempoDeEsperaParaEnvíosToolStripMenuItem.Click
        Dim FormularioEmpresas As New TiempoEspera
        AbreForm(FormularioEmpresas)
    End Sub

    Private Sub ConfiguraciónKudeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ConfiguraciónKudeToolStripMenuItem.Click
        Dim FormularioEmpresas As New ConfiguracfionKude
        AbreForm(FormularioEmpresas)
    End Sub

    ''' <summary>
    ''' Once shown, the menu strip takes focus first.
    ''' </summary>
    Private Sub MdiIntegrador_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Establecer el menú como elemento activo
        Me.Activate()
        Me.ActiveControl = MenuStrip1
    End Sub
    ''' <summary>
    ''' Hovering the menu re-activates the shell, even while a child window has focus.
    ''' </summary>
    Private Sub MenuStrip1_MouseEnter(sender As Object, e As EventArgs) Handles MenuStrip1.MouseEnter
        ' Cuando el mouse entra en el área del menú
        Me.Activate()
        Me.ActiveControl = MenuStrip1
    End Sub
    Private Sub CambioDeContraseñaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CambioDeContraseñaToolStripMenuItem.Click

        Dim FormularioContraseña As New ConfiguracfionContraseña
        AbreForm(FormularioContraseña)

    End Sub

    Private Sub TimerActualizaEstadistica_Tick(sender As Object, e As EventArgs) Handles TimerActualizaEstadistica.Tick

    End Sub

    Private Sub MetroLink4_Click(sender As Object, e As EventArgs) Handles MetroLink4.Click

    End Sub
End Class
