' Starts the application by reading optional KuDe settings from appsettings.json beside the
' executable and echoing them to the console. It then shows the access dialog modally. After the
' dialog closes it builds the MDI window and helper objects, and picks a background image and icon
' from the company description. Only if the dialog set adentro does it show the window and enter
' the message loop.
Imports MetroFramework
Imports Funcion
Imports FacturacionElectronica
Imports TalnoTec
Imports System.Threading
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Module Module1
    Public FormPrincipal As FacturacionElectronica.MdiIntegrador
    Public procesos As FacturacionElectronica.Procesos
    Private lockObject As New Object()
    Private runningTask_PR As Tasks.Task = Nothing
    Private runningTask_PE As Tasks.Task = Nothing
    Private timerPE As Timer
    Private timerPR As Timer
    Public boolConsultaAutomatica As Boolean
    Public EmpDescripcion As String
    Public KuDeFE As String
    Public KuDeNCE As String
    Public KuDeREM As String
    Public KuDeAFE As String
    Public UsuCodigo As String
    Public UsuDescripcion As String
    Public UsuPassword As String
    Public Entrar As Long

    ''' <summary>
    ''' Stays 0 unless the access form accepts the credentials and sets it to 1. Main reads it only
    ''' after ShowDialog returns.
    ''' </summary>
    Public adentro As Integer = 0
    Public MDI As FacturacionElectronica.MdiIntegrador
    Public funcion As Funcion.Funcion
    Public informe As TalnoTec.Informes
    Public cadenas As Funcion.Cadenas


    Sub Main()


        cargarConfiguracion()
        usarConfiguracion()

        Dim Ingresa As New Sistema.Acceso

        Ingresa.Icon = My.Resources.icono2

        Ingresa.ShowDialog()
        MDI = New FacturacionElectronica.MdiIntegrador
        funcion = New Funcion.Funcion
        informe = New TalnoTec.Informes
        cadenas = New Funcion.Cadenas
        ' InStr returns a 1-based position or 0, so any occurrence of MOLINO counts as True. A
        ' Nothing description gives 0 and takes the Else branch.
        If InStr(EmpDescripcion, "MOLINO") Then
            Try

                ' Relative file names resolve against the current working directory. A missing
                ' image or icon throws, and the Catch only changes the back color.
                MDI.BackgroundImage = New Bitmap("INTE_ralsalia.png")
                MDI.Refresh()
                MDI.BackgroundImageLayout = ImageLayout.Stretch
                MDI.Icon = New Icon("INTE_ico_ralsalia.ico")
                MDI.Refresh()
            Catch ex As Exception
                MDI.BackColor = System.Drawing.Color.Empty
            End Try
        Else
            Try

                MDI.BackgroundImage = New Bitmap("INTE_prilafen.png")
                MDI.Refresh()
                MDI.BackgroundImageLayout = ImageLayout.Stretch
                MDI.Icon = New Icon("INTE_ico_prilafen.ico")
                MDI.Refresh()
            Catch ex As Exception
                MDI.BackColor = System.Drawing.Color.FloralWhite
            End Try
        End If

        ' If the dialog closed without a match, End terminates the process immediately.
        If adentro > 0 Then
            FormPrincipal = MDI
            FormPrincipal.Show()
            ' Running without a form keeps the message loop alive even after the MDI window
            ' closes, until Application.Exit or ExitThread is called.
            Application.Run()
        Else
            End
        End If
    End Sub

    Public Sub cargarConfiguracion()
        Try
            ' Obtener la ruta del archivo appsettings.json en el directorio de salida
            Dim directoryOfAssembly As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' If the file is absent, a message box reports it and the method returns with the KuDe
            ' fields unchanged.
            Dim jsonFilePath As String = Path.Combine(directoryOfAssembly, "appsettings.json")

            ' Comprobar si el archivo existe
            If Not File.Exists(jsonFilePath) Then
                MsgBox("El archivo appsettings.json no se encuentra.", vbCritical, "Error")
                Return
            Else
                ' Leer el contenido del archivo
                Dim jsonContent As String = File.ReadAllText(jsonFilePath)

                ' Parsear el contenido JSON
                Dim jsonObject As JObject = JObject.Parse(jsonContent)

                ' Acceder a los valores dentro de ApiSettings
                If jsonObject.SelectToken("ApiSettings") IsNot Nothing Then
                    ' Each of the four keys is optional and copied as text. An absent key leaves
                    ' its field at its previous value, which is Nothing on first use.
                    Dim apiSettings As JObject = jsonObject("ApiSettings")
                    If apiSettings.SelectToken("KudeFE") IsNot Nothing Then
                        KuDeFE = apiSettings("KudeFE").ToString
                    End If

                    If apiSettings.SelectToken("KudeNCE") IsNot Nothing Then
                        KuDeNCE = apiSettings("KudeNCE").ToString
                    End If

                    If apiSettings.SelectToken("KudeREM") IsNot Nothing Then
                        KuDeREM = apiSettings("KudeREM").ToString
                    End If

                    If apiSettings.SelectToken("KudeAFE") IsNot Nothing Then
                        KuDeAFE = apiSettings("KudeAFE").ToString
                    End If

                End If

                ' Indicar que la configuración ha sido cargada correctamente
                Console.WriteLine("Configuración cargada correctamente.")
            End If
        Catch ex As FileNotFoundException
            ' These handlers only write to the console, so startup continues with whatever fields
            ' were set before the failure.
            Console.WriteLine("Error: El archivo no se encuentra.")
        Catch ex As JsonReaderException
            Console.WriteLine("Error: El archivo JSON no está bien formado.")
        Catch ex As Exception
            Console.WriteLine("Error inesperado: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Concatenating a Nothing field yields an empty string, so unset values print as blank after
    ''' their label.
    ''' </summary>
    Public Sub usarConfiguracion()
        'Configuraciones FE
        Console.WriteLine("KuDe FE: " & KuDeFE)
        Console.WriteLine("KuDe NCE: " & KuDeNCE)
        Console.WriteLine("KuDe REM: " & KuDeREM)
        Console.WriteLine("KuDe AFE: " & KuDeAFE)
    End Sub
End Module
