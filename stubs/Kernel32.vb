' Stand-in for GetPrivateProfileString of kernel32, the Windows DLL that reads INI files, which
' cannot be had on Linux. The callers pass a buffer of nSize characters and read the value back
' from it, so the buffer is passed by reference.
Imports System.IO

Public Module Kernel32

    ' Reads lpKeyName from section lpApplicationName of lpFileName, or takes lpDefault when the
    ' file, section or key is missing. The buffer gets the value and one Chr(0), the rest of the
    ' buffer as it was, cut to nSize; the result is the number of characters copied.
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim valor As String = lpDefault
        If File.Exists(lpFileName) Then
            Dim secao As String = Nothing
            For Each linha As String In File.ReadAllLines(lpFileName)
                linha = linha.Trim()
                If linha.StartsWith("[") AndAlso linha.EndsWith("]") Then
                    secao = linha.Substring(1, linha.Length - 2).Trim()
                ElseIf String.Equals(secao, lpApplicationName, StringComparison.OrdinalIgnoreCase) AndAlso linha.Contains("=") Then
                    Dim i As Integer = linha.IndexOf("="c)
                    If String.Equals(linha.Substring(0, i).Trim(), lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                        valor = linha.Substring(i + 1).Trim()
                        Exit For
                    End If
                End If
            Next
        End If
        If valor.Length > nSize - 1 Then valor = valor.Substring(0, nSize - 1)
        Dim resto As String = If(lpReturnedString.Length > valor.Length + 1, lpReturnedString.Substring(valor.Length + 1), "")
        lpReturnedString = (valor & Chr(0) & resto)
        If lpReturnedString.Length > nSize Then lpReturnedString = lpReturnedString.Substring(0, nSize)
        Return valor.Length
    End Function

End Module
