''' <summary>
''' The same helper as FirmaDigital.Sistema (AppPath, AppExeName, DLLPath, DLLName), under the name
''' that the other parts use.
''' </summary>
Public Class Sistema
    Inherits Global.FirmaDigital.Sistema
End Class
