''' <summary>
''' String helpers. The callers (Sistema's Module1, TalnoTec's Informes) only create it; no member is called.
''' </summary>
Public Class Cadenas
End Class
