Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.IO


''' <summary>
''' Path helpers built on reflection. The App pair reports on the assembly that calls into these
''' methods; the DLL pair reports on the assembly that contains this class.
''' </summary>
Public Class Sistema
    ''' <summary>
    ''' No trailing separator by default, so callers add their own, as ProcesosArchivos does with
    ''' "\".
    ''' </summary>
    Public Function AppPath(Optional backSlash As Boolean = False) As String
        ' Example: would be
        '   "C:\xxx\xxx\xxx" (if backSlash=f)
        '   "C:\xxx\xxx\xxx\" (if backSlash=t)
        Dim strTmp As String = System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetCallingAssembly.Location)
        If backSlash = True Then
            strTmp &= "\"
        End If
        Return strTmp
    End Function

    ''' <summary>
    ''' FileInfo is used only to split out the file name. A full path is returned unchanged when
    ''' fullPath is True.
    ''' </summary>
    Public Function AppExeName(Optional fullPath As Boolean = False) As String
        ' Example: would be
        '   "xxx.exe") (if fullPath=f)
        '   "C:\xxx\xxx\xxx.exe") (if fullPath=t)
        Dim strTmpPath As String = _
            System.Reflection.Assembly.GetCallingAssembly.Location
        Dim flTmp As New System.IO.FileInfo(strTmpPath)
        If fullPath = True Then
            strTmpPath = flTmp.FullName
        Else
            strTmpPath = flTmp.Name
        End If
        Return strTmpPath
    End Function

    ''' <summary>
    ''' Same as AppPath when the caller lives in this assembly. It differs when another assembly
    ''' calls in.
    ''' </summary>
    Public Function DLLPath(Optional backSlash As Boolean = False) As String
        ' Example: would be
        '   "C:\xxx\xxx\xxx" (if backSlash=f)
        '   "C:\xxx\xxx\xxx\" (if backSlash=t)
        Dim strTmp As String = System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)
        If backSlash = True Then
            strTmp &= "\"
        End If
        Return strTmp
    End Function

    ''' <summary>
    ''' Uses the executing assembly, so it names this library even when another program calls it.
    ''' </summary>
    Public Function DLLName(Optional fullPath As Boolean = False) As String
        ' Example: would be
        '   "mydll.dll") (if fullPath=f)
        '   "C:\xxx\xxx\mydll.dll") (if fullPath=t)
        Dim strTmpPath As String = _
            System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim flTmp As New System.IO.FileInfo(strTmpPath)
        If fullPath = True Then
            strTmpPath = flTmp.FullName
        Else
            strTmpPath = flTmp.Name
        End If
        Return strTmpPath
    End Function
End Class
