Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class Informes

    Private Function HexStringToJpegBytes(input As String) As Byte()
        If String.IsNullOrWhiteSpace(input) Then Return Array.Empty(Of Byte)()

        ' Normalizar: quitar espacios y prefijo 0x si existe
        Dim s As String = input.Trim()
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
            s = s.Substring(2)
        End If

        ' Remover cualquier carácter no hex
        s = System.Text.RegularExpressions.Regex.Replace(s, "[^0-9A-Fa-f]", "")

        ' Uppercase para búsquedas
        s = s.ToUpperInvariant()

        ' Buscar inicio FFD8 (marcador SOI) y fin FFD9 (marcador EOI)
        ' Only markers that start on a byte (an even position) count. The last FFD9 ends the image,
        ' so an embedded thumbnail's FFD9 does not cut it, and data after it is dropped:
        ' "00FFD8AAFFD911" keeps "FFD8AAFFD9", which is 5 bytes.
        Dim iStart As Integer = s.IndexOf("FFD8", StringComparison.Ordinal)
        Do While iStart Mod 2 = 1
            iStart = s.IndexOf("FFD8", iStart + 1, StringComparison.Ordinal)
        Loop
        Dim iEnd As Integer = s.LastIndexOf("FFD9", StringComparison.Ordinal)
        Do While iEnd Mod 2 = 1
            iEnd = s.LastIndexOf("FFD9", iEnd - 1, StringComparison.Ordinal)
        Loop

        ' Both markers must exist and EOI must follow SOI, otherwise ArgumentException; blank
        ' input returns an empty array instead.
        If Not (iStart <> -1 AndAlso iEnd <> -1) OrElse Not (iEnd > iStart) Then
            Throw New ArgumentException("No se encontraron marcadores JPEG válidos.")
        End If

        ' incluye el marcador final (4 caracteres hex = 2 bytes)
        s = s.Substring(iStart, (iEnd - iStart) + 4)

        ' Asegurar par de longitud (cada byte = 2 caracteres hex)
        If s.Length Mod 2 <> 0 Then
            ' An odd count drops the final lone hex digit.
            s = s.Substring(0, s.Length - 1)
        End If

        ' Convertir el string hex a bytes
        Dim byteCount As Integer = s.Length \ 2
        Dim bytes(byteCount - 1) As Byte

        For i As Integer = 0 To byteCount - 1
            bytes(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next

        Return bytes
    End Function

    Public Function textomes(ByRef mes As Integer) As String
        Dim Meses(12) As String

        Meses(1) = "Enero"
        Meses(2) = "Febrero"
        Meses(3) = "Marzo"
        Meses(4) = "Abril"
        Meses(5) = "Mayo"
        Meses(6) = "Junio"
        Meses(7) = "Julio"
        Meses(8) = "Agosto"
        Meses(9) = "Setiembre"
        Meses(10) = "Octubre"
        Meses(11) = "Noviembre"
        Meses(12) = "Diciembre"

        ' Month 0 returns Nothing because that slot is never set; below 0 or above 12 throws
        ' IndexOutOfRangeException.
        textomes = Meses(mes)

    End Function

End Class
