' Stand-in for kernel32's GetPrivateProfileStringA (Windows DLLs are not to be had off Windows):
' reads a value from an INI file. lpReturnedString is ByRef, so the unchanged callers get the value
' back in their buffer; "\" in the file's path is a directory separator, as on Windows.
Imports System.IO

Partial Module modDatabase
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sWert As String = lpDefault
        Dim sSektion As String = ""
        Dim i As Integer

        For Each sZeile As String In File.ReadAllLines(lpFileName.Replace("\", Path.DirectorySeparatorChar))
            sZeile = sZeile.Trim
            If sZeile.StartsWith("[") And sZeile.EndsWith("]") Then
                sSektion = sZeile.Substring(1, sZeile.Length - 2).Trim
            Else
                i = sZeile.IndexOf("=")
                If i > 0 AndAlso String.Equals(sSektion, lpApplicationName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(sZeile.Substring(0, i).Trim, lpSchlüsselName, StringComparison.OrdinalIgnoreCase) Then
                    sWert = sZeile.Substring(i + 1).Trim
                    Exit For
                End If
            End If
        Next

        ' Wie bei Windows: höchstens nSize - 1 Zeichen und ein Nullzeichen werden in den Puffer
        ' geschrieben, seine Länge bleibt; zurückgegeben wird die Anzahl der Zeichen.
        If sWert.Length > nSize - 1 Then sWert = sWert.Substring(0, nSize - 1)
        Mid(lpReturnedString, 1) = sWert & vbNullChar
        Return sWert.Length
    End Function
End Module
