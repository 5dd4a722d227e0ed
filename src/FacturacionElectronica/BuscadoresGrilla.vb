Imports System.Data.SqlClient

''' <summary>
''' Modal grid search opened by MdBuscador.Buscar_Tabla. Lists code, number and description of
''' nombre_tabla, plus up to four extra columns captioned opCampoNText, under the caller's WHERE,
''' GROUP BY and HAVING (SQL text given by the caller), and filters the description by what is
''' typed, starting from PrimerasPalabras. OK fills ResultadoBusqueda from the chosen row.
''' </summary>
Public Class BuscadoresGrilla
    Public nombre_tabla As String
    Public campo_codigo As String
    Public campo_numcodigo As String
    Public campo_descripcion As String
    Public Titulo_Buscador As String
    Public sentencia_where As String
    Public group_by As String
    Public having As String
    Public opCampo1, opCampo2, opCampo3, opCampo4 As String
    Public opCampo1Text, opCampo2Text, opCampo3Text, opCampo4Text As String
    Public PrimerasPalabras As String
    Public ResultadoBusqueda As New Resultado
    Dim vista As DataView

    Public Class Resultado
        Public CodigoBuscar, NumeroBuscar, DescripcionBuscar As String
        Public Campo1, Campo2, Campo3, Campo4 As String
    End Class

    ''' <summary>
    ''' Columns 0-2 are code, number and description; 3-6 the extra fields, an empty one selected
    ''' as '' and hidden, so Campo1..4 always sit at the same place.
    ''' </summary>
    Private Sub BuscadoresGrilla_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Titulo_Buscador <> "" Then Me.Text = Titulo_Buscador
        Dim opcionales() As String = {opCampo1, opCampo2, opCampo3, opCampo4}
        Dim titulos() As String = {opCampo1Text, opCampo2Text, opCampo3Text, opCampo4Text}
        Dim sql As String = "SELECT " & campo_codigo & " AS [Código], " & campo_numcodigo & " AS [Número], " & campo_descripcion & " AS [Descripción]"
        For i As Integer = 0 To 3
            sql &= ", " & If(opcionales(i) = "", "''", opcionales(i)) & " AS [" & If(titulos(i) = "", "Campo" & (i + 1), titulos(i)) & "]"
        Next
        sql &= " FROM " & nombre_tabla
        If sentencia_where <> "" Then sql &= " WHERE " & sentencia_where
        If group_by <> "" Then sql &= " GROUP BY " & group_by
        If having <> "" Then sql &= " HAVING " & having

        Dim dt As New DataTable
        Try
            Dim ser As New BD.ABD
            Dim cnn As SqlConnection = ser.Abrir()
            Try
                Dim da As New SqlDataAdapter(sql, cnn)
                da.Fill(dt)
            Finally
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, Me.Text)
        End Try
        vista = dt.DefaultView
        dgvResultados.DataSource = vista
        For i As Integer = 0 To 3
            If dgvResultados.Columns.Count > 3 + i Then dgvResultados.Columns(3 + i).Visible = opcionales(i) <> ""
        Next
        txt_buscar.Text = PrimerasPalabras
        Filtrar()
    End Sub

    ''' <summary>
    ''' Rows whose description contains the typed text; the LIKE wildcards typed are taken literally.
    ''' </summary>
    Private Sub Filtrar() Handles txt_buscar.TextChanged
        If vista Is Nothing OrElse vista.Table.Columns.Count < 3 Then Return
        Dim texto As New System.Text.StringBuilder
        For Each c As Char In txt_buscar.Text
            texto.Append(If("[]*%".IndexOf(c) >= 0, "[" & c & "]", If(c = "'"c, "''", c.ToString)))
        Next
        vista.RowFilter = "CONVERT([Descripción], 'System.String') LIKE '%" & texto.ToString & "%'"
    End Sub

    Private Sub btn_Aceptar_Click(sender As Object, e As EventArgs) Handles btn_Aceptar.Click, dgvResultados.CellDoubleClick
        If dgvResultados.CurrentRow Is Nothing Then Return
        Dim fila As DataRowView = dgvResultados.CurrentRow.DataBoundItem
        ResultadoBusqueda.CodigoBuscar = fila(0).ToString
        ResultadoBusqueda.NumeroBuscar = fila(1).ToString
        ResultadoBusqueda.DescripcionBuscar = fila(2).ToString
        ResultadoBusqueda.Campo1 = fila(3).ToString
        ResultadoBusqueda.Campo2 = fila(4).ToString
        ResultadoBusqueda.Campo3 = fila(5).ToString
        ResultadoBusqueda.Campo4 = fila(6).ToString
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
