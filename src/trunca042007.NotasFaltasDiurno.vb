' Builds one student's report of grades and absences for the current school year from an SQL
' Server database accessed through ADO. The method opens a connection and checks the license. It
' reads the school year and school identity into class-level fields, then loops over the student's
' enrolments for that year. For each enrolment it walks the subjects of the curriculum table
' chosen by the course code, and for each subject it builds one subclNotasFaltasD row combining
' term grades, absences, exam and final grades, and a closing note. Every exit path returns a
' clNotasFaltasD whose message field is empty only on a normal finish.
Imports ADODB

Partial Public Class trunca042007


    ''' <summary>
    ''' Returns a report for student Numero. caminho is passed to every helper that reads
    ''' credentials, checks the license or writes a message. A Numero of zero or less returns "Aluno
    ''' Inexistente!" without querying any student data.
    ''' </summary>
    Public Function GerarNF_Aluno_2_3_SDiurno(ByVal Numero As Long, ByVal caminho As String) As clNotasFaltasD

        Dim Ano_T As Ano_Turma_Regime

        ' Ano_T carries the student number and path, but only Ano_T.Numero is read again below, in
        ' the enrolment filter.
        Ano_T = New Ano_Turma_Regime()
        Ano_T.Numero = Numero
        Ano_T.Caminho_Winga = caminho
        Dim strSQL, Ano, strConn, ID_Curso, ID_Disc As String
        Dim AlineasFinal As tpAlineas()
        Dim UsaFaltas, CursoN1 As Boolean
        Dim Turma As String
        Dim NAlineas, TO_Alineas, Ordem, ID_Matric, ID_Turma As Integer
        Dim Resultado As clNotasFaltasD
        Dim Observ As String
        Dim DataSituacao As Date
        Dim Escola As clEscola
        Dim Conexao As ADODB.Connection = New ADODB.Connection
        ' In VB.NET, "As New" with several names creates a separate Recordset for each one. The
        ' recordsets here are reused across many queries, so each one is closed before it is
        ' opened again.
        Dim rsAluno, rsHabil, rsVerif, rsCurso As New ADODB.Recordset
        Dim rsExame, rsExameGlobal, rsFalta, rsExameSec As ADODB.Recordset
        rsExameGlobal = New ADODB.Recordset
        rsExameSec = New ADODB.Recordset
        rsFalta = New ADODB.Recordset
        rsExame = New ADODB.Recordset
        Dim NotaDisciplina As subclNotasFaltasD
        Dim Ciclo, DescrDisc As String
        Dim ListaNotas As List(Of subclNotasFaltasD)
        Dim ListaNotasFinal As List(Of subclNotasFaltasD)
        Dim nome_disciplina As String = Nothing
        Dim ID_Curriculo, anolectivo As Integer
        Dim Observ2 As String
        Dim Nota_Global As String
        Dim Interno As Boolean
        Dim Num As Long
        ' Escola is created before anything can fail, so every early return still has a non-null
        ' school object. Its code, name and mail are filled in only on the success path.
        Escola = New clEscola("", "", "")
        Dim Alineas As tpAlineas() = Nothing
        Dim AuxTriinicial As Boolean
        Dim Ordem_aux As Integer
        ' The result parts start as Nothing and NAlineas starts at 0. An early return therefore
        ' gives a result with no list and no items, and only its message field tells why.
        AlineasFinal = Nothing
        ListaNotasFinal = Nothing
        Ano = Nothing
        Turma = Nothing
        DescrDisc = Nothing
        Observ2 = Nothing
        ListaNotas = New List(Of subclNotasFaltasD)
        Dim MatricIdent As String
        ' The connection string is built from VerificaCredencial and VerificaServidor, each given
        ' caminho, so the credentials and server come from whatever those helpers read for that
        ' path.
        strConn = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        strConn = strConn & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        strConn = strConn + "Initial Catalog=Miretec" & ";Data Source=" & VerificaServidor(caminho)
        Try
            Conexao.Open(strConn)
            ' If the license check with code 1005 fails, the message is written through Gera_Xml2
            ' and also returned. The Finally block still closes the opened connection.
            If VerificarLicenca(Conexao, 1005, caminho, False) = False Then
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)
                Observ = "Licença Inválida ou inexistente!"
                Resultado = New clNotasFaltasD(Observ, Escola, NAlineas, AlineasFinal, ListaNotasFinal)
                Return Resultado

            End If

            ' Only the first row of configServidor is read. Its anolectivo value is the school
            ' year that filters every later query, and CShort requires it to fit a 16-bit integer.
            rsAluno.Open("select * from configServidor;", Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            anolectivo = CShort(rsAluno.Fields("anolectivo").Value)

            rsAluno.Close()
            ' Only the first row of Escola is read. A DBNull email becomes an empty string, while
            ' the code, name and type go straight into class-level fields that are copied into
            ' Escola at the end.
            rsAluno.Open("select * from Escola;", Conexao, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            codigo_escola = rsAluno.Fields("codigonovo").Value
            nome_escola = rsAluno.Fields("escola").Value.ToString
            If rsAluno.Fields("email").Value Is DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = rsAluno.Fields("email").Value
            End If

            tipo_escola = rsAluno.Fields("ID_Tipo").Value
            rsAluno.Close()
            ' The school's type designation is put in front of its name, so designation "X" and
            ' name "Y" give "X Y".
            rsAluno.Open("select * from Tipo where id_tipo= " & tipo_escola & ";", Conexao, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            nome_escola = rsAluno.Fields("designaçao").Value.ToString & " " & nome_escola
            rsAluno.Close()


            ' The LEFT JOIN with Turmas brings in the class year, class name, the UsaFaltas switch
            ' and the three ConsultaWeb flags for each enrolment.
            MatricIdent = "SELECT Matric_Ident.*, Turmas.Ano, Turmas.Turma, Turmas.USAFALTAS, Turmas.ConsultaWeb1, Turmas.ConsultaWeb2, Turmas.ConsultaWeb3 FROM Matric_Ident LEFT JOIN Turmas ON Matric_Ident.ID_Turma = Turmas.ID_Turma "
            If Ano_T.Numero > 0 Then
                MatricIdent = MatricIdent & "WHERE (((Matric_Ident.Numero)=" & Ano_T.Numero & ") AND ((Matric_Ident.AnoLectivo)=" & Trim(anolectivo) & ") );"
            Else
                Observ = "Aluno Inexistente!"
                Resultado = New clNotasFaltasD(Observ, Escola, NAlineas, AlineasFinal, ListaNotasFinal)
                Return Resultado
            End If
            ' With a client-side cursor, RecordCount holds the real row count. That count is
            ' needed both for the empty-student test and for the progress percentage at the end of
            ' the loop.
            rsAluno.CursorLocation = CursorLocationEnum.adUseClient
            rsAluno.Open(MatricIdent, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            Dim Prg As Integer = 0
            ' A student can have several enrolment rows in the year. All their subjects are
            ' appended to the single ListaNotas, in enrolment order and then in curriculum order.
            If rsAluno.RecordCount > 0 Then
                Do While Not rsAluno.EOF
                    Num = rsAluno.Fields("Numero").Value

                    ID_Curso = rsAluno.Fields("ID_Curso").Value
                    ID_Matric = rsAluno.Fields("ID_Matric").Value
                    UsaFaltas = rsAluno.Fields("UsaFaltas").Value
                    ID_Turma = rsAluno.Fields("Id_Turma").Value
                    ' The class year is kept as the text of an integer, so 7 becomes "7". It is
                    ' converted back with CInt for the cycle choice just below.
                    Ano = CInt(rsAluno.Fields("Ano").Value).ToString
                    Turma = rsAluno.Fields("Turma").Value
                    AuxTriinicial = False
                    ' The Transita flag later produces the "Transita" note for subjects outside
                    ' the "N" courses.
                    AuxTriinicial = rsAluno.Fields("Transita").Value

                    Ciclo = ""
                    Dim ConsultaWeb1 As Boolean = rsAluno.Fields("ConsultaWeb1").Value
                    Dim ConsultaWeb2 As Boolean = rsAluno.Fields("ConsultaWeb2").Value
                    Dim ConsultaWeb3 As Boolean = rsAluno.Fields("ConsultaWeb3").Value
                    ' Years 1 to 4 map to "1", 5 and 6 to "2", and 7 to 9 to "3". Years 10 to 12
                    ' map to "S" and 91 maps to "9", while any other year leaves Ciclo empty.
                    ' Ciclo is only used when registering non-numeric term grades that do not end
                    ' in ")".
                    Select Case (CInt(Ano))
                        Case 1, 2, 3, 4
                            Ciclo = "1"
                        Case 5, 6
                            Ciclo = "2"
                        Case 7, 8, 9
                            Ciclo = "3"
                        Case 10, 11, 12
                            Ciclo = "S"
                        Case 91
                            Ciclo = "9"
                    End Select
                    ' When the class uses absence records, total_faltas_aluno fills the session
                    ' temporary table #TotaisFaltas. The query then sums Falta_I and Falta_J per
                    ' subject for this student and year.
                    If UsaFaltas Then
                        total_faltas_aluno(Num, anolectivo, Conexao, caminho)
                        strSQL = "SELECT #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina, Sum(#TotaisFaltas.Falta_I) AS Falta_I, sum(#TotaisFaltas.Falta_J) AS Falta_J FROM #TotaisFaltas WHERE (((#TotaisFaltas.Ano_Lectivo)=" & anolectivo & ")) "
                        strSQL = strSQL & "GROUP BY #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina HAVING (((#TotaisFaltas.N_Aluno)=" & Trim(Num) & "))"
                        ' The client-side cursor fetches all rows when it opens. That is why the
                        ' temporary tables can be dropped right afterwards while rsFalta stays
                        ' readable, and dropping them keeps them from lingering on the connection
                        ' when the next enrolment calls total_faltas_aluno again.
                        rsFalta.CursorLocation = CursorLocationEnum.adUseClient
                        rsFalta.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                        Conexao.Execute("DROP TABLE #Matric_Ident")
                        Conexao.Execute("DROP TABLE #Faltas_cruzada")
                        Conexao.Execute("DROP TABLE #TotaisFaltas")
                        Conexao.Execute("DROP TABLE #Faltas_temp")
                    End If
                    ' The first letter of ID_Curso picks the curriculum tables: "C" uses
                    ' CurriculosSec, "N" uses CurriculosN1 and turns on the exam and CIF
                    ' handling through CursoN1, and anything else uses Curriculo. All three
                    ' queries keep the subjects in curriculum order.
                    CursoN1 = False
                    Select Case Left(ID_Curso, 1)
                        Case "C"
                            strSQL = "SELECT Matric.*, Disciplinas.ID_Discip, Disciplinas.NomeCompleto, Disciplinas.NomeReduzido, Disciplinas.Abrev1, Grupos.ID_Grupo, CurriculosSec.ProvaGlobal, CurriculosSec.Ordem, CurriculosSec.Terminal, CurriculosSec.Ano, Grupos.Grelha "
                            strSQL = strSQL & "FROM Grupos RIGHT JOIN (Matric LEFT JOIN (CursosSec RIGHT JOIN (Disciplinas RIGHT JOIN CurriculosSec ON Disciplinas.ID_Discip = CurriculosSec.ID_Discip) ON CursosSec.ID_Curso = CurriculosSec.ID_Curso) ON Matric.ID_Curriculo = CurriculosSec.ID_Curriculo) ON Grupos.ID_Grupo = CurriculosSec.ID_Grupo "
                            ' All three queries limit the rows to this student, this school year
                            ' and this particular enrolment, so subjects from other enrolments do
                            ' not mix in.
                            strSQL = strSQL & "WHERE (((Matric.Numero)=" & Trim(Num) & ") AND ((AnoLectivo)=" & Trim(anolectivo) & ")AND ((Matric.ID_Matric)=" & Trim(ID_Matric) & ")) "
                            strSQL = strSQL & "ORDER BY CurriculosSec.ORDEM"
                        Case "N"
                            CursoN1 = True
                            strSQL = "SELECT Matric.*, Disciplinas.ID_Discip, Disciplinas.NomeCompleto, Disciplinas.NomeReduzido, Disciplinas.Abrev1, Grupos.ID_Grupo, CurriculosN1.ProvaGlobal, CurriculosN1.Ordem, CurriculosN1.Terminal, CurriculosN1.Ano, Grupos.Grelha "
                            strSQL = strSQL & "FROM Grupos RIGHT JOIN (Matric LEFT JOIN (CursosN1 RIGHT JOIN (Disciplinas RIGHT JOIN CurriculosN1 ON Disciplinas.ID_Discip = CurriculosN1.ID_Discip) ON CursosN1.ID_Curso = CurriculosN1.ID_Curso) ON Matric.ID_Curriculo = CurriculosN1.ID_Curriculo) ON Grupos.ID_Grupo = CurriculosN1.ID_Grupo "
                            strSQL = strSQL & "WHERE (((Matric.Numero)=" & Trim(Num) & ") AND ((AnoLectivo)=" & Trim(anolectivo) & ")AND ((Matric.ID_Matric)=" & Trim(ID_Matric) & ")) "
                            strSQL = strSQL & "ORDER BY CurriculosN1.ORDEM"

                        Case Else
                            strSQL = "SELECT Matric.*, Disciplinas.ID_Discip, Disciplinas.NomeCompleto, Disciplinas.NomeReduzido, Disciplinas.Abrev1, Cursos.Ciclo, Grupos.ID_Grupo, Curriculo.ProvaGlobal, Curriculo.Ordem, Curriculo.Terminal, Curriculo.Ano, Grupos.Grelha "
                            strSQL = strSQL & "FROM Grupos RIGHT JOIN (Matric LEFT JOIN (Cursos RIGHT JOIN (Disciplinas RIGHT JOIN Curriculo ON Disciplinas.ID_Discip = Curriculo.ID_Discip) ON Cursos.ID_Curso = Curriculo.ID_Curso) ON Matric.ID_Curriculo = Curriculo.ID_Curriculo) ON Grupos.ID_Grupo = Curriculo.ID_Grupo "
                            strSQL = strSQL & "WHERE (((Matric.Numero)=" & Trim(Num) & ") AND ((AnoLectivo)=" & Trim(anolectivo) & ")AND ((Matric.ID_Matric)=" & Trim(ID_Matric) & ")) "
                            strSQL = strSQL & "ORDER BY Curriculo.ORDEM"
                    End Select
                    rsCurso.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

                    ' In VB.NET, a Dim inside a loop without an initializer keeps its value from
                    ' the previous pass. The explicit "= Nothing" on each of these variables stops
                    ' one subject's values from leaking into the next.
                    While Not rsCurso.EOF
                        Dim cNotas1 As String = Nothing
                        Dim cNotas2 As String = Nothing
                        Dim cNotas3 As String = Nothing
                        Dim cNotas_interm1 As String = Nothing
                        Dim cNotas_interm2 As String = Nothing
                        Dim cNotas_interm3 As String = Nothing
                        Dim cNotas_Prova_global_1 As String = Nothing
                        Dim notaCI_Disciplina As String = Nothing
                        Dim auxID_Situacao As String = Nothing
                        Dim cFaltasI As String = Nothing
                        Dim cFaltasJ As String = Nothing
                        Dim cNotas_PG_2 As String = Nothing
                        Dim nNotas_PG_2 As String = Nothing
                        Dim CFD As String = Nothing
                        Dim CIF As String = Nothing
                        ' A subject whose situation is "--" is skipped completely, so no row is
                        ' added for it.
                        If CStr(rsCurso.Fields("ID_Situacao").Value) <> "--" Then
                            Ordem = rsCurso.Fields("ORDEM").Value
                            ' A subject that belongs to a group is shown with its grid in
                            ' brackets, so Abrev1 "A" with Grelha "B" gives "A (B)". Without a
                            ' group, only Abrev1 is shown.
                            If CInt(rsCurso.Fields("ID_Grupo").Value) > 0 Then
                                DescrDisc = CStr(rsCurso.Fields("Abrev1").Value) & " (" & CStr(rsCurso.Fields("Grelha").Value) & ")"
                            Else
                                DescrDisc = rsCurso.Fields("Abrev1").Value.ToString
                            End If
                            If IsDate(rsCurso.Fields("DataSituacao").Value) Then
                                DataSituacao = rsCurso.Fields("DataSituacao").Value
                            End If

                            ' Calling ToString on a DBNull gives an empty string. A missing grade
                            ' is therefore "" here, and the non-numeric checks further down skip
                            ' it.
                            cNotas1 = rsCurso.Fields("Nota_1").Value.ToString
                            cNotas2 = rsCurso.Fields("Nota_2").Value.ToString
                            cNotas3 = rsCurso.Fields("Nota_3").Value.ToString
                            cNotas_interm1 = rsCurso.Fields("AvalInterm1").Value.ToString
                            cNotas_interm2 = rsCurso.Fields("AvalInterm2").Value.ToString
                            cNotas_interm3 = rsCurso.Fields("AvalInterm3").Value.ToString
                            ' A CIF value is shown only for "N" courses and only when Nota_CIF is
                            ' not "0"; otherwise it is "-". A DBNull Nota_CIF gives "", which is
                            ' not "0", so an "N" course then shows an empty CIF.
                            If CursoN1 = True And rsCurso.Fields("Nota_CIF").Value.ToString <> "0" Then
                                CIF = rsCurso.Fields("Nota_CIF").Value.ToString
                            Else
                                CIF = "-"
                            End If
                            ' For situations X, M and AS, Nota_CI is shown, or "-" when it is
                            ' empty or the course is an "N" course. For AM, TR and EF, the
                            ' situation code itself is shown and registered through VerificaAlinea
                            ' with type 1. Any other code leaves notaCI_Disciplina as Nothing.
                            Select Case rsCurso.Fields("ID_Situacao").Value.ToString
                                Case "X", "M", "AS"
                                    notaCI_Disciplina = IIf(rsCurso.Fields("Nota_CI").Value.ToString <> "" And CursoN1 = False, rsCurso.Fields("Nota_CI").Value, "-").ToString
                                Case "AM", "TR", "EF"
                                    notaCI_Disciplina = rsCurso.Fields("ID_Situacao").Value.ToString
                                    VerificaAlinea(rsCurso.Fields("ID_Situacao").Value.ToString, Alineas, TO_Alineas, 1, Conexao, caminho, 1, "", "")
                            End Select
                            If UsaFaltas = True Then
                                ' Find searches forward from the current row, so the cursor is
                                ' moved back to the first row for each subject. If the search
                                ' finds nothing, or the recordset is empty, rsFalta is at EOF and
                                ' both absence counts show "-".
                                If rsFalta.RecordCount > 0 Then
                                    rsFalta.MoveFirst()
                                    rsFalta.Find("ID_Disciplina='" & CStr(rsCurso.Fields("ID_Discip").Value) & "'")
                                End If

                                If Not rsFalta.EOF = True Then
                                    cFaltasI = rsFalta.Fields("Falta_I").Value.ToString
                                    cFaltasJ = rsFalta.Fields("Falta_J").Value.ToString

                                Else
                                    cFaltasI = "-"
                                    cFaltasJ = "-"

                                End If
                            Else
                                ' Without absence records, the per-term columns are used, and each
                                ' later numeric term replaces the earlier one instead of adding to
                                ' it. For example, FI_1 = 3, FI_2 = 5 and a null FI_3 give "5",
                                ' and if no term is numeric the count stays "0".
                                cFaltasI = "0"
                                If IsNumeric(rsCurso.Fields("FI_1").Value) = True Then
                                    cFaltasI = rsCurso.Fields("FI_1").Value.ToString
                                End If
                                If IsNumeric(rsCurso.Fields("FI_2").Value) = True Then
                                    cFaltasI = CShort(rsCurso.Fields("FI_2").Value).ToString
                                End If
                                If IsNumeric(rsCurso.Fields("FI_3").Value) = True Then
                                    cFaltasI = CShort(rsCurso.Fields("FI_3").Value).ToString
                                End If
                                cFaltasJ = "0"
                                If IsNumeric(rsCurso.Fields("FJ_1").Value) = True Then
                                    cFaltasJ = CShort(rsCurso.Fields("FJ_1").Value).ToString
                                End If
                                If IsNumeric(rsCurso.Fields("FJ_2").Value) = True Then
                                    cFaltasJ = CShort(rsCurso.Fields("FJ_2").Value).ToString
                                End If
                                If IsNumeric(rsCurso.Fields("FJ_3").Value) = True Then
                                    cFaltasJ = CShort(rsCurso.Fields("FJ_3").Value).ToString
                                End If
                            End If
                            ' The first global test grade is shown only where the curriculum marks
                            ' the subject with ProvaGlobal; otherwise it is "--".
                            If CBool(rsCurso.Fields("ProvaGlobal").Value) Then
                                cNotas_Prova_global_1 = rsCurso.Fields("Nota_PG_1").Value.ToString
                            Else
                                cNotas_Prova_global_1 = "--"
                            End If
                            ' For "N" courses, the exams linked in ExamesCursos to this subject's
                            ' discipline and course are checked one by one. The first one that has
                            ' an ExamesSecund record for this student and year supplies the exam
                            ' grade, and the loop then stops.
                            If CursoN1 = True Then
                                Nota_Global = ""
                                strSQL = "SELECT CurriculosN1.ID_Curriculo, ExamesCursos.ID_Discip, ExamesCursos.ID_Curso, ExamesCursos.ID_Exame "
                                strSQL = strSQL & "FROM CurriculosN1 INNER JOIN ExamesCursos ON (CurriculosN1.ID_Discip = ExamesCursos.ID_Discip) AND (CurriculosN1.ID_Curso = ExamesCursos.ID_Curso) "
                                strSQL = strSQL & "WHERE (((CurriculosN1.ID_Curriculo)=" & CStr(rsCurso.Fields("ID_Curriculo").Value) & "));"

                                rsExameGlobal.CursorLocation = CursorLocationEnum.adUseClient
                                rsExameGlobal.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                                If rsExameGlobal.RecordCount > 0 Then

                                    ' The loop moves forward only in the Else branch. The branch
                                    ' that finds a record always leaves with Exit Do, so the loop
                                    ' ends either on a hit or at EOF.
                                    Do While (Not rsExameGlobal.EOF)
                                        strSQL = "SELECT * FROM ExamesSecund "
                                        strSQL = strSQL & "WHERE (((Numero)=" & Num & ") AND ((AnoLectivo)=" & anolectivo & ") AND ((ID_Exame)='" & CStr(rsExameGlobal.Fields("ID_Exame").Value) & "'))"

                                        rsExameSec.CursorLocation = CursorLocationEnum.adUseClient
                                        rsExameSec.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                                        If rsExameSec.RecordCount > 0 Then

                                            ' An enrolment code of 11 or 12 takes Exame1 and a
                                            ' code of 21 takes Exame2; either grade is divided by
                                            ' 10 before Arredonda, so 145 becomes 14.5 before
                                            ' rounding. The grade goes into cNotas_PG_2 or
                                            ' nNotas_PG_2 and the other one is set to "--". With
                                            ' any other code, Nota_Global stays "" and both fields
                                            ' stay Nothing.
                                            Select Case (BuscaInscrExame(rsExameSec, caminho))
                                                Case 11, 12
                                                    Nota_Global = Trim(Arredonda(CSng(rsExameSec.Fields("Exame1").Value) / 10).ToString)
                                                    cNotas_PG_2 = Nota_Global
                                                    nNotas_PG_2 = "--"
                                                Case 21
                                                    Nota_Global = Trim(Arredonda(CSng(rsExameSec.Fields("Exame2").Value) / 10).ToString)
                                                    nNotas_PG_2 = Nota_Global
                                                    cNotas_PG_2 = "--"
                                            End Select
                                            ' For a terminal subject, an internal student gets
                                            ' the final grade from CalculaCFD on the CIF and the
                                            ' exam grade. An external student gets the exam
                                            ' grade itself. Interno records which case
                                            ' applied, for the pass note below.
                                            If CBool(rsCurso.Fields("Terminal").Value) Then
                                                If CBool(rsExameSec.Fields("Interno").Value) Then
                                                    Interno = True
                                                    If Nota_Global <> "" Then
                                                        CFD = CalculaCFD(rsCurso.Fields("Nota_CIF").Value.ToString, Nota_Global).ToString
                                                    End If
                                                Else
                                                    Interno = False
                                                    If Nota_Global <> "" Then
                                                        CFD = Nota_Global
                                                    End If
                                                End If
                                            End If
                                            rsExameSec.Close()
                                            Exit Do
                                        Else
                                            rsExameGlobal.MoveNext()
                                            rsExameSec.Close()
                                        End If
                                    Loop

                                Else
                                    ' When the subject has no linked exam, both exam fields show
                                    ' "--". A terminal subject then takes its final grade straight
                                    ' from the raw Nota_CIF value.
                                    cNotas_PG_2 = "--"
                                    nNotas_PG_2 = "--"
                                    If CBool(rsCurso.Fields("Terminal").Value) Then
                                        CFD = rsCurso.Fields("Nota_CIF").Value.ToString
                                    End If
                                End If
                                rsExameGlobal.Close()
                                ' A subject that is not terminal always shows "--" as its final
                                ' grade, whatever the exam lookup set.
                                If Not CBool(rsCurso.Fields("Terminal").Value) Then
                                    CFD = "--"
                                End If
                                ' Only an external student with an exam grade on a terminal
                                ' subject gets a direct verdict from that grade: 10 or more gives
                                ' "Aprovado", so "9" gives "Não Aprovado". CShort requires
                                ' Nota_Global to be numeric. In every other case the note is left
                                ' empty and is filled from Encerramento below.
                                If CBool(rsCurso.Fields("Terminal").Value) Then
                                    If Nota_Global <> "" Then
                                        If Interno = False Then
                                            If CShort(Nota_Global) >= 10 Then
                                                Observ2 = "Aprovado"
                                            Else
                                                Observ2 = "Não Aprovado"
                                            End If
                                        Else
                                            Observ2 = ""
                                        End If
                                    Else
                                        Observ2 = ""
                                    End If
                                Else
                                    Observ2 = ""

                                End If
                                ' The closing codes P, NP, A and NA map to fixed notes. Any other
                                ' value, including DBNull (which gives ""), shows "----".
                                If Observ2 = "" Then
                                    Select Case rsCurso.Fields("Encerramento").Value.ToString
                                        Case "P"
                                            Observ2 = "Progride"
                                        Case "NP"
                                            Observ2 = "Não Progride"
                                        Case "A"
                                            Observ2 = "Aprovado"
                                        Case "NA"
                                            Observ2 = "Não Aprovado"
                                        Case Else
                                            Observ2 = "----"
                                    End Select
                                End If

                            Else
                                ' Outside the "N" courses, the note is "Transita" when the
                                ' enrolment's Transita flag is set and Nothing otherwise. When
                                ' Nota_CE_2 has a value, it is shown as the exam grade and Nota_CI
                                ' as the final grade. When Nota_CE_2 is empty, both show "--".
                                If AuxTriinicial = True Then
                                    Observ2 = "Transita"
                                Else
                                    Observ2 = Nothing
                                End If
                                cNotas_PG_2 = rsCurso.Fields("Nota_CE_2").Value.ToString
                                If String.IsNullOrEmpty(cNotas_PG_2) = False Then
                                    CFD = rsCurso.Fields("Nota_CI").Value.ToString
                                Else
                                    CFD = "--"
                                    cNotas_PG_2 = "--"
                                End If

                            End If
                            ' A non-empty grade that is not numeric is registered through
                            ' VerificaAlinea. A value ending in ")" goes in as type 3 with no
                            ' cycle, and any other value as type 2 with this enrolment's Ciclo.
                            ' The same rule is applied to all three terms.
                            If Not IsNumeric(cNotas1) And cNotas1 <> "" Then
                                If Right(cNotas1, 1) = ")" Then
                                    ' Alineas and TO_Alineas are passed to every VerificaAlinea
                                    ' call and become AlineasFinal and NAlineas at the end. So
                                    ' whatever those calls collect in them reaches the result.
                                    VerificaAlinea(cNotas1, Alineas, TO_Alineas, 3, Conexao, caminho, 1, "", "")
                                Else
                                    VerificaAlinea(cNotas1, Alineas, TO_Alineas, 2, Conexao, caminho, 1, "", Ciclo)
                                End If
                            End If
                            If Not IsNumeric(cNotas2) And cNotas2 <> "" Then
                                If Right(cNotas2, 1) = ")" Then
                                    VerificaAlinea(cNotas2, Alineas, TO_Alineas, 3, Conexao, caminho, 1, "", "")
                                Else
                                    VerificaAlinea(cNotas2, Alineas, TO_Alineas, 2, Conexao, caminho, 1, "", Ciclo)
                                End If
                            End If
                            If Not IsNumeric(cNotas3) And cNotas3 <> "" Then
                                If Right(cNotas3, 1) = ")" Then
                                    VerificaAlinea(cNotas3, Alineas, TO_Alineas, 3, Conexao, caminho, 1, "", "")
                                Else
                                    VerificaAlinea(cNotas3, Alineas, TO_Alineas, 2, Conexao, caminho, 1, "", Ciclo)
                                End If
                            End If
                            ' The row carries the student number and curriculum order, so a caller
                            ' can group or sort the subjects. It also carries the class
                            ' ConsultaWeb flags, which are copied unchanged onto every subject row
                            ' of the enrolment.
                            NotaDisciplina = New subclNotasFaltasD(Num, Ordem, DescrDisc, Ano, Turma, cNotas1, cNotas2, cNotas3, cNotas_interm1, cNotas_interm2, cNotas_interm3, cNotas_Prova_global_1, notaCI_Disciplina, auxID_Situacao, cFaltasI, cFaltasJ, cNotas_PG_2, nNotas_PG_2, CFD, CIF, Observ2, DataSituacao, ConsultaWeb1, ConsultaWeb2, ConsultaWeb3)
                            ListaNotas.Add(NotaDisciplina)
                        End If
                        rsCurso.MoveNext()

                    End While
                    ' rsFalta is closed only when UsaFaltas was true, because only then was it
                    ' opened for this enrolment.
                    rsCurso.Close()
                    If UsaFaltas Then
                        rsFalta.Close()
                    End If

                    ' For "N" courses, each external exam (Interno = 0) this student has in the
                    ' year is matched to a subject. The exam is first looked up in ExamesCursos
                    ' for this course. If it is not linked there, the lookup falls back to Exames
                    ' by exam id alone.
                    If CursoN1 = True Then
                        strSQL = "SELECT ExamesSecund.* From ExamesSecund "
                        strSQL = strSQL & "WHERE (((ExamesSecund.Numero)=" & Num & ") AND ((ExamesSecund.AnoLectivo)=" & anolectivo & ") AND ((ExamesSecund.Interno)=0));"
                        rsExameSec.CursorLocation = CursorLocationEnum.adUseClient
                        rsExameSec.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

                        Do While (Not rsExameSec.EOF)
                            Nota_Global = ""
                            strSQL = "SELECT ExamesCursos.* FROM ExamesCursos "
                            strSQL = strSQL & "WHERE (((ExamesCursos.ID_Exame)='" & CStr(rsExameSec.Fields("ID_Exame").Value) & "') AND ((ExamesCursos.ID_Curso)='" & ID_Curso & "'));"

                            rsExame.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                            ID_Disc = ""
                            nome_disciplina = ""
                            If rsExame.RecordCount <= 0 Then
                                strSQL = "SELECT * FROM Exames "
                                strSQL = strSQL & "WHERE (((ID_Exame)='" & CStr(rsExameSec.Fields("ID_Exame").Value) & "'))"
                                rsExame.Close()
                                rsExame.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                            End If
                            If rsExame.RecordCount > 0 Then

                                ' The cursor moves to the last row and back to the first, so the
                                ' scan below starts at the first row.
                                rsExame.MoveLast()
                                rsExame.MoveFirst()

                                ' Each subject of the exam is checked against the student's
                                ' HabilN1 curricula. The first match sets ID_Disc, ID_Curriculo,
                                ' Ordem_aux and nome_disciplina, using the same "Abrev1 (Grelha)"
                                ' rule as the main subjects. With no match, these values stay ""
                                ' or keep their earlier values.
                                Do While (Not rsExame.EOF)

                                    strSQL = "SELECT HabilN1.NUMERO, HabilN1.ID_Curriculo, CurriculosN1.ID_Discip, CurriculosN1.Ordem, Disciplinas.Abrev1, CurriculosN1.ID_Grupo, CurriculosN1.Ano, CurriculosN1.Terminal, Grupos.Grelha "
                                    strSQL = strSQL & "FROM ((HabilN1 LEFT JOIN CurriculosN1 ON HabilN1.ID_Curriculo = CurriculosN1.ID_Curriculo) LEFT JOIN Disciplinas ON CurriculosN1.ID_Discip = Disciplinas.ID_Discip) LEFT JOIN Grupos ON CurriculosN1.ID_Grupo = Grupos.ID_Grupo "
                                    strSQL = strSQL & "WHERE (((HabilN1.NUMERO)=" & Num & ") AND ((CurriculosN1.ID_Discip)='" & CStr(rsExame.Fields("ID_Discip").Value) & "'));"

                                    rsHabil.CursorLocation = CursorLocationEnum.adUseClient
                                    rsHabil.Open(strSQL, Conexao, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
                                    If rsHabil.RecordCount > 0 Then

                                        ID_Disc = rsExame.Fields("ID_Discip").Value
                                        ID_Curriculo = rsHabil.Fields("ID_Curriculo").Value
                                        Ordem_aux = rsHabil.Fields("Ordem").Value
                                        If CInt(rsHabil.Fields("ID_Grupo").Value) > 0 Then
                                            nome_disciplina = CStr(rsHabil.Fields("Abrev1").Value) & " (" & CStr(rsHabil.Fields("Grelha").Value) & ")"
                                        Else
                                            nome_disciplina = rsHabil.Fields("Abrev1").Value
                                        End If

                                        rsHabil.Close()
                                        Exit Do
                                    Else
                                        rsHabil.Close()
                                        rsExame.MoveNext()

                                    End If
                                Loop

                            End If
                            rsExame.Close()
                            rsExameSec.MoveNext()
                        Loop

                        rsExameSec.Close()
                    Else
                        If AuxTriinicial = True Then
                            Observ2 = "Transita"
                        End If
                    End If
                    rsAluno.MoveNext()
                    Prg = Prg + 1
                    ' Progresso is a class-level percentage of enrolment rows processed. With 3
                    ' rows, after the second one it is CInt(66.67) = 67.
                    Progresso = CInt(Prg / rsAluno.RecordCount * 100)
                Loop

                rsAluno.Close()

            Else
                ' The empty recordset is closed here because this path returns before the close
                ' that follows the loop.
                rsAluno.Close()
                Observ = "Aluno Inexistente!"
                Resultado = New clNotasFaltasD(Observ, Escola, NAlineas, AlineasFinal, ListaNotasFinal)
                Return Resultado
            End If

            ' On the normal path the message is cleared and the school fields read at the start
            ' are copied into Escola.
            Observ = ""
            Escola.Codigo_Escola = codigo_escola
            Escola.Nome_escola = nome_escola
            Escola.Mail_Escola = mail_escola

            NAlineas = TO_Alineas
            AlineasFinal = Alineas
            ListaNotasFinal = ListaNotas
            ' The result still carries an empty list in this case, and the message explains it.
            ' This also happens when every subject row was skipped because its situation was "--".
            If ListaNotasFinal.Count = 0 Then
                Observ = "O Aluno não se encontra matriculado no presente Ano Lectivo!"
            End If

            Resultado = New clNotasFaltasD(Observ, Escola, NAlineas, AlineasFinal, ListaNotasFinal)
            ' The connection is closed here, and the Finally block closes it only if it is still
            ' open, so it is never closed twice.
            Conexao.Close()
            Return Resultado

        Catch ex As Exception
            ' On any error, the message and stack trace are written through Gera_Xml2 and also
            ' returned as the message. The lists are still Nothing unless the failure came after
            ' they were assigned.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Observ = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace
            Resultado = New clNotasFaltasD(Observ, Escola, NAlineas, AlineasFinal, ListaNotasFinal)
            Return Resultado
        Finally
            ' Finally runs on every return, including the early ones for license, student number
            ' and empty enrolment. On all those paths it closes a connection that was opened
            ' successfully.
            If Conexao.State = ObjectStateEnum.adStateOpen Then Conexao.Close()
        End Try
    End Function

End Class
