' Two report builders load a student's subject results for the current school year from a SQL
' Server database through ADODB. Each opens its own connection, checks a licence, reads the year
' from configServidor and the school's code, email and name (prefixed with its type designation)
' into non-local variables, then reads the student's rows. The first returns one clNotasFaltasV
' entry per enrolled subject, each with its module grades. The second returns one clNotasFaltasN
' entry per night-course subject unit, with absence totals. Failures are returned as the message
' of the result object rather than thrown.
Imports ADODB

Partial Public Class trunca042007

    ''' <summary>
    ''' Returns one subclNotasFaltasV per subject row for student Numero in the server's school
    ''' year; caminho selects credentials, server and where Gera_Xml2 writes. A licence failure, a
    ''' Numero of zero or less, or no rows yields a message with a Nothing list.
    ''' </summary>
    Public Function GerarNF_Aluno_2_3_SDiurnoVocacional(ByVal Numero As Long, ByVal caminho As String) As clNotasFaltasV
        Dim situacao, linha, nome_curso, disciplina, matricula As String
        Dim ano, ordem, ano_lectivoNovo, regra1, ID_matrica, turma, nota, Iteracao, ano_tmp As Integer
        Dim usaFaltas As Boolean
        Dim consultaWeb, consultaWeb2, consultaWeb3 As Boolean
        Dim grupoDisciplina, nome_turma, anotacao, mensagem As String
        Dim alneasAula() As tpAlineas
        Dim ListAnotaAula() As tpAlineas = Nothing 'array de alineas
        Dim objEscola As clEscola
        Dim objNotasFaltas As clNotasFaltasV ' OBJECTO
        Dim objNotas As subclNotasFaltasV ' OBJECTO
        Dim objListNotas, listaNotas As List(Of subclNotasFaltasV)
        Dim objNotasV As List(Of subclModulosNotasFaltasV)
        Dim numero_aluno1, ID_AlunoNovo As Long
        Dim oConn As New ADODB.Connection
        Dim ano_tuma As New Ano_Turma_Regime
        ano_tuma.Numero = Numero
        ano_tuma.Caminho_Winga = caminho
        Dim drNF, drA, drD, drP, drDA, drMatricula, drMT_Al, drMod As ADODB.Recordset
        drNF = New ADODB.Recordset
        drA = New ADODB.Recordset
        drD = New ADODB.Recordset
        drP = New ADODB.Recordset
        drDA = New ADODB.Recordset
        drMatricula = New ADODB.Recordset
        drMT_Al = New ADODB.Recordset
        drMod = New ADODB.Recordset
        anotacao = Nothing
        nome_curso = Nothing
        Dim strSql3, strConn As String
        Dim legenda_retencao As String = Nothing
        regra1 = 0
        ID_AlunoNovo = 0
        disciplina = Nothing
        situacao = Nothing
        objEscola = New clEscola("", "", "")
        alneasAula = Nothing
        listaNotas = Nothing
        objNotasV = New List(Of subclModulosNotasFaltasV)
        objListNotas = New List(Of subclNotasFaltasV)
        nome_turma = Nothing
        linha = Nothing
        matricula = Nothing
        ' The catalog is fixed to Miretec; the password, the user and the server all come from
        ' lookups keyed by caminho.
        strConn = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        strConn = strConn + "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        strConn = strConn + "Initial Catalog=Miretec;Data Source=" + VerificaServidor(caminho)
        Try
            oConn.Open(strConn)
            ' Licence code 1005 is checked on the open connection before any school data is read;
            ' on failure listaNotas is still Nothing, so the caller gets only the message.
            If VerificarLicenca(oConn, 1005, caminho, False) = False Then
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)
                Return New clNotasFaltasV("Licença Inválida ou inexistente!", objEscola, listaNotas)
            Else
                ' Verificar ano do Servidor
                drNF.Open("select * from configServidor;", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ' Only the first configServidor row is used; CShort throws above 32767, and the
                ' Catch turns that into an error message.
                ano_lectivoNovo = CShort(drNF.Fields("anolectivo").Value)
                drNF.Close()
                ' Only the first Escola row is read; codigo_escola, nome_escola, mail_escola and
                ' tipo_escola are not declared here, so their values outlive the call.
                drNF.Open("select * from Escola;", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                codigo_escola = drNF.Fields("codigonovo").Value
                nome_escola = drNF.Fields("escola").Value.ToString
                If drNF.Fields("email").Value Is DBNull.Value Then
                    mail_escola = ""
                Else
                    mail_escola = drNF.Fields("email").Value
                End If
                tipo_escola = drNF.Fields("ID_Tipo").Value
                drNF.Close()
                drNF.Open("select * from Tipo where id_tipo= " + CStr(tipo_escola) + ";", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ' The Tipo designation goes before the school name, so designation D and name N
                ' give "D N".
                nome_escola = drNF.Fields("designaçao").Value.ToString + " " + nome_escola
                drNF.Close()
                strSql3 = "SELECT Matric_Ident.*, Matric.Nota_3, Turmas.Ano, Turmas.Turma, Turmas.USAFALTAS, "
                strSql3 += "Turmas.ConsultaWeb1, Turmas.ConsultaWeb2, Turmas.ConsultaWeb3, Curriculo.Id_Discip, Disciplinas.Abrev1 as Disciplina, Curriculo.Ordem "
                strSql3 += "FROM Matric_Ident "
                strSql3 += "INNER JOIN Matric ON Matric_Ident.ID_Matric = Matric.ID_Matric "
                strSql3 += "INNER JOIN Curriculo ON Matric.ID_Curriculo = Curriculo.ID_Curriculo "
                strSql3 += "INNER JOIN Disciplinas ON Disciplinas.ID_Discip = Curriculo.ID_Discip "
                ' Enrolments with no class are still returned; their Turmas columns are then
                ' DBNull, read below as 0, False or "".
                strSql3 += "LEFT OUTER JOIN Turmas ON Matric_Ident.ID_Turma = Turmas.ID_Turma "
                ' A Numero of zero or less returns before the query runs; the Finally block still
                ' closes the connection.
                If ano_tuma.Numero > 0 Then
                    strSql3 += "WHERE (((Matric_Ident.Numero)=" + CStr(ano_tuma.Numero) + ")" + " AND ((Matric_Ident.AnoLectivo)=" + Trim(CStr(ano_lectivoNovo)) + ") );"
                Else
                    Return New clNotasFaltasV("Aluno Inexistente!", objEscola, listaNotas)
                End If
                ' A client-side cursor is set so RecordCount holds the real row count; a server
                ' cursor may report -1 and would fail the check below.
                drNF.CursorLocation = CursorLocationEnum.adUseClient
                drNF.Open(strSql3, oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                Dim iteracaoAluno As Integer = 0
                If drNF.RecordCount > 0 Then
                    While drNF.EOF = False
                        numero_aluno1 = drNF.Fields("Numero").Value
                        nome_curso = drNF.Fields("ID_Curso").Value
                        ID_matrica = drNF.Fields("ID_Matric").Value
                        ' Turmas columns can be DBNull because of the outer join, so each one
                        ' falls back to False or 0.
                        usaFaltas = IIf(IsDBNull(drNF.Fields("UsaFaltas").Value), False, drNF.Fields("UsaFaltas").Value)
                        turma = IIf(IsDBNull(drNF.Fields("Id_Turma").Value), 0, drNF.Fields("Id_Turma").Value)
                        ano = IIf(IsDBNull(drNF.Fields("Ano").Value), 0, drNF.Fields("Ano").Value)
                        nome_turma = drNF.Fields("Turma").Value.ToString
                        Dim transita As Boolean = False
                        transita = drNF.Fields("Transita").Value
                        nota = Nothing
                        ' A DBNull Nota_3 converts to an empty string, so nota keeps Nothing,
                        ' which for an Integer is 0; such a subject is passed with grade 0.
                        If String.IsNullOrEmpty(drNF.Fields("Nota_3").Value.ToString) = False Then
                            nota = drNF.Fields("NotaFinal").Value
                        End If
                        grupoDisciplina = ""
                        disciplina = drNF.Fields("Disciplina").Value
                        ordem = drNF.Fields("Ordem").Value
                        situacao = drNF.Fields("ID_Situacao").Value.ToString
                        consultaWeb = IIf(IsDBNull(drNF.Fields("ConsultaWeb1").Value), False, drNF.Fields("ConsultaWeb1").Value)
                        consultaWeb2 = IIf(IsDBNull(drNF.Fields("ConsultaWeb2").Value), False, drNF.Fields("ConsultaWeb2").Value)
                        consultaWeb3 = IIf(IsDBNull(drNF.Fields("ConsultaWeb3").Value), False, drNF.Fields("ConsultaWeb3").Value)
                        Select Case ano
                            Case 6
                                grupoDisciplina = "2"
                            Case 7, 8, 9
                                grupoDisciplina = "3"
                            Case 10, 11, 12
                                grupoDisciplina = "S"
                        End Select
                        ' Module grades are fetched once per subject row on the same open
                        ' connection, keyed by the student number and that row's ID_Discip.
                        objNotasV = ListaNotasModulosVocacional(Numero, drNF.Fields("ID_Discip").Value.ToString, oConn, caminho)
                        ' Rows are added in the order the query returns them, since it has no
                        ' ORDER BY.
                        objNotas = New subclNotasFaltasV(numero_aluno1, ano, nome_turma, ordem, disciplina, situacao, nota, objNotasV)
                        objListNotas.Add(objNotas)
                        drNF.MoveNext()
                    End While
                    drNF.Close()
                Else
                    drNF.Close()
                    Return New clNotasFaltasV("Aluno Inexistente!", objEscola, listaNotas)
                End If
                mensagem = ""
                objEscola.Codigo_Escola = codigo_escola
                objEscola.Nome_escola = nome_escola
                objEscola.Mail_Escola = mail_escola
                ano_tmp = Iteracao
                alneasAula = ListAnotaAula
                ' listaNotas stays Nothing until here, so an exception raised inside the loop
                ' returns a result with no list.
                listaNotas = objListNotas
                If listaNotas.Count = 0 Then
                    mensagem = "O Aluno não se encontra matriculado no presente Ano Lectivo!"
                End If
                objNotasFaltas = New clNotasFaltasV(mensagem, objEscola, listaNotas)
                oConn.Close()
                Return objNotasFaltas
            End If
        Catch ex As Exception
            ' The message and stack trace are both written through Gera_Xml2 and returned as the
            ' result's message text.
            Gera_Xml2("Mensagem: " + ex.Message() + " Linha: " + ex.StackTrace, caminho)
            Return New clNotasFaltasV("Mensagem: " + ex.Message() + " Linha: " + ex.StackTrace, objEscola, listaNotas)
        Finally
            ' The success path has already closed the connection, so the state test stops a second
            ' Close.
            If oConn.State = ObjectStateEnum.adStateOpen Then oConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns one subclNotasFaltasN per night-course unit row for student Numero in the server's
    ''' school year, each with summed unjustified and justified absences for its subject; the list
    ''' is Nothing on licence failure.
    ''' </summary>
    Public Function GerarNF_Aluno_2_3_SNocturno(ByVal Numero As Long, ByVal caminho As String) As clNotasFaltasN
        Dim turma As String
        Dim ordem1, Unidade, ano_lectivoNovo As Integer
        Dim Falta_I, Falta_J As Integer
        Dim situacao, disciplina1, mensagem As String
        Dim consultaWeb, consultaWeb2, consultaWeb3 As Boolean
        Dim data_situacao1 As Date
        Dim numero_aluno1 As Long
        Dim objEscola1 As clEscola
        Dim objNotasFaltas As clNotasFaltasN ' OBJECTO
        Dim listNotasFaltas As List(Of subclNotasFaltasN) 'Lista notas alunos
        Dim objNotasFaltas11 As subclNotasFaltasN             'Objecto NotasFaltas alunos
        Dim notaFaltas As List(Of subclNotasFaltasN)
        Dim drMT_Al, drA, drTotFalta As ADODB.Recordset
        Dim Aluno As Ano_Turma_Regime
        Dim oConn As ADODB.Connection
        oConn = New ADODB.Connection
        Aluno = New Ano_Turma_Regime
        Aluno.Numero = Numero
        Aluno.Caminho_Winga = caminho
        drMT_Al = New ADODB.Recordset
        drA = New ADODB.Recordset
        drTotFalta = New ADODB.Recordset
        objEscola1 = New clEscola("", "", "")
        notaFaltas = Nothing
        turma = Nothing
        disciplina1 = Nothing
        situacao = Nothing
        listNotasFaltas = New List(Of subclNotasFaltasN)
        Dim strSql4 As String
        Dim strConn As String
        strConn = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        strConn = strConn + "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        strConn = strConn + "Initial Catalog=Miretec;Data Source=" + VerificaServidor(caminho)
        Try
            oConn.Open(strConn)
            If VerificarLicenca(oConn, 1005, caminho, False) = False Then
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)
                Return New clNotasFaltasN("Licença Inválida ou inexistente!", objEscola1, notaFaltas)
            Else
                ' Verificar ano do Servidor
                drMT_Al.Open("select * from configServidor;", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ano_lectivoNovo = CShort(drMT_Al.Fields("anolectivo").Value)
                drMT_Al.Close()
                drMT_Al.Open("select * from Escola;", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                codigo_escola = drMT_Al.Fields("codigonovo").Value
                nome_escola = drMT_Al.Fields("escola").Value.ToString
                If drMT_Al.Fields("email").Value Is DBNull.Value Then
                    mail_escola = ""
                Else
                    mail_escola = drMT_Al.Fields("email").Value
                End If
                tipo_escola = drMT_Al.Fields("ID_Tipo").Value
                drMT_Al.Close()
                drMT_Al.Open("select * from Tipo where id_tipo= " + CStr(tipo_escola) + ";", oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                nome_escola = drMT_Al.Fields("designaçao").Value.ToString + " " + nome_escola
                drMT_Al.Close()

                ' The totals query below reads #TotaisFaltas right after this call; a # table
                ' exists only within its session, so this call and that query must share oConn.
                total_faltas_alunoNocturno(Numero, ano_lectivoNovo, oConn, caminho)
                ' Absences are summed per student and discipline for the year; HAVING keeps only
                ' student Numero, giving at most one row per ID_Disciplina.
                strSql4 = "SELECT #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina, Sum(#TotaisFaltas.Falta_I) AS Falta_I, sum(#TotaisFaltas.Falta_J) AS Falta_J FROM #TotaisFaltas " + _
                            "WHERE (((#TotaisFaltas.Ano_Lectivo)=" + CStr(ano_lectivoNovo) + ")) "
                strSql4 = strSql4 + "GROUP BY #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina HAVING (((#TotaisFaltas.N_Aluno)=" + Trim(CStr(Numero)) + "))"
                ' The client cursor gives a valid RecordCount and lets Find move over rows that
                ' are already in memory.
                drTotFalta.CursorLocation = CursorLocationEnum.adUseClient
                drTotFalta.Open(strSql4, oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                strSql4 = "SELECT Nocturno.Numero, Nocturno.Turma, Nocturno_Turmas.ConsultaWeb1, Nocturno_Turmas.ConsultaWeb2, Nocturno_Turmas.ConsultaWeb3, CURRICULOSNOC.ID_Discip, CURRICULOSNOC.Ordem, Disciplinas.NomeCompleto, Grupos.ID_Grupo, "
                strSql4 += "Grupos.Grelha, Nocturno.Unidade, CURRICULOSNOC.Unidades, Nocturno.ID_Situacao, Nocturno.DataSituacao "
                ' The right outer join keeps Nocturno rows that have no matching curriculum entry,
                ' whose curriculum columns then come back as DBNull.
                strSql4 += "FROM Disciplinas INNER JOIN CURRICULOSNOC LEFT OUTER JOIN Grupos ON CURRICULOSNOC.ID_Grupo = Grupos.ID_Grupo ON Disciplinas.ID_Discip = CURRICULOSNOC.ID_Discip RIGHT OUTER JOIN "
                strSql4 += "Nocturno ON CURRICULOSNOC.ID_Curriculo = Nocturno.ID_Curriculo LEFT OUTER JOIN "
                strSql4 += "Nocturno_Turmas ON Nocturno.ID_Turma = Nocturno_Turmas.ID_Turma "
                ' Rows whose ID_Situacao is NULL or empty are excluded, so only units with a
                ' recorded situation appear.
                strSql4 += "WHERE (Nocturno.Numero)=" + Trim(CStr(Numero)) + "  AND (Nocturno.AnoLectivo = " + CStr(ano_lectivoNovo) + ") AND ((NOT Nocturno.ID_Situacao IS NULL) and (Nocturno.ID_Situacao<>'')) "
                ' Output is grouped by curriculum order and then by unit, so a subject's units are
                ' listed one after another.
                strSql4 += "ORDER BY CURRICULOSNOC.Ordem, Nocturno.Unidade;"
                drMT_Al.Open(strSql4, oConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                While drMT_Al.EOF = False
                    numero_aluno1 = drMT_Al.Fields("Numero").Value
                    turma = drMT_Al.Fields("Turma").Value.ToString

                    ordem1 = drMT_Al.Fields("Ordem").Value
                    disciplina1 = drMT_Al.Fields("NomeCompleto").Value.ToString
                    Unidade = drMT_Al.Fields("Unidade").Value
                    situacao = drMT_Al.Fields("ID_Situacao").Value.ToString
                    consultaWeb = drMT_Al.Fields("ConsultaWeb1").Value
                    consultaWeb2 = drMT_Al.Fields("ConsultaWeb2").Value
                    consultaWeb3 = drMT_Al.Fields("ConsultaWeb3").Value
                    ' A DataSituacao that is not a date leaves data_situacao1 as Nothing, which is
                    ' Date.MinValue.
                    If IsDate(drMT_Al.Fields("DataSituacao").Value) Then
                        data_situacao1 = drMT_Al.Fields("DataSituacao").Value
                    Else
                        data_situacao1 = Nothing
                    End If

                    ' Absence counts are reset for each row, so a subject with no totals row
                    ' reports 0 and 0 and never reuses the previous subject's values.
                    Falta_I = 0
                    Falta_J = 0
                    ' Find searches forward from the current row, so the cursor is rewound first;
                    ' otherwise a subject whose totals row lies above the last match would not be
                    ' found.
                    If drTotFalta.RecordCount > 0 Then
                        drTotFalta.MoveFirst()
                        drTotFalta.Find("ID_Disciplina='" + CStr(drMT_Al.Fields("ID_Discip").Value) + "'", 0, SearchDirectionEnum.adSearchForward)
                    End If

                    ' Find leaves the cursor at EOF when nothing matches, and an empty totals set
                    ' is already at EOF, so both cases keep the zeros.
                    If Not drTotFalta.EOF Then
                        Falta_I = drTotFalta.Fields("Falta_I").Value
                        Falta_J = drTotFalta.Fields("Falta_J").Value
                    End If

                    objNotasFaltas11 = New subclNotasFaltasN(numero_aluno1, turma, ordem1, disciplina1, Unidade, situacao, data_situacao1, Falta_I, Falta_J, consultaWeb, consultaWeb2, consultaWeb3)
                    listNotasFaltas.Add(objNotasFaltas11)
                    drMT_Al.MoveNext()
                End While
                ' Both recordsets are closed before the temporary tables are dropped.
                drMT_Al.Close()
                drTotFalta.Close()
                mensagem = ""
                objEscola1.Codigo_Escola = codigo_escola
                objEscola1.Nome_escola = nome_escola
                objEscola1.Mail_Escola = mail_escola
                notaFaltas = listNotasFaltas
                ' An empty list means no unit row had a situation for this year, which is reported
                ' as the student not being enrolled.
                If notaFaltas.Count = 0 Then
                    mensagem = "O Aluno não se encontra matriculado no presente Ano Lectivo!"
                End If
                ' Each DROP throws if its table is absent on this session; the Catch then returns
                ' that error message instead of the list.
                oConn.Execute("DROP TABLE #Faltas_cruzada")
                oConn.Execute("DROP TABLE #TotaisFaltas")
                oConn.Execute("DROP TABLE #Nocturno")
                oConn.Execute("DROP TABLE #Faltas_temp")
                oConn.Close()
                objNotasFaltas = New clNotasFaltasN(mensagem, objEscola1, notaFaltas)
                Return objNotasFaltas
            End If
        Catch ex As Exception
            Gera_Xml2("Mensagem: " + ex.Message() + " Linha: " + ex.StackTrace, caminho)
            Return New clNotasFaltasN("Mensagem: " + ex.Message() + " Linha: " + ex.StackTrace, objEscola1, notaFaltas)
        Finally
            ' The connection is closed here only when an early return or an exception left it
            ' open.
            If oConn.State = ObjectStateEnum.adStateOpen Then oConn.Close()
        End Try
    End Function
End Class
