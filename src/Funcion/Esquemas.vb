Imports System.Collections.Generic

Namespace Global.Esquemas
    ''' <summary>
    ''' One document in the JSON answer of the e-invoicing service (deserialised with Newtonsoft).
    ''' </summary>
    Public Class EnvioDEresponse
        Public Property numeroComprobante As String
        Public Property estado As String
        Public Property descripcionResultado As String
    End Class

    Public Class CancelacionResponse
        Public Property numeroComprobante As String
        Public Property estado As String
        Public Property descripcionResultado As String
    End Class

    Public Class InutilizacionResponse
        Public Property numeroComprobante As String
        Public Property estado As String
        Public Property descripcionResultado As String
    End Class

    ''' <summary>
    ''' The answer to a status query: a single object wrapping the list of documents.
    ''' </summary>
    Public Class ConsultasResponse
        Public Property dE_List As List(Of EnvioDEresponse)
    End Class
End Namespace
