' Returns a student's regime as text, or the message from IdentAluno when that lookup reports one.
Partial Public Class trunca042007


    Public Function AlunoRegime(ByVal Numero As Long, ByVal caminho As String) As String
        Dim Objeto As clAluno 'variavel auxiliar

        Objeto = IdentAluno(Numero, caminho)

        ' An empty MSG signals success.
        If Objeto.MSG = "" Then
            AlunoRegime = Objeto.Aluno.Regime.ToString
        Else
            AlunoRegime = Objeto.MSG
        End If


    End Function


End Class
