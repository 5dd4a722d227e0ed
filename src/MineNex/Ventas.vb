' Declares the per-instance data-access state for the class: one SQL connection and command, a
' transaction slot, a reader and adapter slot, and a set of in-memory tables, each created empty
' when the instance is built.
Partial Public Class Ventas
    Private funcion As New Funcion.Funcion
    Private ser As New BD.ABD
    Private sqlc As New SqlClient.SqlConnection
    Private cmd As New SqlClient.SqlCommand
    ''' <summary>
    ''' Stays Nothing until a transaction is begun and assigned.
    ''' </summary>
    Private myTrans As SqlClient.SqlTransaction
    Private sql As String
    Private dr As SqlClient.SqlDataReader
    Private da As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Each constructor argument becomes that table's TableName.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtDetalle As New DataTable("DETALLE")
    Private dtProducto As New DataTable("PRODUCTO")
    Private dtPrioridad As New DataTable("PRIORIDAD")
    Private dtPrecio As New DataTable("PRECIO")
    Private dtFormaCobro As New DataTable("FORMACOBRO")
    Private dtCheque As New DataTable("CHEQUE")
    Private dtTarjeta As New DataTable("TARJETA")
    Private dtNotaCredito As New DataTable("NOTACREDITO")
    Private dtPresupuestoVenta As New DataTable("PRESUPUESTOVENTA")
    Private dtEnvase As New DataTable("ENVASE")
    ''' <summary>
    ''' The only table created without a TableName.
    ''' </summary>
    Private dt As New DataTable
    Private dtVentasEstado As New DataTable("VENTAS")
    ''' <summary>
    ''' Held as a String, not a numeric type.
    ''' </summary>
    Private costo_promedio As String
End Class
