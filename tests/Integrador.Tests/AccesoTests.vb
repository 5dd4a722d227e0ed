Imports FacturacionElectronica
Imports Sistema

''' <summary>
''' The start (Module1.Main), the login (Acceso), the main window (MdiIntegrador), against the
''' SQL Server stand-in with the sample rows of db/ejemplo.sql.
''' </summary>
<Collection("BD")>
Public Class AccesoTests
    Private ReadOnly bd As BaseDeDatos

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the sample rows are reloaded and the login
    ''' globals reset each time; left over, an adentro of 1 or a company name from an earlier test
    ''' would make later assertions depend on test order.
    ''' </summary>
    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
        DatosDeEjemplo(bd)
        ' adentro is the value the login sets to 1 on success and leaves at 0 on failure, so every
        ' test starts from 0.
        Module1.adentro = 0
        Module1.EmpDescripcion = Nothing
    End Sub

    ''' <summary>Runs Main from the folder given (where the INTE_* files are read), logging in as ADMIN.</summary>
    Private Shared Function CorrerMain(carpeta As String) As Icon
        ' Main looks for the INTE_* files relative to the working folder, so the folder passed in
        ' decides which branding Main finds; the change stays in effect for later tests in the
        ' process.
        Environment.CurrentDirectory = carpeta
        Dim iconoLogin As Icon = Nothing
        ' Main blocks in its own message loop, so the login is driven from a WinForms timer whose
        ' ticks run inside that loop every 300 ms.
        Dim reloj As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler reloj.Tick, Sub()
                                   ' Only a modal Acceso is taken, so a login form another test
                                   ' left open is not filled in by mistake.
                                   Dim login As Acceso = Application.OpenForms.OfType(Of Acceso).FirstOrDefault(Function(f) f.Modal)
                                   ' iconoLogin also works as a done-once flag: the first tick
                                   ' that sees the visible login captures its icon and submits the
                                   ' credentials, and later ticks skip this branch.
                                   If login IsNot Nothing AndAlso login.Visible AndAlso iconoLogin Is Nothing Then
                                       iconoLogin = login.Icon
                                       login.txt_user.Text = "ADMIN"
                                       login.txt_pass.Text = "1234"
                                       login.btn_Ingreso.PerformClick()
                                   ElseIf Module1.FormPrincipal IsNot Nothing AndAlso Module1.FormPrincipal.Visible Then
                                       ' Once the main window is visible, the timer is stopped and
                                       ' ExitThread ends the message loop, so Main returns to the
                                       ' test.
                                       reloj.Stop()
                                       Application.ExitThread()
                                   End If
                               End Sub
        ' Started before Main, so the first tick is already queued when Main's loop begins
        ' pumping.
        reloj.Start()
        Module1.Main()
        ' Stays Nothing if no visible modal login was ever seen, and the caller's Width check then
        ' throws.
        Return iconoLogin
    End Function

    <Fact>
    Sub MainAbreElLoginYMuestraLaVentanaPrincipalConLaMarca()
        ' The INTE_* files are read from the working folder, as where the start command runs.
        Dim iconoLogin As Icon = CorrerMain(AppDomain.CurrentDomain.BaseDirectory)

        ' Checks the icon the login window carried, captured by the timer before the credentials
        ' were sent.
        Assert.Equal(16, iconoLogin.Width)
        Assert.Equal(1, Module1.adentro)
        Assert.Equal("EMPRESA DEMO S.A.", Module1.EmpDescripcion)
        ' The window shown is the one Main styled: background image and icon from the INTE_ files.
        Assert.Same(Module1.MDI, Module1.FormPrincipal)
        ' An image with Stretch layout and a back colour other than FloralWhite mark the branded
        ' path; the next test shows FloralWhite when the brand image is absent.
        Assert.NotNull(Module1.FormPrincipal.BackgroundImage)
        Assert.Equal(ImageLayout.Stretch, Module1.FormPrincipal.BackgroundImageLayout)
        Assert.NotEqual(Drawing.Color.FloralWhite, Module1.FormPrincipal.BackColor)
    End Sub

    <Fact>
    Sub MainSinLaImagenDeLaMarcaIgualCreaSusAyudantes()
        ' Cleared first so that the NotNull checks prove Main itself creates the helpers, not an
        ' earlier test.
        Module1.funcion = Nothing
        Module1.informe = Nothing
        Module1.cadenas = Nothing
        ' A new folder under the temp path, named by a GUID, holds no INTE_* files, so Main takes
        ' the path without the brand image.
        CorrerMain(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName)

        Assert.Equal(Drawing.Color.FloralWhite, Module1.FormPrincipal.BackColor)
        Assert.NotNull(Module1.funcion)
        Assert.NotNull(Module1.informe)
        Assert.NotNull(Module1.cadenas)
    End Sub

    <Fact>
    Sub LaClaveCorrectaEntraConLaEmpresaElegida()
        ' Shown without Main, so the form loads the companies from the database itself; the sample
        ' rows give one company, code 1, selected by default.
        Dim login As New Acceso
        login.Show()
        Assert.Equal("EMPRESA DEMO S.A.", login.cbNombreEmpresa.Text)
        Assert.Equal(1, CInt(login.cbNombreEmpresa.SelectedValue))
        login.txt_user.Text = "ADMIN"
        login.txt_pass.Text = "1234"
        login.btn_Ingreso.PerformClick()
        Assert.Equal(1, Module1.adentro)
        Assert.Equal("EMPRESA DEMO S.A.", Module1.EmpDescripcion)
        Assert.Equal("ADMIN", Module1.UsuDescripcion)
        ' The password is checked, not kept in a global.
        Assert.Null(Module1.UsuPassword)
        ' A successful login hides the form rather than leaving it on screen.
        Assert.False(login.Visible)
    End Sub

    <Fact>
    Sub LaClaveErroneaLimpiaCuentaYAlCuartoIntentoCierra()
        Dim login As New Acceso
        login.Show()
        ' Dialogos records each message box as "title: text" in Vistos and closes it, so the
        ' failures do not block the test.
        Using cajas As New Dialogos()
            ' Each wrong password clears both boxes and keeps the form open.
            For intento As Integer = 1 To 3
                login.txt_user.Text = "ADMIN"
                login.txt_pass.Text = "9999"
                login.btn_Ingreso.PerformClick()
                Assert.Equal("", login.txt_user.Text)
                Assert.Equal("", login.txt_pass.Text)
                Assert.True(login.Visible)
            Next
            ' The fourth attempt carries the right password yet is refused: Vistos ends with the
            ' limit message and adentro stays 0, so the count is checked before the credentials.
            login.txt_user.Text = "ADMIN"
            login.txt_pass.Text = "1234"
            login.btn_Ingreso.PerformClick()
            Assert.Equal({"Error: Verifique su usuario y contraseña.", "Error: Verifique su usuario y contraseña.", "Error: Verifique su usuario y contraseña.",
                          "Intentos Excedidos: Ha excedido el número de intentos. La aplicación se cerrará."}, cajas.Vistos)
        End Using
        Assert.False(login.Visible)
        Assert.Equal(0, Module1.adentro)
    End Sub

    <Fact>
    Sub ElUsuarioSoloAceptaLosCaracteresDeLaLista()
        Dim login As New Acceso
        login.Show()
        ' Tecla reports whether the key press was accepted: letters, ñ included, pass and the
        ' apostrophe is rejected.
        Assert.True(Tecla(login.txt_user, "A"c))
        Assert.True(Tecla(login.txt_user, "ñ"c))
        Assert.False(Tecla(login.txt_user, "'"c))
        login.Close()
    End Sub

    <Fact>
    Sub SinBaseDeDatosMuestraElMensajeDeConexion()
        Dim ajustes = LeerAjustes()
        Dim conexion As String = ajustes("ConnectionStrings")("Conect").ToString()
        Dim puerto As Integer = BaseDeDatos.PuertoLibre()
        ajustes("ConnectionStrings")("Conect") = "Data Source=127.0.0.1," & puerto & ";Initial Catalog=INTEGRADOR;User ID=sa;Password=x;Connect Timeout=3"
        GuardarAjustes(ajustes)
        ' The Finally puts the original string back even when an assertion fails, because the
        ' later tests of the collection connect through the same file.
        Try
            Using cajas As New Dialogos()
                Dim login As New Acceso
                login.Show()
                Assert.Equal({"Acceso: No se pudo realizar la Conexión." & vbCrLf & "Verifique el Servidor."}, cajas.Vistos)
                ' Without a connection the company combo is left with no data source.
                Assert.Null(login.cbNombreEmpresa.DataSource)
                login.Close()
            End Using
        Finally
            ajustes("ConnectionStrings")("Conect") = conexion
            GuardarAjustes(ajustes)
        End Try
    End Sub

    <Fact>
    Sub LaVentanaPrincipalMuestraLaEmpresaYAbreSusFormularios()
        Dim mdi As New MdiIntegrador
        mdi.Show()
        Assert.Equal("EMPRESA DEMO S.A.", mdi.MetroLink4.Text)
        Assert.StartsWith("Elrivo - Integrador FE - Versión: ", mdi.MetroLabel1.Text)

        ' Mono asks the window manager for the state of a shown window (Xvfb has none), so the
        ' buttons are checked on a window not shown yet.
        Dim ventana As New MdiIntegrador
        ' A new MdiIntegrador starts maximized; MetroButton2 toggles between maximized and normal
        ' and MetroButton1 minimizes.
        Assert.Equal(FormWindowState.Maximized, ventana.WindowState)
        ' Evento is given the control, the name of its On* method and the event arguments.
        Evento(ventana.MetroButton2, "OnClick", EventArgs.Empty)
        Assert.Equal(FormWindowState.Normal, ventana.WindowState)
        Evento(ventana.MetroButton2, "OnClick", EventArgs.Empty)
        Assert.Equal(FormWindowState.Maximized, ventana.WindowState)
        Evento(ventana.MetroButton1, "OnClick", EventArgs.Empty)
        Assert.Equal(FormWindowState.Minimized, ventana.WindowState)
        ventana.Dispose()

        ' Dragging the picture with the left button moves the window by as much as the mouse.
        Dim inicio As Point = mdi.Location
        ' Press at (100, 50) and move to (110, 45): the window moves by the mouse's difference,
        ' +10 in X and -5 in Y.
        Evento(mdi.PictureBox1, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 50, 0))
        Evento(mdi.PictureBox1, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 110, 45, 0))
        Evento(mdi.PictureBox1, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 110, 45, 0))
        ' After the button is released, a move with no button must not drag the window, so the
        ' location stays at start plus (10, -5).
        Evento(mdi.PictureBox1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 200, 200, 0))
        Assert.Equal(New Point(inicio.X + 10, inicio.Y - 5), mdi.Location)

        mdi.IniciarProcesoToolStripMenuItem.PerformClick()
        mdi.TiempoDeEsperaParaEnvíosToolStripMenuItem.PerformClick()
        mdi.ConfiguraciónKudeToolStripMenuItem.PerformClick()
        mdi.CambioDeContraseñaToolStripMenuItem.PerformClick()
        ' Only visible forms are listed by type name, so disposed or hidden forms are not counted.
        Dim abiertos = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).Select(Function(f) f.GetType().Name).ToList()
        Assert.Contains("IntegradorFe", abiertos)
        Assert.Contains("TiempoEspera", abiertos)
        Assert.Contains("ConfiguracfionKude", abiertos)
        Assert.Contains("ConfiguracfionContraseña", abiertos)

        ' The close button ends the application: every window closes.
        mdi.MetroButton3.PerformClick()
        ' DoEvents lets the pending close messages run before the check.
        Application.DoEvents()
        Assert.Empty(Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible))
    End Sub
