''' <summary>
''' Shared lists of the invoicing forms. The document types come from the one list kept in
''' CancelacionDeComprobantes_CDC.
''' </summary>
Public Class Procesos
    Public Shared Function CargarCbComprobantes() As List(Of String)
        Return CancelacionDeComprobantes_CDC.CargarCbComprobantes()
    End Function
End Class
