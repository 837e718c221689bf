' Builds one student's grades and absences report for the current school year and returns it with
' the school's identification in a clNotasFaltasP, whose message is empty on success and otherwise
' holds a license, not-enrolled or error text. GerarNF_Aluno_Profissional reads school data from
' the main catalog and then takes one of two paths. With a vocational server configured, it
' queries the MiretecProfissional catalog and calls CalculaFaltasProf and ListaNotasModulos for
' each subject row. With none, it sums absences from session temporary tables prepared by
' total_faltas_alunoNocturno and reads night-school subjects from the main catalog. A single ADO
' connection is opened, closed and reopened across these stages and passed to every helper.
Partial Public Class trunca042007

Public Function GerarNF_Aluno_Profissional(ByVal Numero As Long, ByVal caminho As String) As clNotasFaltasP
        Dim CNN2 As New ADODB.Connection
        Dim Servidor As String
        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As ADODB.Recordset
        Dim mensagem As String
        Dim Escola As clEscola
        Dim subNFP As subclNotasFaltasP
        Dim listasubNFP As List(Of subclNotasFaltasP)
        Dim sql As String
        Dim Ano As Integer
        Dim ClassFinal As Integer
        Dim CargaHoraria As Integer
        Dim FTItemp As Integer
        Dim FTJtemp As Integer
        Dim Ordemtemp As Integer
        Dim Numerotemp As Long
        Dim Ano_Lectivo As Integer
        Escola = New clEscola("", "", "")
        Dim ListaNFP As clNotasFaltasP

        listasubNFP = Nothing
        Dim Turmatemp As String = Nothing
        Dim Nome_Disciplinatemp As String = Nothing
        Dim SitMatriculatemp As String = Nothing
        Dim Listasubac As New List(Of subclModulosNotas)
        Dim listaNotasFaltas As New List(Of subclNotasFaltasP)
        Servidor = VerificaServidor(caminho)
        Dim Servidor_Profissional As String = VerificaServidorProfissional(caminho)
        Dim connectionString As String
        ' Both connection strings use the same credentials from VerificaCredencial and differ only
        ' in catalog (Miretec or MiretecProfissional) and in the server read through caminho.
        connectionString = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        connectionString = connectionString & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        connectionString = connectionString & "Initial Catalog=Miretec;Data Source=" & Servidor
        Dim connectionStringProfissional As String
        connectionStringProfissional = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        connectionStringProfissional = connectionStringProfissional & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        connectionStringProfissional = connectionStringProfissional & "Initial Catalog=MiretecProfissional;Data Source=" &  _
        Servidor_Profissional
        ' The main connection is opened first because the linked server registration and the
        ' license check both run on it.
        CNN2.Open(connectionString)
        ' This runs before the Try, so a failure here reaches the caller as an exception instead
        ' of a message. An existing linked server entry is dropped first because
        ' sp_addlinkedserver fails when the name is already registered. The entry is only made
        ' when the vocational server is set and differs from the main one.
        If Servidor <> Servidor_Profissional And ((Servidor_Profissional <> "")) Then
            ' Locking on the type serializes this drop-and-recreate across every instance in the
            ' process, so one report's drop cannot interleave with another report's add.
            SyncLock GetType(trunca042007)
                CNN2.Execute(("IF EXISTS (SELECT name FROM sys.servers WHERE (server_id != 0) AND [name] ='" & Replace(Servidor_Profissional, "'", "''") & "') EXEC sp_dropserver '" & (Replace(Servidor_Profissional, "'", "''") & "', 'droplogins'")))
                CNN2.Execute(("sp_addlinkedserver '" & (Replace(Servidor_Profissional, "'", "''") & "'")))
                ' Maps the login named by the configured user to the same user name on the
                ' vocational server with the configured password. useself is 'false', so the
                ' caller's own credentials are not forwarded, and every embedded value has its
                ' single quotes doubled.
                CNN2.Execute("sp_addlinkedsrvlogin  '" & Replace(Servidor_Profissional, "'", "''") & "', 'false', '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "',  '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "', '" & Replace(VerificaCredencial(caminho, "Password", ""), "'", "''") & "'")
            End SyncLock
        End If
        Try

            ' If the check for 1005 fails, the text is logged and returned with a blank school and
            ' a Nothing subject list; the Finally block still closes the connection.
            If Not VerificarLicenca(CNN2, 1005, caminho, False) Then
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)
                mensagem = "Licença Inválida ou inexistente!"
                ListaNFP = New clNotasFaltasP(mensagem, Escola, listasubNFP)
                Return ListaNFP
            End If
            rs.Open("select * from configServidor;", CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' Only the first row's anolectivo is used. CShort throws OverflowException outside the
            ' Short range, and that exception is handled by the Catch below.
            Ano_Lectivo = CShort(rs.Fields("anolectivo").Value)
            rs.Close()
            rs.Open("select * from Escola;", CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' Only the first Escola row is read, and an empty table makes Fields throw at EOF.
            ' These values go into variables not declared in this method, so they outlive the
            ' call.
            codigo_escola = rs.Fields("codigonovo").Value
            nome_escola = rs.Fields("escola").Value.ToString
            ' A null email becomes an empty string, so clEscola never receives DBNull.
            If rs.Fields("email").Value Is DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = rs.Fields("email").Value
            End If
            tipo_escola = rs.Fields("ID_Tipo").Value
            rs.Close()
            rs.Open("select * from Tipo where id_tipo= " & tipo_escola & ";", CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            ' The type designation is prefixed with a space, so designation "X" and school "Y"
            ' give "X Y".
            nome_escola = rs.Fields("designaçao").Value.ToString & " " & nome_escola
            rs.Close()
            ' Closed here because the next stage reopens CNN2 with the vocational string or, for
            ' night school, with the main string again.
            CNN2.Close()

            ' An empty vocational server selects the night-school branch, which reads the main
            ' Miretec catalog.
            If Servidor_Profissional <> "" Then
                CNN2.Open(connectionStringProfissional)
                ' Returns one row per subject enrolment of this student in the active school year
                ' (D_AnoLectivo.Activo = 1), ordered by curriculum Ordem so the report keeps
                ' curriculum order.
                rs.Open(("SELECT MiretecIdent.dbo.I_IdentAluno.NumeroProcesso as Numero,  " & _
                "C_DistribuicaoCurricular.Ano, C_MatrizCurricular.FK_Disciplina,  " & _
                "M_Turma.Designacao as Turma, D_SituacaoMatricula.Abreviatura AS SitMatricula, " & _
                "C_MatrizCurricular.Ordem, C_Disciplina.NomeExtenso AS Disciplina, M_LinhaMatricula.ClassificacaoFinal, " & _
                "M_OfertaCurricular.CargaHoraria " & _
                "FROM D_SituacaoMatricula INNER JOIN (D_AnoLectivo INNER JOIN ((C_MatrizCurricular " & _
                "INNER JOIN (((MiretecIdent.dbo.I_IdentAluno INNER JOIN M_Matricula ON MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno = M_Matricula.FK_Aluno) " & _
                "INNER JOIN (M_Turma INNER JOIN ((M_LinhaMatricula INNER JOIN M_OfertaTurno ON M_LinhaMatricula.FK_OfertaTurno = M_OfertaTurno.PK_OfertaTurno) " & _
                "INNER JOIN M_OfertaCurricular ON M_OfertaTurno.FK_OfertaCurricular = M_OfertaCurricular.PK_OfertaCurricular) " & _
                "ON M_Turma.PK_Turma = M_OfertaCurricular.FK_Turma) ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula) " & _
                "INNER JOIN C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular) " & _
                "ON C_MatrizCurricular.PK_MatrizCurricular = C_DistribuicaoCurricular.FK_MatrizCurricular) " & _
                "INNER JOIN C_Disciplina ON C_MatrizCurricular.FK_Disciplina = C_Disciplina.PK_Disciplina) " & _
                "ON D_AnoLectivo.Ano = M_Turma.AnoLectivo) ON D_SituacaoMatricula.PK_SituacaoMatricula = M_LinhaMatricula.FK_SituacaoMatricula " & _
                "WHERE(((MiretecIdent.dbo.I_IdentAluno.NumeroProcesso) = " & _
                 Trim(Numero) & ") And ((D_AnoLectivo.Activo) = 1)) ORDER BY C_MatrizCurricular.Ordem;"), _
                CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

                While Not rs.EOF
                    ' Numerotemp receives the Numero column, the student's process number.
                    Numerotemp = rs.Fields("Numero").Value
                    ' The curricular year is shifted by nine into a school grade, so distribution
                    ' year 1 becomes 10 and year 3 becomes 12.
                    Ano = CInt(rs.Fields("Ano").Value) + 9
                    Turmatemp = rs.Fields("Turma").Value.ToString
                    Ordemtemp = rs.Fields("Ordem").Value
                    Nome_Disciplinatemp = rs.Fields("Disciplina").Value.ToString
                    SitMatriculatemp = rs.Fields("SitMatricula").Value.ToString
                    CargaHoraria = rs.Fields("CargaHoraria").Value
                    ' A null final classification is stored as 0.
                    ClassFinal = IIf(IsDBNull(rs.Fields("ClassificacaoFinal").Value), 0, rs.Fields("ClassificacaoFinal").Value)
                    ' Each subject costs two absence queries, one per letter, plus one
                    ' module-grade query, all on CNN2 while rs is still open.
                    FTItemp = CalculaFaltasProf(Numero, rs.Fields("FK_Disciplina").Value, "I", CNN2)
                    FTJtemp = CalculaFaltasProf(Numero, rs.Fields("FK_Disciplina").Value, "J", CNN2)
                    Listasubac = ListaNotasModulos(Numero, rs.Fields("FK_Disciplina").Value, CNN2, caminho)
                    subNFP = New subclNotasFaltasP(Numerotemp, Ano, Turmatemp, Ordemtemp, _
                    Nome_Disciplinatemp, SitMatriculatemp, CargaHoraria, ClassFinal, _
                    FTItemp, FTJtemp, Listasubac)
                    listaNotasFaltas.Add(subNFP)
                    rs.MoveNext()
                End While
                rs.Close()
                mensagem = ""
                Escola.Codigo_Escola = codigo_escola
                Escola.Nome_escola = nome_escola
                Escola.Mail_Escola = mail_escola
                listasubNFP = listaNotasFaltas
                ' An empty list is still returned, only with the not-enrolled message; the Escola
                ' data is filled either way.
                If listasubNFP.Count = 0 Then
                mensagem = "O Aluno não se encontra matriculado no presente Ano Lectivo!"
                End If
                CNN2.Close()
            Else


                ' rs3 holds per-subject absence totals that the loop below searches with Find.
                rs3 = New ADODB.Recordset
                CNN2.Open(connectionString)
                ' Must run before the queries below, which read the temporary table #TotaisFaltas.
                ' Local temp tables exist only on the session that holds them, so CNN2 must stay
                ' open from here until the DROP statements.
                total_faltas_alunoNocturno(Numero, Ano_Lectivo, CNN2, caminho)

                sql = "SELECT #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina, Sum(#TotaisFaltas.Falta_I) AS Falta_I, " & _
                "sum(#TotaisFaltas.Falta_J) AS Falta_J FROM #TotaisFaltas " & _
                "WHERE (((#TotaisFaltas.Ano_Lectivo)=" & Ano_Lectivo & ")) "

                sql &= "GROUP BY #TotaisFaltas.N_Aluno, #TotaisFaltas.ID_Disciplina " & _
                "HAVING (((#TotaisFaltas.N_Aluno)=" & Trim(Numero) & "))"
                ' A client-side cursor makes RecordCount exact and supports the MoveFirst and Find
                ' calls in the loop.
                rs3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                rs3.Open(sql, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

                ' Ano is derived per student: 10 when the first enrolment year equals the current
                ' one, 11 when the second does, otherwise 12. With Ano_Lectivo = 7, AnoLectivo1 =
                ' 6 and AnoLectivo2 = 7, the row gets 11.
                sql = "SELECT Nocturno.Numero, Nocturno.Turma, " & _
                "CURRICULOSNOC.ID_Discip, CURRICULOSNOC.Ordem, Disciplinas.NomeCompleto,  Nocturno.ID_Situacao, case when " & _
                "NocturnoIdent.AnoLectivo1 = " & Ano_Lectivo & " then 10 else case when NocturnoIdent.AnoLectivo2=" & Ano_Lectivo & " then 11 else 12 end end as Ano," & _
                "NocturnoConcl.media as NotaFinal " & _
                "FROM Disciplinas INNER JOIN CURRICULOSNOC " & _
                "ON Disciplinas.ID_Discip = CURRICULOSNOC.ID_Discip " & _
                "RIGHT OUTER JOIN Nocturno ON CURRICULOSNOC.ID_Curriculo = Nocturno.ID_Curriculo " & _
                "LEFT OUTER JOIN Nocturno_Turmas ON Nocturno.ID_Turma = Nocturno_Turmas.ID_Turma " & _
                "INNER JOIN NocturnoIdent ON NocturnoIdent.Numero=Nocturno.Numero " & _
                "inner join NocturnoConcl On NocturnoConcl.Numero =Nocturno.Numero and NocturnoConcl.ID_Curriculo=Nocturno.ID_Curriculo "

                sql &= "WHERE (Nocturno.Numero)=" & Trim(Numero) & "  AND "
                ' Only rows whose ID_Situacao is set and not numeric are kept. NULL and '' are
                ' excluded explicitly, and isnumeric = 0 drops codes such as '3'.
                sql &= "(Nocturno.AnoLectivo = " & Ano_Lectivo & ") AND ((NOT Nocturno.ID_Situacao IS NULL) and (Nocturno.ID_Situacao<>'')) AND  isnumeric(Nocturno.ID_Situacao)=0 "
                ' Grouping on every selected column collapses identical rows produced by the
                ' joins.
                sql &= "group By Nocturno.Numero, Nocturno.Turma,CURRICULOSNOC.ID_Discip, CURRICULOSNOC.Ordem, Disciplinas.NomeCompleto, Nocturno.ID_Situacao, " & _
                "NocturnoIdent.AnoLectivo1, NocturnoIdent.AnoLectivo2, NocturnoIdent.AnoLectivo3, NocturnoConcl.media "
                ' Night subjects come out in alphabetical order of name, unlike the curriculum
                ' order of the vocational path.
                sql &= "ORDER BY NomeCompleto;"
                rs.Open(sql, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

                While Not rs.EOF
                    Ano = rs.Fields("Ano").Value
                    Numerotemp = rs.Fields("Numero").Value
                    Turmatemp = rs.Fields("Turma").Value.ToString
                    Ordemtemp = rs.Fields("Ordem").Value
                    Nome_Disciplinatemp = rs.Fields("NomeCompleto").Value.ToString
                    SitMatriculatemp = rs.Fields("ID_Situacao").Value.ToString
                    ClassFinal = 0
                    ' A null NotaFinal converts to an empty string, so ClassFinal stays 0.
                    If Not String.IsNullOrEmpty(rs.Fields("NotaFinal").Value.ToString) Then
                        ClassFinal = rs.Fields("NotaFinal").Value
                    End If
                    ' Module grades come from ListaNotasModulosWinga, keyed by the subject id as
                    ' text.
                    Listasubac = ListaNotasModulosWinga(Numero, rs.Fields("ID_Discip").Value.ToString, CNN2, caminho)
                    ' CargaHoraria has no source on this path and is always 0.
                    CargaHoraria = 0
                    FTItemp = 0
                    FTJtemp = 0
                    ' MoveFirst resets the cursor so that each Find searches every total from the
                    ' top, matching ID_Disciplina as a quoted string. With no totals the recordset
                    ' is already at EOF and both counts stay 0.
                    If rs3.RecordCount > 0 Then
                        rs3.MoveFirst()
                        rs3.Find("ID_Disciplina='" & rs.Fields("ID_Discip").Value & "'")
                    End If

                    ' When Find has no match, rs3 is left at EOF and the absence counts stay 0 for
                    ' this subject.
                    If Not rs3.EOF Then
                        FTItemp = rs3.Fields("Falta_I").Value
                        FTJtemp = rs3.Fields("Falta_J").Value
                    End If

                    subNFP = New subclNotasFaltasP(Numerotemp, Ano, Turmatemp, Ordemtemp, _
                    Nome_Disciplinatemp, SitMatriculatemp, CargaHoraria, _
                    ClassFinal, FTItemp, FTJtemp, Listasubac)
                    listaNotasFaltas.Add(subNFP)
                    rs.MoveNext()

                End While
                rs.Close()
                rs3.Close()
                mensagem = ""
                Escola.Codigo_Escola = codigo_escola
                Escola.Nome_escola = nome_escola
                Escola.Mail_Escola = mail_escola

                listasubNFP = listaNotasFaltas
                If listasubNFP.Count = 0 Then
                mensagem = "O Aluno não se encontra matriculado no presente Ano Lectivo!"
                End If

                ' DROP TABLE raises an error if a table does not exist. The Catch would then
                ' return the list already built, with the error text as its message.
                CNN2.Execute("DROP TABLE #Faltas_cruzada")
                CNN2.Execute("DROP TABLE #TotaisFaltas")
                CNN2.Execute("DROP TABLE #Nocturno")
                CNN2.Execute("DROP TABLE #Faltas_temp")

                CNN2.Close()


            End If

            ListaNFP = New clNotasFaltasP(mensagem, Escola, listasubNFP)
            Return ListaNFP

        Catch ex As Exception
            ' The message carries the exception text and stack trace. Escola and listasubNFP keep
            ' whatever had been set, so the list is Nothing if the failure came before its
            ' assignment.
            Gera_Xml2(("Mensagem: " + (ex.Message + (" Linha: " + ex.StackTrace))), caminho)
            mensagem = ("Mensagem: " + (ex.Message + (" Linha: " + ex.StackTrace)))
            ListaNFP = New clNotasFaltasP(mensagem, Escola, listasubNFP)
            Return ListaNFP
        Finally
            ' Closes the connection on every exit path, including the license return, unless a
            ' stage had already closed it.
            If CNN2.State = ADODB.ObjectStateEnum.adStateOpen Then CNN2.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counts one student's absence periods of one letter in one subject for the active school
    ''' year, by counting rows. Each row is one M_TempoTipoFalta entry, so three marked periods
    ''' spread over two days give 3. Falta is compared upper-cased: "I" or "i" selects I, and any
    ''' other value selects J.
    ''' </summary>
    Private Function CalculaFaltasProf(ByVal Numero As Long, ByVal FK_Disciplina As Long, ByVal Falta As String, _
   ByVal CNN2 As ADODB.Connection) As Integer
        Dim rs3 As New ADODB.Recordset
        Dim Sql As String

        Sql = "SELECT MiretecIdent.dbo.I_IdentAluno.NumeroProcesso as N_Aluno , C_Disciplina.Sigla as DisciplinaReduzido, " & _
        "C_DistribuicaoCurricular.Ano, M_TempoTipoFalta.Tempo, M_LinhaMatriculaFalta.DataFalta as Data, " & _
        "C_Disciplina.NomeExtenso as Disciplina, D_TipoFalta.Letra AS Falta FROM M_OfertaCurricular INNER JOIN " & _
        "M_OfertaTurno ON M_OfertaCurricular.PK_OfertaCurricular = M_OfertaTurno.FK_OfertaCurricular INNER JOIN " & _
        "M_Matricula INNER JOIN " & _
        "MiretecIdent.dbo.I_IdentAluno ON M_Matricula.FK_Aluno = MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno INNER JOIN " & _
        "M_LinhaMatricula ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula ON " & _
        "M_OfertaTurno.PK_OfertaTurno = M_LinhaMatricula.FK_OfertaTurno INNER JOIN " & _
        "C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular INNER JOIN " & _
        "C_MatrizCurricular ON C_DistribuicaoCurricular.FK_MatrizCurricular = C_MatrizCurricular.PK_MatrizCurricular INNER JOIN " & _
        "C_Disciplina ON C_MatrizCurricular.FK_Disciplina = C_Disciplina.PK_Disciplina INNER JOIN " & _
        "M_LinhaMatriculaFalta ON M_LinhaMatricula.PK_LinhaMatricula = M_LinhaMatriculaFalta.FK_LinhaMatricula INNER JOIN " & _
        "M_TempoTipoFalta ON M_LinhaMatriculaFalta.PK_LinhaMatriculaFalta = M_TempoTipoFalta.FK_LinhaMatriculaFalta  INNER JOIN " & _
        "D_TipoFalta ON M_TempoTipoFalta.Fk_TipoFalta = D_TipoFalta.PK_TipoFalta " & _
        "INNER JOIN M_Turma ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma INNER JOIN " & _
        "D_AnoLectivo ON M_Turma.AnoLectivo = D_AnoLectivo.Ano "

        If UCase(Falta) = "I" Then
            Sql = Sql & "WHERE MiretecIdent.dbo.I_IdentAluno.NumeroProcesso = " & Numero & " AND " & _
            "D_TipoFalta.Letra='I' AND " & _
            "D_AnoLectivo.Activo=1 AND C_MatrizCurricular.FK_Disciplina= " & FK_Disciplina & " "
        Else
            Sql = Sql & "WHERE MiretecIdent.dbo.I_IdentAluno.NumeroProcesso = " & Numero & " AND " & _
            "D_TipoFalta.Letra='J' AND " & _
            "D_AnoLectivo.Activo=1 AND C_MatrizCurricular.FK_Disciplina= " & FK_Disciplina & " "
        End If
        Sql = Sql & "ORDER BY M_Matricula.FK_Aluno, C_Disciplina.Sigla, C_DistribuicaoCurricular.Ano "

        ' The client cursor makes RecordCount exact; with zero rows the loop is skipped and 0 is
        ' returned.
        rs3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs3.Open(Sql, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        Dim totalFaltas As Integer = 0
        If rs3.RecordCount > 0 Then

            While Not rs3.EOF
                totalFaltas = totalFaltas + 1
                rs3.MoveNext()
            End While

        End If
        rs3.Close()
        Return totalFaltas

    End Function

    ''' <summary>
    ''' Counts rows of faltas for one student, school year, subject, module and absence letter.
    ''' Grouping by all five columns with HAVING on each leaves at most one group, whose count is
    ''' read, and no match returns 0. Text arguments have their single quotes doubled.
    ''' </summary>
    Private Function CalculaFaltasVocacional(ByVal Numero As Long, ByVal Id_Discip As String, ByVal ID_Modulo As Integer, ByVal AnoLectivo As Integer, ByVal Falta As String, ByVal CNN2 As ADODB.Connection) As Integer
        Dim rs3 As New ADODB.Recordset
        Dim Sql As String
        Sql = "SELECT Count(falta) as Faltas "
        Sql = Sql + "FROM faltas " _
            + "Group By  N_Aluno, falta, Modulo, id_disciplina, ANO_LECTIVO " & _
            "Having (N_ALUNO = " & Numero.ToString & ") AND (ANO_LECTIVO = " & AnoLectivo.ToString _
            & ") " & _
            "AND (id_disciplina = '" & Replace(Id_Discip.ToString, "'", "''") & "') and Modulo= " & ID_Modulo.ToString & " "
        Sql = Sql + "and Falta ='" & Replace(Falta.ToString, "'", "''") & "';"

        rs3.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs3.Open(Sql, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        Dim totalFaltas As Integer = 0

        If rs3.RecordCount > 0 Then

            totalFaltas = CInt(rs3.Fields("Faltas").Value)

        End If
        rs3.Close()
        Return totalFaltas

    End Function

    ''' <summary>
    ''' Lists the dated module grades of one subject for the student in the active school year,
    ''' ordered by module number. Any error, such as a null Nota on a dated row making CInt throw,
    ''' is logged and yields an empty list. GerarNF_Aluno_Profissional then carries on with no
    ''' modules for that subject.
    ''' </summary>
    Private Function ListaNotasModulos(ByVal Numero As Long, ByVal FK_Disciplina As Long, _
     ByVal CNN2 As ADODB.Connection, ByVal caminho As String) _
      As List(Of subclModulosNotas)
        Dim NotasProfissionaisModulosListasub As New List(Of subclModulosNotas)
        Dim rs As New ADODB.Recordset
        Dim Sql As String
        Dim subModulosNotas As subclModulosNotas
        Dim DataNotastemp As Date
        Dim Modulotemp As String
        Dim NumeroModulotemp As Integer
        Dim Numerotemp As Long
        Dim NotaModulotemp As Integer

        Try
            Sql = "SELECT MiretecIdent.dbo.I_IdentAluno.NumeroProcesso AS Numero, M_LinhaMatricula.FK_SituacaoMatricula, " & _
               "M_LinhaMatricula.DataSituacao, C_MatrizCurricular.FK_Disciplina, C_ModuloCurricular.Numero AS NumeroModulo, " & _
               "C_ModuloCurricular.Designacao AS Modulo, M_LinhaMatriculaModulo.Nota AS NotaModulo, M_LinhaMatriculaModulo.DataNota, " & _
               "M_LinhaMatricula.ClassificacaoFinal, M_OfertaCurricular.CargaHoraria, C_MatrizCurricular.CargaHorariaTotal " & _
               "FROM C_ModuloCurricular INNER JOIN ((M_LinhaMatriculaModulo " & _
               "INNER JOIN (D_AnoLectivo INNER JOIN ((C_MatrizCurricular " & _
               "INNER JOIN (((MiretecIdent.dbo.I_IdentAluno INNER JOIN M_Matricula ON MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno = M_Matricula.FK_Aluno) " & _
               "INNER JOIN (M_Turma INNER JOIN ((M_LinhaMatricula INNER JOIN M_OfertaTurno " & _
               "ON M_LinhaMatricula.FK_OfertaTurno = M_OfertaTurno.PK_OfertaTurno) " & _
               "INNER JOIN M_OfertaCurricular ON M_OfertaTurno.FK_OfertaCurricular = M_OfertaCurricular.PK_OfertaCurricular) " & _
               "ON M_Turma.PK_Turma = M_OfertaCurricular.FK_Turma) ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula) " & _
               "INNER JOIN C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular) " & _
               "ON C_MatrizCurricular.PK_MatrizCurricular = C_DistribuicaoCurricular.FK_MatrizCurricular) " & _
               "INNER JOIN C_Disciplina ON C_MatrizCurricular.FK_Disciplina = C_Disciplina.PK_Disciplina) " & _
               "ON D_AnoLectivo.Ano = M_Turma.AnoLectivo) ON M_LinhaMatriculaModulo.FK_LinhaMatricula = M_LinhaMatricula.PK_LinhaMatricula) " & _
               "INNER JOIN M_DistribuicaoModulo ON (M_LinhaMatriculaModulo.FK_DistribuicaoModulo = M_DistribuicaoModulo.PK_DistribuicaoModulo) " & _
               "AND (M_OfertaCurricular.PK_OfertaCurricular = M_DistribuicaoModulo.FK_OfertaCurricular)) " & _
               "ON C_ModuloCurricular.PK_ModuloCurricular = M_DistribuicaoModulo.FK_ModuloCurricular " & _
               "WHERE(((MiretecIdent.dbo.I_IdentAluno.NumeroProcesso) = " & Numero & ") " & _
               "And ((C_MatrizCurricular.FK_Disciplina) = " & FK_Disciplina & ") " & _
               "And ((D_AnoLectivo.Activo) = 1)) "
            Sql = Sql + "ORDER BY MiretecIdent.dbo.I_IdentAluno.NumeroProcesso, C_MatrizCurricular.FK_Disciplina, C_ModuloCurricular.Numero;"
            rs.Open(Sql, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            While Not rs.EOF
                ' A null DataNota converts to an empty string, so module rows without a grade date
                ' are skipped.
                If (rs.Fields("DataNota").Value.ToString <> "") Then
                    Numerotemp = CLng(rs.Fields("Numero").Value)
                    DataNotastemp = CDate(rs.Fields("DataNota").Value)
                    Modulotemp = rs.Fields("Modulo").Value.ToString
                    NotaModulotemp = CInt(rs.Fields("NotaModulo").Value)
                    NumeroModulotemp = CInt(rs.Fields("NumeroModulo").Value)
                    subModulosNotas = New subclModulosNotas(Numerotemp, DataNotastemp, Modulotemp, NotaModulotemp, NumeroModulotemp)
                    NotasProfissionaisModulosListasub.Add(subModulosNotas)
                End If
                rs.MoveNext()
            End While
            rs.Close()
            Return NotasProfissionaisModulosListasub
        Catch ex As Exception
            Gera_Xml2(("Mensagem: " + (ex.Message + (" Linha: " + ex.StackTrace))), caminho)
            Return New List(Of subclModulosNotas)

        End Try
    End Function

End Class
