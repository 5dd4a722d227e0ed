Option Strict Off
Imports System.Data
Imports System.Data.SqlClient

Namespace Global.Fn
    ''' <summary>
    ''' Queries of the integrator's grid and timed sending.
    ''' </summary>
    Public Class Consultas

        ' The documents of company 1 not yet accepted by the service (MIFACTURA_OK not 'true'), one
        ' row each with exactly the columns TIPOMOVIMIENTO, NUMERO, FECHA, CODIGO, FECGRA (the grid
        ' copies them by position).
        Private Const SqlPendientes As String =
            "SELECT P.TIPOMOVIMIENTO, P.NUMERO, P.FECHA, P.CODIGO, P.FECGRA FROM (" &
            " SELECT 'Factura' AS TIPOMOVIMIENTO, NUMVENTA AS NUMERO, FECHAVENTA AS FECHA, CODVENTA AS CODIGO, FECGRA FROM VENTAS WHERE CODEMPRESA = 1 AND ISNULL(MIFACTURA_OK, '') <> 'true'" &
            " UNION ALL SELECT 'NotaCredito', NUMDEVOLUCION, FECHADEVOLUCION, CODDEVOLUCION, FECGRA FROM DEVOLUCION WHERE CODEMPRESA = 1 AND ISNULL(MIFACTURA_OK, '') <> 'true'" &
            " UNION ALL SELECT 'NotaRemision', NUMTRANSFERENCIA, FECHATRANSFERENCIA, CODTRANSFERENCIA, FECGRA FROM TRANFERENCIA WHERE CODEMPRESA = 1 AND ISNULL(MIFACTURA_OK, '') <> 'true'" &
            " UNION ALL SELECT 'NotaCompra', NUMCOMPRA, FECHACOMPRA, CODCOMPRA, FECGRA FROM COMPRAS WHERE CODEMPRESA = 1 AND ISNULL(MIFACTURA_OK, '') <> 'true'" &
            ") P"

        ''' <summary>
        ''' Pending documents of one type ("Factura", "NotaCredito", "NotaRemision", "Compras" from
        ''' the combo, or "" for all). The callers always pass "" as p2 and p3.
        ''' </summary>
        Public Shared Function GetPendientesDeEnvio_F(ByVal tipo As String, ByVal p2 As String, ByVal p3 As String) As DataTable
            ' The combo says "Compras"; the rows and the sending loops say "NotaCompra".
            If tipo = "Compras" Then
                tipo = "NotaCompra"
            End If
            Dim sql As String = SqlPendientes
            If tipo <> "" Then
                sql &= " WHERE P.TIPOMOVIMIENTO = @TIPO"
            End If
            sql &= " ORDER BY P.FECHA, P.CODIGO"
            Return New Global.Funcion.Funcion().Consultar(sql, New SqlParameter("@TIPO", tipo)).Tables(0)
        End Function

        ''' <summary>
        ''' Oracle variant. The Oracle driver here hands on to the same SQL Server, so the query is
        ''' the same.
        ''' </summary>
        Public Shared Function GetPendientesDeEnvio_OR_F(ByVal tipo As String, ByVal p2 As String, ByVal p3 As String) As DataTable
            Return GetPendientesDeEnvio_F(tipo, p2, p3)
        End Function

        Public Shared Function GetPendientesDeEnvio_OR(ByVal tipo As String) As DataTable
            Return GetPendientesDeEnvio_F(tipo, "", "")
        End Function
    End Class
End Namespace
