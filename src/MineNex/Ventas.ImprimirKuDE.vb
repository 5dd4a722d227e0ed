Imports System.IO
Partial Public Class Ventas
    ''' <summary>
    ''' The default printer to put back, kept while a print's restore timer is still pending.
    ''' </summary>
    Private Shared impresoraOriginal As String

    ''' <summary>
    ''' Returns "" after printing or after an error already shown to the user, "ERROR" when the
    ''' printer is invalid, and a message when no document is stored. With cantidad at its default
    ''' of 0, nothing prints.
    ''' </summary>
    Public Function Imprimir_kuDE(codigo As Long, CodEmpresa As Integer, Direccion As String, Impresora As String, codtipomov As Short, Optional cantidad As Integer = 0) As String
        Dim NombreImpresora As String
        Dim copia As Integer
        Dim print As Printing.PrinterSettings
        Dim Path = Direccion + "\CarpetaPDF"
        If codtipomov = 2 Then
            cantidad = cantidad
        ElseIf codtipomov = 1 Then
            cantidad = cantidad
        ElseIf codtipomov = 3 Then
            cantidad = cantidad
        ElseIf codtipomov = 4 Then
            cantidad = cantidad
        End If
        Dim kude As String
        print = New System.Drawing.Printing.PrinterSettings()
        ' A new PrinterSettings holds the current default printer, kept here so every exit path
        ' can restore it. While an earlier print's restore is pending, the current default is
        ' that print's target, so the default that print kept is taken instead.
        NombreImpresora = If(impresoraOriginal, print.PrinterName)
        print = Nothing
        Threading.Thread.Sleep(50)
        Try
            kude = funcion.Descripcion_Tabla("KUDE", tablamov(codtipomov), campoCodmov(codtipomov), codigo, CodEmpresa)
            ' An empty result or "0" is treated as no stored document.
            If kude = "" Or kude = "0" Then
                Return "Incoveniente con el Comprobante. Comuniquese con el Adminsitrador"
            Else
                If Not Directory.Exists(Path) Then
                    Directory.CreateDirectory(Path)
                End If
                ' The name is unique to the second. It is written for the first copy only and every
                ' copy prints it, since the viewer started for a copy still holds it open.
                Dim file As String = Path + "\Temp_" + Now.ToShortDateString.Replace("/", "") + "_" + CStr(Now.Hour) + CStr(Now.Minute) + CStr(Now.Second) + ".pdf"
                For copia = 1 To cantidad
                    Dim bytes As Byte() = Convert.FromBase64String(kude)
                    If copia = 1 Then IO.File.WriteAllBytes(file, bytes)
                    ' The "Print" verb sends to the default printer, so the target is made the
                    ' default first.
                    Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", Replace(Impresora, """", "")), AppWinStyle.Hide)
                    Dim pd As Printing.PrinterSettings = New Printing.PrinterSettings()
                    pd.PrinterName = Impresora
                    Dim instancia As New Process()
                    If pd.IsValid Then
                        instancia.EnableRaisingEvents = True
                        instancia.StartInfo.FileName = file
                        instancia.StartInfo.Arguments = String.Format("/t ""{0}"" ""{1}""", file, pd.PrinterName)
                        instancia.StartInfo.Verb = "Print"
                        instancia.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
                        instancia.StartInfo.CreateNoWindow = True
                        instancia.Start()
                        instancia.Dispose()
                        instancia.Close()
                    Else
                        Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", Replace(NombreImpresora, """", "")), AppWinStyle.Hide)
                        MsgBox("Impresora invalida", MsgBoxStyle.Information, "Servicio de Impresion")
                        instancia.Dispose()
                        instancia.Close()
                        ' The original default is restored and the temp file removed before
                        ' "ERROR" is returned.
                        IO.File.Delete(file)
                        Return "ERROR"
                    End If
                Next
                Dim oTimer As System.Windows.Forms.Timer
                oTimer = New System.Windows.Forms.Timer
                ' 15000 ms = 15 seconds pass after the last copy starts before the default is
                ' restored.
                oTimer.Interval = (15000)
                AddHandler oTimer.Tick, Sub()
                                            Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", Replace(NombreImpresora, """", "")), AppWinStyle.Hide)
                                            impresoraOriginal = Nothing
                                            Try
                                                Dim files As String() = Directory.GetFiles(Path)
                                                For Each archivo As String In files
                                                    Try
                                                        ' Only the day of the month is compared, so a file
                                                        ' from the same day number of another month is kept.
                                                        If Not (IO.File.GetCreationTime(archivo).Day = Now.Day) Then
                                                            IO.File.Delete(archivo)
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                Next
                                                oTimer.Stop()
                                                oTimer.Dispose()
                                            Catch ex As Exception
                                            End Try
                                        End Sub
                impresoraOriginal = NombreImpresora
                oTimer.Start()
            End If
        Catch ex As Exception
            ' Any failure also puts the original default printer back (where that tool exists) and shows the error.
            Try : Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", Replace(NombreImpresora, """", "")), AppWinStyle.Hide) : Catch : End Try
            MsgBox(ex.Message, MsgBoxStyle.Information, "Facturacion Electronica")
        End Try
        Return ""
    End Function
End Class
