<Collection("BD")>
Public Class TmpTests
    Private ReadOnly bd As BaseDeDatos
    Public Sub New(bd As BaseDeDatos)
        Me.bd = bd
    End Sub
    <Fact>
    Sub Probar()
        bd.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE) VALUES (1, 'EMPRESA DEMO S.A.', '80000001-3')")
        bd.Ejecutar("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCLIENTE, NUMVENTA, NROTIMBRADO, FECHAVENTA, FECGRA) VALUES (9, 1, 1, '001-001-01122', '1', '20261201', GETDATE())")
        For Each q In {"SELECT CAST('-' AS INT)", "SELECT dbo.FN_CDC(1, '80000001-3', '001-001-01122', '20261201', 9)", "EXEC dbo.SP_FACTURA_GUARDA_XML 9"}
            Try
                Console.WriteLine(q & " => " & CStr(bd.Valor(q)))
            Catch ex As Exception
                Console.WriteLine(q & " => " & ex.Message)
            End Try
        Next
    End Sub
End Class
