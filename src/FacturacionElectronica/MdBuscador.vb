''' <summary>
''' Opens a modal grid search over a database table and leaves the chosen row's values in public
''' module fields, so a caller runs Buscar_Tabla and then reads Campo_clave_tablas,
''' Campo_numero_tablas, Campo_descripcion_tablas and Campo1_clave through Campo4_clave. The fields
''' are shared by every caller and are overwritten by each search.
''' </summary>
Module MdBuscador
    Public Campo_clave_tablas As String
    Public Campo_numero_tablas As String
    Public Campo_descripcion_tablas As String
    Public Campo1_clave As String
    Public Campo2_clave As String
    Public Campo3_clave As String
    Public Campo4_clave As String

    Public Sub Buscar_Tabla(tipoBase As Fn.Utils.TipoBase, nombre_tabla As String, nombre_campo_descripcion As String, nombre_campo_codigo As String, nombre_campo_numcodigo As String,
                            Optional Titulo_Buscador As String = "", Optional sentencia_where As String = "", Optional group_by As String = "", Optional having As String = "",
                            Optional opCampo1 As String = "", Optional opCampo1Text As String = "",
                            Optional opCampo2 As String = "", Optional opCampo2Text As String = "",
                            Optional opCampo3 As String = "", Optional opCampo3Text As String = "",
                            Optional opCampo4 As String = "", Optional opCampo4Text As String = "", Optional PrimerasPalabras As String = "")
        Dim Buscador As New BuscadoresGrilla()
        ' Every result field is reset before the dialog opens, so a cancelled search leaves the
        ' text "0" in all of them instead of the previous selection; the Integer 0 is converted to
        ' a String on assignment.
        Campo_clave_tablas = 0
        Campo_numero_tablas = 0
        Campo_descripcion_tablas = 0
        Campo1_clave = 0
        Campo2_clave = 0
        Campo3_clave = 0
        Campo4_clave = 0


        Buscador.Titulo_Buscador = Titulo_Buscador
        Buscador.nombre_tabla = nombre_tabla
        Buscador.campo_codigo = nombre_campo_codigo
        Buscador.campo_numcodigo = nombre_campo_numcodigo
        Buscador.campo_descripcion = nombre_campo_descripcion

        Buscador.sentencia_where = sentencia_where
        Buscador.group_by = group_by
        Buscador.having = having
        Buscador.opCampo1 = opCampo1
        Buscador.opCampo2 = opCampo2
        Buscador.opCampo3 = opCampo3
        Buscador.opCampo4 = opCampo4

        Buscador.opCampo1Text = opCampo1Text
        Buscador.opCampo2Text = opCampo2Text
        Buscador.opCampo3Text = opCampo3Text
        Buscador.opCampo4Text = opCampo4Text

        Buscador.PrimerasPalabras = PrimerasPalabras
        ' ShowDialog blocks until the dialog closes, and only a DialogResult of OK copies the
        ' selection into the module fields.
        Buscador.ShowDialog()
        If Buscador.DialogResult = DialogResult.OK Then
            Dim Resultados = Buscador.ResultadoBusqueda
            Campo_clave_tablas = Resultados.CodigoBuscar
            Campo_numero_tablas = Resultados.NumeroBuscar
            Campo_descripcion_tablas = Resultados.DescripcionBuscar
            Campo1_clave = Resultados.Campo1
            Campo2_clave = Resultados.Campo2
            Campo3_clave = Resultados.Campo3
            Campo4_clave = Resultados.Campo4
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here,
        ' after its results have been read.
        Buscador.Dispose()
    End Sub

End Module
