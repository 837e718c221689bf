' Builds a student's absence list for the active school year and returns it in a clFaltas with a
' message and the student number. When a vocational server is configured, the code first registers
' that server as a linked server. It then reads the active year's three term date ranges and
' queries vocational absences, placing each one in a term by its date. Next it reopens the
' connection on the general database and reads the active year from configServidor. It queries the
' general faltas table only when no vocational rows were found. Any exception is logged through
' Gera_Xml2 and returned as the message, together with the rows collected up to that point.
Imports ADODB


Partial Public Class trunca042007

#Region "Listas"

    ''' <summary>
    ''' Numero is the student process number that both absence queries match on, and caminho is
    ''' passed to every server and credential lookup. Errors never leave the function; they become
    ''' the returned message instead.
    ''' </summary>
    Public Function ListaFaltasAluno(ByVal Numero As Long, ByVal caminho As String) As clFaltas
        Dim Lista As New List(Of subclFalta)
        Dim DisciplinaExt As String
        Dim Disciplina As String
        Dim Falta As String
        Dim DataFt As DateTime
        Dim mensagem As String = ""
        ' IdAluno starts as the requested number so the result still carries it when no rows are
        ' read; each row read then overwrites it.
        Dim IdAluno As Long = Numero
        ' If the active-year row is missing, all six bounds stay at the DateTime default, so every
        ' dated vocational absence gets term 0.
        Dim P1F As DateTime
        Dim P1I As DateTime
        Dim P2F As DateTime
        Dim P2I As DateTime
        Dim P3F As DateTime
        Dim P3I As DateTime
        Dim Periodo As Integer
        Dim Tempo As Integer
        Dim conn As ADODB.Connection = New ADODB.Connection
        Dim reader As ADODB.Recordset = New ADODB.Recordset
        Dim existeMiretecProfissional As Boolean = False
        Dim servidor As String = VerificaServidor(caminho)
        ' An empty vocational server name skips the whole vocational branch, and the general
        ' database is then the only source.
        Dim servidorP As String = VerificaServidorProfissional(caminho)
        Dim comando As String
        Dim cs As String = "Provider=SQLOLEDB.1;" & _
                "Password=" & VerificaCredencial(caminho, "Password", "") & ";Persist Security Info=True;" & _
                "User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";Initial Catalog=Miretec;Data Source=" & _
                servidor
        ' cs2 uses the same credentials as cs but points at the MiretecProfissional catalog on the
        ' vocational server.
        Dim cs2 As String = "Provider=SQLOLEDB.1;" & _
                "Password=" & VerificaCredencial(caminho, "Password", "") & ";Persist Security Info=True;" & _
                "User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";Initial Catalog=MiretecProfissional;Data Source=" & _
                servidorP
        Dim Linha As subclFalta
        Try
            ' The same Connection object serves the vocational database first, when a vocational
            ' server is set, and is then reopened on the general one.
            If servidorP <> "" Then conn.Open(cs2)
            'verifica se aluno tem disciplinas profissionais
            If servidor <> servidorP And servidorP <> "" Then
                ' Any existing linked-server entry and its logins are dropped before it is
                ' re-added, so the add does not fail on a duplicate, one call at a time. Quotes
                ' are doubled so the name stays one T-SQL string literal.
                SyncLock GetType(trunca042007)
                    conn.Execute("IF EXISTS (SELECT name FROM sys.servers WHERE (server_id != 0) AND [name] ='" & Replace(servidorP, "'", "''") & "') EXEC sp_dropserver '" & Replace(servidorP, "'", "''") & "', 'droplogins'")
                    conn.Execute("sp_addlinkedserver '" & Replace(servidorP, "'", "''") & "'")
                    ' With 'false' the linked server does not reuse the caller's own login; the
                    ' configured user name is mapped to the same remote login with the configured
                    ' password.
                    conn.Execute("sp_addlinkedsrvlogin  '" & Replace(servidorP, "'", "''") & "', 'false', '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "',  '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "', '" & Replace(VerificaCredencial(caminho, "Password", ""), "'", "''") & "'")
                End SyncLock
            End If

            If servidorP <> "" Then
                comando = "SELECT * from D_AnoLectivo where Activo=1"
                ' A client-side cursor makes RecordCount return the real row count instead of -1,
                ' which the check below depends on.
                reader.CursorLocation = CursorLocationEnum.adUseClient
                reader.Open(comando, conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ' Only the first active-year row supplies the term bounds.
                If reader.RecordCount > 0 Then
                    P1I = reader.Fields("P1DataInicio").Value
                    P2I = reader.Fields("P2DataInicio").Value
                    P3I = reader.Fields("P3DataInicio").Value
                    P1F = reader.Fields("P1DataFim").Value
                    P2F = reader.Fields("P2DataFim").Value
                    P3F = reader.Fields("P3DataFim").Value
                End If

                reader.Close()
                ' The join runs from each enrolment line through its absence records to the
                ' per-period absence type, and identifies the student in the MiretecIdent
                ' database. Each M_TempoTipoFalta row becomes one list entry.
                comando = "SELECT MiretecIdent.dbo.I_IdentAluno.NumeroProcesso as N_Aluno , C_Disciplina.Sigla as DisciplinaReduzido, C_DistribuicaoCurricular.Ano, M_TempoTipoFalta.Tempo, M_LinhaMatriculaFalta.DataFalta as Data, "
                comando = comando & "C_Disciplina.NomeExtenso as Disciplina, D_TipoFalta.Letra AS Falta FROM M_OfertaCurricular INNER JOIN "
                comando = comando & "M_OfertaTurno ON M_OfertaCurricular.PK_OfertaCurricular = M_OfertaTurno.FK_OfertaCurricular INNER JOIN "
                comando = comando & "M_Matricula INNER JOIN "
                comando = comando & "MiretecIdent.dbo.I_IdentAluno ON M_Matricula.FK_Aluno = MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno INNER JOIN "
                comando = comando & "M_LinhaMatricula ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula ON "
                comando = comando & "M_OfertaTurno.PK_OfertaTurno = M_LinhaMatricula.FK_OfertaTurno INNER JOIN "
                comando = comando & "C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular INNER JOIN "
                comando = comando & "C_MatrizCurricular ON C_DistribuicaoCurricular.FK_MatrizCurricular = C_MatrizCurricular.PK_MatrizCurricular INNER JOIN "
                comando = comando & "C_Disciplina ON C_MatrizCurricular.FK_Disciplina = C_Disciplina.PK_Disciplina INNER JOIN "
                comando = comando & "M_LinhaMatriculaFalta ON M_LinhaMatricula.PK_LinhaMatricula = M_LinhaMatriculaFalta.FK_LinhaMatricula INNER JOIN "
                comando = comando & "M_TempoTipoFalta ON M_LinhaMatriculaFalta.PK_LinhaMatriculaFalta = M_TempoTipoFalta.FK_LinhaMatriculaFalta  INNER JOIN "
                comando = comando & "D_TipoFalta ON M_TempoTipoFalta.Fk_TipoFalta = D_TipoFalta.PK_TipoFalta "
                comando = comando & "INNER JOIN M_Turma ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma INNER JOIN "
                comando = comando & "D_AnoLectivo ON M_Turma.AnoLectivo = D_AnoLectivo.Ano "
                comando = comando & "WHERE MiretecIdent.dbo.I_IdentAluno.NumeroProcesso = " & Numero & " AND D_AnoLectivo.Activo=1 "
                comando = comando & "ORDER BY M_Matricula.FK_Aluno, C_Disciplina.Sigla, C_DistribuicaoCurricular.Ano "
                reader.CursorLocation = CursorLocationEnum.adUseClient
                reader.Open(comando, conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                If reader.RecordCount > 0 Then
                    ' Once any vocational row exists, this flag stops the general faltas query
                    ' further down, so the two sources are never merged.
                    existeMiretecProfissional = True
                    While reader.EOF = False
                        IdAluno = reader.Fields("N_Aluno").Value
                        ' The school year is added to both names, giving for example "Matemática (
                        ' 10º Ano)", so the same subject in different years stays distinct.
                        DisciplinaExt = reader.Fields("Disciplina").Value.ToString & " ( " & reader.Fields("Ano").Value.ToString & "º Ano)"
                        Disciplina = reader.Fields("DisciplinaReduzido").Value.ToString & " ( " & reader.Fields("Ano").Value.ToString & "º Ano)"
                        If IsDate(reader.Fields("Data").Value) Then
                            ' Both term bounds are inclusive. A date equal to P2I gives term 2.
                            ' Where ranges overlap, the earlier term wins because it is tested
                            ' first.
                            If CDate(reader.Fields("Data").Value) >= P1I And CDate(reader.Fields("Data").Value) <= P1F Then
                                Periodo = 1
                            ElseIf CDate(reader.Fields("Data").Value) >= P2I And CDate(reader.Fields("Data").Value) <= P2F Then
                                Periodo = 2
                            ElseIf CDate(reader.Fields("Data").Value) >= P3I And CDate(reader.Fields("Data").Value) <= P3F Then
                                Periodo = 3
                            Else
                                Periodo = 0
                            End If
                            DataFt = CDate(reader.Fields("Data").Value)
                        Else
                            ' In this branch Periodo is not reassigned, so it keeps the value from
                            ' the previous row, or 0 for the first row.
                            DataFt = Nothing
                        End If

                        Falta = reader.Fields("Falta").Value.ToString
                        ' The period number comes from M_TempoTipoFalta.Tempo. CInt raises on a
                        ' null value, and that sends control to the Catch block.
                        Tempo = CInt(reader.Fields("Tempo").Value)
                        Linha = New subclFalta(IdAluno, DisciplinaExt, Disciplina, Falta, Tempo, Periodo, DataFt)

                        Lista.Add(Linha)
                        reader.MoveNext()
                    End While

                End If
            End If
            ' The connection is closed only when the vocational branch opened it, because Open
            ' fails on a connection that is already open.
            If servidorP <> "" Then conn.Close()
            conn.Open(cs)
            ' Only the first row's anolectivo is used. There is no RecordCount check, so an empty
            ' configServidor table raises and ends in the Catch block.
            reader.Open("select * from configServidor;", conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            Dim anoActivo As Short = reader.Fields("anolectivo").Value
            reader.Close()

            'Então ´!existe profissional
            If existeMiretecProfissional = False Then
                ' In the general table the term comes straight from the stored PERIODO column, and
                ' the subject names carry no year suffix. Rows are sorted by term, date, short
                ' name and hour.
                comando = "SELECT faltas.N_ALUNO, faltas.falta, faltas.hora, faltas.PERIODO, faltas.DATA, Disciplinas.NomeCompleto AS Disciplina,Disciplinas.Abrev1 AS DisciplinaReduzido FROM faltas INNER JOIN Disciplinas On Faltas.Id_Disciplina=Disciplinas.Id_Discip "
                comando = comando & "WHERE (faltas.N_ALUNO = " & Numero & ") AND (faltas.ANO_LECTIVO = " & anoActivo & ") "
                comando = comando & "ORDER BY PERIODO, DATA,Abrev1, hora"
                reader.CursorLocation = CursorLocationEnum.adUseClient
                reader.Open(comando, conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                If reader.RecordCount > 0 Then
                    While reader.EOF = False
                        IdAluno = reader.Fields("N_Aluno").Value
                        DisciplinaExt = reader.Fields("Disciplina").Value.ToString
                        Disciplina = reader.Fields("DisciplinaReduzido").Value.ToString
                        If IsDate(reader.Fields("Data").Value) Then
                            DataFt = CDate(reader.Fields("Data").Value)
                        Else
                            DataFt = Nothing
                        End If
                        Falta = reader.Fields("Falta").Value.ToString
                        ' The stored hour column fills the same Tempo argument that the vocational
                        ' path fills from Tempo.
                        Tempo = CInt(reader.Fields("Hora").Value)
                        Periodo = reader.Fields("Periodo").Value
                        Linha = New subclFalta(IdAluno, DisciplinaExt, Disciplina, Falta, Tempo, Periodo, DataFt)
                        Lista.Add(Linha)
                        reader.MoveNext()
                    End While
                End If
            End If


            ' An empty list gets the Portuguese notice. When rows exist, the message stays empty,
            ' which tells the caller that nothing went wrong.
            If Lista.Count = 0 Then
                mensagem = "Não existem faltas para este aluno no presente ano lectivo!"
            End If
            Dim temp As New clFaltas(mensagem, IdAluno, Lista)
            ListaFaltasAluno = temp

        Catch e As Exception
            ' The same text, exception message plus stack trace, is written to the XML log and
            ' also returned to the caller.
            Gera_Xml2("Mensagem: " & e.Message & " Linha: " & e.StackTrace, caminho)
            mensagem = "Mensagem: " & e.Message & " Linha: " & e.StackTrace
            ' Rows added before the failure are still returned, so the caller can receive a
            ' partial list together with an error message.
            Dim temp As New clFaltas(mensagem, IdAluno, Lista)
            ListaFaltasAluno = temp
        Finally
            ' Runs on both the success and the error path and closes whichever database the
            ' connection was left on.
            If conn.State = ObjectStateEnum.adStateOpen Then conn.Close()
        End Try
    End Function
#End Region


End Class
