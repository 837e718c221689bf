Imports System.Runtime.InteropServices

Imports ADODB
Imports ADOX

Partial Public Class trunca042007
    ''' <summary>
    ''' ANSI variant: pass lpReturnedString pre-filled to nSize characters, since the call writes
    ''' into it; the result counts characters copied.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

#Region "Dados"
    Private mail_escola, codigo_escola As String
    Private nome_escola As String
    Private tipo_escola As Short
    Private adoCn As Connection

#End Region

End Class