End Class

''' <summary>
''' The hash login (Acceso.Ingresar, Acceso2024) against extras.varios.u and .p of the settings, the
''' generator of those hashes (ConfiguracfionContraseña) and the log window (frmLog).
''' </summary>
<Collection("BD")>
Public Class AccesoHashTests
    Implements IDisposable

    ''' <summary>
    ''' Snapshot of the settings file taken when the instance is built; Dispose writes it back
    ''' because the constructor overwrites u and p.
    ''' </summary>
    Private ReadOnly original As String = IO.File.ReadAllText(ArchivoAjustes)

    ''' <summary>
    ''' Stores the hashes of a known user and password under extras.varios, the pair both Ingresar
    ''' and Acceso2024 are checked against.
    ''' </summary>
    Public Sub New()
        Dim ajustes = LeerAjustes()
        ajustes("extras")("varios")("u") = Fn.Utils.HashText("soporte")
        ajustes("extras")("varios")("p") = Fn.Utils.HashText("clave")
        GuardarAjustes(ajustes)
        Module1.adentro = 0
    End Sub

    ''' <summary>
    ''' Restores the settings text exactly as it was read, so the next test class sees the original
    ''' u and p.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.WriteAllText(ArchivoAjustes, original)
    End Sub

    <Fact>
    Sub AccesoIngresarEntraConElHashDeLosAjustes()
        Dim login As New Acceso
        login.Show()
        ' Ingresar takes user and password as arguments, without going through the text boxes.
        login.Ingresar("soporte", "clave")
        Assert.Equal(1, Module1.adentro)
        Assert.False(login.Visible)
    End Sub

    <Fact>
    Sub AccesoIngresarCierraAlTercerFallo()
        Dim login As New Acceso
        login.Show()
        ' The user name is not the password.
        login.Ingresar("soporte", "soporte")
        Assert.True(login.Visible)
        ' Three failures in all: the form stays after the first two and hides on the third, with
        ' adentro still 0.
        login.Ingresar("x", "x")
        Assert.True(login.Visible)
        login.Ingresar("x", "x")
        Assert.False(login.Visible)
        Assert.Equal(0, Module1.adentro)
    End Sub

    <Fact>
    Sub Acceso2024LimpiaLasCajasYCierraAlTercerFallo()
        Dim login As New Acceso2024
        login.Show()
        For intento As Integer = 1 To 2
            login.txt_user.Text = "soporte"
            login.txt_pass.Text = "soporte"
            login.btn_aceptar.PerformClick()
            Assert.Equal("", login.txt_user.Text)
            Assert.Equal("", login.txt_pass.Text)
            Assert.True(login.Visible)
        Next
        ' The boxes are already empty, and this third press counts as the third failure.
        login.btn_aceptar.PerformClick()
        Assert.False(login.Visible)
        Assert.Equal(0, Module1.adentro)

        Dim otro As New Acceso2024
        otro.Show()
        ' A user name with spaces around it still logs in, so it is trimmed before the comparison.
        otro.txt_user.Text = " soporte "
        otro.txt_pass.Text = "clave"
        otro.btn_aceptar.PerformClick()
        Assert.Equal(1, Module1.adentro)
        Assert.False(otro.Visible)
    End Sub

    <Fact>
    Sub GenerarMuestraElSha256DelUsuarioYDeLaClave()
        Dim f As New ConfiguracfionContraseña
        f.Show()
        ' Ctl looks the controls up by name on the form.
        Ctl(Of TextBox)(f, "Txtusu").Text = "soporte"
        Ctl(Of TextBox)(f, "txtPass").Text = "1234"
        Ctl(Of Button)(f, "btn_Grabar").PerformClick()
        ' The user's hash in the generator must equal HashText, which ties what it shows to what
        ' the login compares.
        Assert.Equal(Fn.Utils.HashText("soporte"), Ctl(Of TextBox)(f, "MetroTextBox1").Text)
        ' The password hash is compared with a fixed 64-character lowercase hex string, that is 32
        ' bytes.
        Assert.Equal("03ac674216f3e15c761ee1a5e255f067953623c8b388b4459e13f978d7c846f4", Ctl(Of TextBox)(f, "txtpasssha256").Text)
        f.Close()
    End Sub

    <Fact>
    Sub FrmLogSeAbreConSuCajaDeLog()
        Dim f As New frmLog
        f.Show()
        ' The log box must be a direct child of the form and read-only.
        Assert.Contains(f.txt_Log, f.Controls.Cast(Of Control))
        Assert.True(f.txt_Log.ReadOnly)
        f.Close()
    End Sub
End Class
