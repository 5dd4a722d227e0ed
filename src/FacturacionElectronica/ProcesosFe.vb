' Holds the movement code constants, per-instance service and helper objects, and a shared helper
' that turns JSON replies from the invoicing web service into readable text. GetResponseMessage
' keeps no state: it picks a response model by ResponseTypes, deserializes the reply with
' Newtonsoft.Json, reads only the first document in it, and falls back to the raw reply when that
' fails.
Imports System.Text
Imports Funcion
Imports MiFacturaServices
Imports Newtonsoft.Json
Imports Fn.Utils
Imports Esquemas
Imports Ws

Public Class ProcesosFe
    Dim ws As New MiFacturaServices.Ws("")
    '---> SENT
    Dim sentFuncion As New Funcion.Funcion
    '<--
    Dim integradorfe As IntegradorFe

    '---> MOVIMIENTOS PEDIDOS....
    Public Const codigoMovNotaRemision As Short = 1
    ''' <summary>
    ''' The movement codes run from 1 to 8 with no repeats, so each Short value identifies one
    ''' movement kind; being Const, they are read through the class name without an instance.
    ''' </summary>
    Public Const codigoMovVenta As Short = 2
    Public Const codigoMovcompra As Short = 3
    Public Const codigoMovDev As Short = 4
    Public Const codigoMovAnuVenta As Short = 5
    Public Const codigoMovAnuRemi As Short = 6
    Public Const codigoMovAnuNC As Short = 7
    Public Const codigoMovAnuAuto As Short = 8


    '<------. para productos
    Dim funcion As New Funcion.Funcion
    '<----
    Public Function EnviarComprobantesElectronicosSeleccionados(dtcomprobantes As DataTable) As Task
    End Function

    ''' <summary>
    ''' For EnvioEstado, a JSON array whose first object has numeroComprobante "15", estado
    ''' "Aprobado" and descripcionResultado "OK" yields "Numero de Comprobante: 15, estado:
    ''' Aprobado" and "Respuesta: OK" on two lines. A responseType with no matching case returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetResponseMessage(mensaje As String, responseType As Fn.Utils.ResponseTypes) As String
        Dim mensajeRespuesta As New StringBuilder
        Try
            Select Case responseType
                Case ResponseTypes.EnvioEstado
                    Dim resp = JsonConvert.DeserializeObject(Of List(Of EnvioDEresponse))(mensaje)
                    mensajeRespuesta.Append(String.Format("Numero de Comprobante: {0}, estado: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    mensajeRespuesta.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case ResponseTypes.ConsultaEstado
                    ' ConsultaEstado and CloseTransactionConsulta expect one object wrapping a
                    ' dE_List array, not a top-level array, and read its first entry.
                    Dim resp = JsonConvert.DeserializeObject(Of ConsultasResponse)(mensaje)
                    mensajeRespuesta.Append(String.Format("Numero de Comprobante: {0}, estado: {1}", resp.dE_List(0).numeroComprobante, resp.dE_List(0).estado) & vbNewLine)
                    mensajeRespuesta.Append(String.Format("Respuesta: {0}", resp.dE_List(0).descripcionResultado) & vbNewLine)
                Case ResponseTypes.CancelandoComprobante
                    Dim resp = JsonConvert.DeserializeObject(Of List(Of CancelacionResponse))(mensaje)
                    mensajeRespuesta.Append(String.Format("Numero de Comprobante: {0}, estado del comprobante: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    mensajeRespuesta.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case ResponseTypes.Inutilizacion
                    Dim resp = JsonConvert.DeserializeObject(Of List(Of InutilizacionResponse))(mensaje)
                    mensajeRespuesta.Append(String.Format("Numero de Comprobante: {0}, estado del comprobante: {1}", resp(0).numeroComprobante, resp(0).estado) & vbNewLine)
                    mensajeRespuesta.Append(String.Format("Respuesta: {0}", resp(0).descripcionResultado) & vbNewLine)
                Case ResponseTypes.CloseTransaction
                    ' CloseTransaction yields only the estado value with no trailing newline,
                    ' while CloseTransactionConsulta below adds one.
                    Dim resp = JsonConvert.DeserializeObject(Of List(Of EnvioDEresponse))(mensaje)
                    mensajeRespuesta.Append(String.Format("{0}", resp(0).estado))
                Case ResponseTypes.CloseTransactionConsulta
                    Dim resp = JsonConvert.DeserializeObject(Of ConsultasResponse)(mensaje)
                    mensajeRespuesta.Append(String.Format("{0}", resp.dE_List(0).estado) & vbNewLine)
            End Select
        Catch ex As Exception
            ' Malformed JSON, a null reply or an empty list (index 0 out of range) all end up
            ' here, and the reply text is returned unchanged in place of a formatted summary.
            mensajeRespuesta.Append(mensaje & vbNewLine)
        End Try
        Return mensajeRespuesta.ToString
    End Function
    Public Async Function ConsultaPendienteDeEnvioAsync(Dtseleccionados As DataTable, enviarRespuesta As Action(Of String)) As Task
    End Function

End Class
