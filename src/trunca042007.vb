Imports System.Runtime.InteropServices

Imports ADODB
Imports ADOX

Partial Public Class trunca042007
#Region "Dados"
    Private mail_escola, codigo_escola As String
    Private nome_escola As String
    Private tipo_escola As Short
    ''' <summary>
    ''' ADODB connection held as a field, so it persists between method calls on one instance.
    ''' </summary>
    Private adoCn As Connection

#End Region

End Class
