Imports ValreTec.clEstruturaDeDados
Imports ADODB

Partial Public Class trunca042007

    ''' <summary>
    ''' Looks the pupil up for the school year stored in configServidor and returns a clAluno
    ''' holding a message, the school and the pupil. The regular enrolment query and both c1 queries
    ''' always run. The NOCTURNO, ENSPROF and professional-database reads run only while none of the
    ''' earlier ones has returned a row. Every loop writes the same x variables, so the last row of
    ''' the last source that returned rows decides the result. The message is empty when the pupil
    ''' was found. When the licence check fails or any error is raised, the pupil is Nothing and the
    ''' message gives the reason.
    ''' </summary>
    Public Function IdentAluno(ByVal Numero As Long, ByVal caminho As String) As clAluno
        ' carregar todods os dados do Aluno
        Dim ObjAluno As subclAluno = Nothing
        ' Holds the text handed back inside clAluno. It is set in only three places: the licence
        ' failure, the end of the normal path (empty, or the not-enrolled text) and the Catch. A
        ' caller can tell a found pupil from every other outcome only by this text being empty.
        Dim xMensagem As String
        ' Class label of the chosen enrolment. Each source fills it differently: Turmas.Turma, the
        ' computed Grupo - Classe text, c1_turmas.Turma, the highest Nocturno.Turma, or
        ' M_Turma.Designacao in the professional branch. Because ToString is used, a null column
        ' gives an empty string, not Nothing.
        Dim xTurma As String = Nothing
        ' It stays empty on a failed licence or an error, because its fields are only filled after
        ' every source has been read.
        Dim ObjEscola As New clEscola("", "", "")
        ' Stays Nothing unless a c1 query or the professional branch returns a row. The regular,
        ' NOCTURNO and ENSPROF loops only reset it and never fill it.
        Dim xEstab_Ensino As String = Nothing
        ' Establishment ID as a Long. The first three sources read ID_Estabelecimento, an alias of
        ' the establishment's ID_Escola. The NOCTURNO, ENSPROF and professional sources use the
        ' sede's Id_Escola instead. A null column leaves 0.
        Dim xID_Estabelecimento As Long
        ' Class year as text, not a number. The value depends on the source: Turmas.Ano or
        ' c1_turmas.Ano as read, the fixed "0" for the Grupo - Classe query, 10, 11 or 12 from the
        ' ENSPROF CASE, or C_DistribuicaoCurricular.Ano plus 9 in the professional branch.
        Dim xAno_Turma As String = Nothing
        ' Pupil number as read back from the matched row. Every query filters on the Numero
        ' argument, so for any row found it equals that argument. When nothing is found it stays
        ' 0.
        Dim xNumero As Long
        Dim xNome As String = Nothing
        ' Birth date. It stays Date.MinValue when no source returns a row or when the column fails
        ' IsDate.
        Dim xNascimento As Date
        ' BI, postal code and guardian postal code are Longs. A column value that is not numeric
        ' raises on assignment and ends in the Catch.
        Dim xBI As Long
        ' Text fields like this one are filled through ToString, so a null column becomes an empty
        ' string, while a field that no row touched keeps Nothing. A caller can therefore receive
        ' either an empty string or Nothing for a missing value.
        Dim xNFiscal As String = Nothing
        ' ID card validity. Regular, c1, NOCTURNO and ENSPROF rows take BI_Validade. The
        ' professional branch takes Data_BI, because its query selects no validity column.
        Dim xBIvalidade As Date
        Dim xSexo As String = Nothing
        Dim xResidencia As String = Nothing
        ' Pupil postal code as a Long. In every source except the professional one it is the
        ' digits of Codigo followed by CP3. In the professional branch it is the postal-code ID
        ' from I_IdentAluno. Zero means no code was accepted.
        Dim xCodigo_Postal As Long
        Dim xTelefone1 As String = Nothing
        Dim xTelefone2 As String = Nothing
        Dim xTelefone3 As String = Nothing
        Dim xTelemovel As String = Nothing
        Dim xEmail As String = Nothing
        ' One-letter regime: "V" for VOC or VOCS courses in the regular query, "R" for other
        ' regular rows and both c1 sources, "N" for NOCTURNO, and "P" for ENSPROF and the
        ' professional branch. It stays Nothing when no row is found.
        Dim xRegime As String = Nothing
        ' Naturalidade and nacionalidade are IDs held as Longs. Each source copies them only when
        ' not null, so a null leaves 0.
        Dim xID_Naturalidade As Long
        Dim xID_Nacionalidade As Long
        ' Guardian relation as stored. In the Miretec sources it is compared with "M", "P" and "A"
        ' to choose where the guardian's contact data comes from. In the professional branch it
        ' holds the Parentesco text and no mapping is applied.
        Dim xEncEdu As String = Nothing
        Dim xNomeEnc As String = Nothing
        ' Guardian phone. EncEdu picks it from the mother's mobile, the father's mobile, the
        ' pupil's mobile or the enrolment's TelefoneEnc. The professional branch takes
        ' D_EncarregadoEducacao.Telefone directly.
        Dim xTelefoneEnc As String = Nothing
        Dim xPai As String = Nothing
        Dim xMae As String = Nothing
        Dim xNFiscalPai As String = Nothing
        Dim xNFiscalMae As String = Nothing
        ' ASE escalão as text. It stays Nothing when the matching Escaloes_Alunos row is marked
        ' Apagado. It becomes an empty string when there is no matching row at all, because a null
        ' EscalaoASE goes through ToString.
        Dim xEscalao As String = Nothing
        ' Guardian postal code as a Long, built like xCodigo_Postal from either the pupil's
        ' postal-code row or the guardian's own. Example: CP_Enc "4700" and CP3_Enc "123" give
        ' 4700123.
        Dim xID_CP4 As Long
        ' Guardian address. It is the pupil's Residencia when EncEdu is M, P or A, and the
        ' enrolment's ResidenciaEnc otherwise.
        Dim xResidenciaEnc As String = Nothing
        ' Pupil locality. It is only set together with an accepted postal code, so it can be
        ' Nothing even when a Localidade exists in the row.
        Dim xLocalidade As String = Nothing
        ' Guardian locality. For M, P and A it is the pupil's Localidade, and otherwise it is
        ' LocalidadeEnc.
        Dim xLocalidadeEnc As String = Nothing
        ' Assigning Nothing to a Boolean gives False, so all three flags start False.
        Dim xId_Ausentar As Boolean = Nothing
        Dim xId_AusentarAlmoco As Boolean = Nothing
        Dim xId_AusentarUltimo As Boolean = Nothing
        ' Ligacao a BD 
        Dim objRS As New ADODB.Recordset
        ' One Connection serves both databases. It is opened on Miretec, closed after the Miretec
        ' sources, and reopened on MiretecProfissional only for the professional branch. The
        ' Finally closes whatever is still open on every exit.
        Dim objConn As New ADODB.Connection
        Dim strSQL As String
        ' Starts False and becomes True as soon as any source returns a row. It decides whether
        ' NOCTURNO, ENSPROF and the professional branch run, and whether the final message reports
        ' the pupil as not enrolled.
        Dim blnAluno_Tem_Matricula As Boolean

        ' Every query reads its number filter from this object's Numero, so all sources look up
        ' the same pupil.
        Dim Aluno_Ano_Turma_Regime As New Ano_Turma_Regime
        Aluno_Ano_Turma_Regime.Numero = Numero
        Aluno_Ano_Turma_Regime.Caminho_Winga = caminho

        ' Data Source of the Miretec connection. It is also compared with the professional server
        ' name to decide whether the linked-server setup runs.
        Dim servidor_Miretec As String = VerificaServidor(caminho)

        ' Chooses between the last two sources. An empty name lets the ENSPROF query run on
        ' Miretec. A non-empty name lets the professional branch run on that server instead. At
        ' most one of the two runs in a call.
        Dim servidor_MiretecProf As String = VerificaServidorProfissional(caminho)

        ' The password and the user come from VerificaCredencial, each with its own key and
        ' default. The same two values are read again for the professional connection string and
        ' for the linked-server login, so all three use the same credentials.
        Dim cstring As String = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        cstring += "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        ' Miretec_Apendice is reached through three-part names in the queries below, so it must
        ' be on this same instance.
        cstring += "Initial Catalog=Miretec;Data Source=" + servidor_Miretec

        ' Everything from opening the connection to building the result sits inside this Try. Any
        ' failure, whether an ADO error, a SQL error or a type conversion, therefore produces a
        ' clAluno carrying the error text instead of an exception reaching the caller.
        Try
            ' A failure to open ends in the Catch before the licence check, with ObjEscola still
            ' empty and no pupil.
            objConn.Open(cstring)

            ' The sede's ID_Escola. It is kept for the sources that have no establishment column
            ' of their own: NOCTURNO, ENSPROF and the professional branch.
            Dim Id_Escola As Long

            ' The licence is checked before any pupil data is read. On failure the same text goes
            ' to Gera_Xml2 and into the result, with ObjEscola still empty and no pupil.
            If Not (VerificarLicenca(objConn, 1005, caminho, False)) Then

                ' tem licença? ESTAB_ENSINO
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)
                xMensagem = "Licença Inválida ou inexistente!"

                Dim m_ObjAluno2 As New clAluno(xMensagem, ObjEscola, ObjAluno)
                ' Returning here still runs the Finally, which closes the connection opened above.
                Return m_ObjAluno2
            End If

            ' xAnoLectivo is a Short, so a stored year above 32767 raises in the conversion and
            ' ends in the Catch. Every later year filter uses this value.
            Dim xAnoLectivo As Short
            ' Only the first row is read. An empty table leaves no current record, so reading the
            ' field raises and the Catch returns the error.
            objRS.Open("select * from configServidor;", objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            ' A null anolectivo also raises when converted to Short. The value is later pasted
            ' into every enrolment query as a number, so it must be read before any of them runs.
            xAnoLectivo = objRS("anolectivo").Value

            objRS.Close()

            'SEDE
            objRS.Open("select * from Estabelecimentos Where sede=1;", objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' With no sede=1 row the Recordset is at EOF and reading the field raises, which ends
            ' in the Catch. With several sede rows only the first is used. A null ID_Escola gives
            ' 0.
            If Not IsDBNull(objRS.Fields("ID_Escola").Value) Then
                Id_Escola = objRS.Fields("ID_Escola").Value
            Else
                Id_Escola = 0
            End If
            ' objRS is reused for every query. Opening a Recordset that is already open raises, so
            ' each Open must follow a Close.
            objRS.Close()
            'ESCOLA
            objRS.Open("select * from Escola;", objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' codigo_escola, nome_escola, mail_escola and tipo_escola are class fields, copied
            ' into ObjEscola at the end. Only the first row of Escola is read.
            codigo_escola = objRS.Fields("codigonovo").Value
            ' ToString turns a null school name into an empty string, so the Tipo step below still
            ' succeeds and gives a name made of the designation and a trailing space.
            nome_escola = objRS.Fields("escola").Value.ToString()
            ' A null email is stored as an empty string, so Mail_Escola on the result is never
            ' DBNull.
            If objRS.Fields("email").Value Is System.DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = objRS.Fields("email").Value
            End If

            'TIPO da escola
            tipo_escola = objRS.Fields("ID_Tipo").Value
            ' tipo_escola was read before this Close because the Tipo query below needs its value.
            ' If no Tipo row matches, reading designaçao at EOF raises and ends in the Catch.
            objRS.Close()
            ' Designação da escola
            objRS.Open("select * from Tipo where id_tipo= " & CStr(tipo_escola) & ";", objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' The Tipo designation is put in front of the school name with a space, so nome_escola
            ' is only complete after this step.
            nome_escola = objRS.Fields("designaçao").Value.ToString + " " + nome_escola
            ' objRS must be closed at this point, because the CursorLocation assignment before the
            ' first enrolment query only works on a closed Recordset.
            objRS.Close()

            ' Regular enrolment query. It joins the pupil's identity, enrolment, class and
            ' establishment rows, and left-joins the escalão for the same year, the pupil's and
            ' the guardian's postal codes, and the course. Every selected column must also be
            ' listed in the GROUP BY further down.
            strSQL = "SELECT  Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.DATA_BI, Ident.BI_Validade, "
            strSQL += "Ident.RESIDENCIA, Matric_Ident.AnoLectivo, Matric_Ident.ID_Turma, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
            strSQL += "Ident.Hora_Alt, Turmas.Ano, Turmas.Turma, Estabelecimentos.ID_Escola AS ID_Estabelecimento,  Ident.TELEFONE1, Ident.TELEFONE2, "
            strSQL += "Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, "
            strSQL += "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
            strSQL += "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
            strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
            strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
            strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
            strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
            strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
            strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
            strSQL += "Matric_Ident.EncEdu, Matric_Ident.NomeEnc, Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, "
            strSQL += "Matric_Ident.Codigo_Nivel_EE, Matric_Ident.Codigo_Socio_EE, "
            ' The guardian's postal-code columns come from a second alias of the postal-code table
            ' and are named CP_Enc, CP3_Enc, LocalidadeEnc and Id_Codigo_Postal_Enc, which the
            ' Case Else branch reads. Renaming any of these aliases means renaming it in every
            ' loop that reads it.
            strSQL += "Matric_Ident.ID_Nacionalidade_EE, Matric_Ident.ID_SituacaoEmp_EE, Matric_Ident.ResidenciaEnc, Matric_Ident.ID_Codigo_Postal as Id_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Matric_Ident.ID_Freguesia_Residencia_EE, "
            strSQL += "Matric_Ident.ID_Naturalidade_EE, Matric_Ident.TemComputador, Matric_Ident.TemInternet, "
            strSQL += "Matric_Ident.ID_Situacao, Matric_Ident.NIF_EE, Matric_Ident.Id_Ausentar, Matric_Ident.Id_AusentarAlmoco, Matric_Ident.Id_AusentarUltimo, "
            ' Cursos.TipoCurso is the course column the loop reads, and it decides between regime
            ' "V" and "R".
            strSQL += "Ident.Passaporte, Ident.Cedula, Escaloes_Alunos.EscalaoASE, Escaloes_Alunos.Apagado, Cursos.TipoCurso "
            ' The inner joins to Matric_Ident, Turmas and Estabelecimentos mean that an enrolment
            ' without a class, or a class without an establishment, yields no row. The pupil then
            ' counts as not found by this query.
            strSQL += "FROM ((Ident INNER JOIN Matric_Ident ON Ident.NUMERO = Matric_Ident.Numero) "
            strSQL += "INNER JOIN Turmas ON Matric_Ident.ID_Turma = Turmas.ID_Turma "
            strSQL += "INNER JOIN Estabelecimentos ON Turmas.ID_Estabelecimento = Estabelecimentos.ID_Estabelecimento "
            ' Escalões are matched on number and year, so an escalão from another year is never
            ' picked up. Without a match, EscalaoASE and Apagado are null.
            strSQL += "LEFT JOIN Escaloes_Alunos On Matric_Ident.Numero=Escaloes_Alunos.Numero and Matric_Ident.AnoLectivo = Escaloes_Alunos.AnoLectivo ) "
            ' A missing postal-code row leaves Codigo, CP3 and Localidade null. ToString makes
            ' them empty, so the concatenation test in the loop fails and xCodigo_Postal stays 0.
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= Matric_Ident.ID_Codigo_Postal "
            ' Without a Cursos row, TipoCurso is null and the regime falls back to "R".
            strSQL += "LEFT JOIN Cursos on Cursos.id_Curso_t=matric_ident.id_curso "
            ' The GROUP BY must list every non-aggregated column of the SELECT, or SQL Server
            ' rejects the query. A column added above must also be added here. Grouping on all of
            ' them collapses rows that the joins duplicate exactly.
            strSQL += "GROUP BY  Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.DATA_BI, Ident.BI_Validade, "
            strSQL += "Ident.RESIDENCIA, Matric_Ident.AnoLectivo, Matric_Ident.ID_Turma, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
            strSQL += "Ident.Hora_Alt, Turmas.Ano, Turmas.Turma, Matric_Ident.ID_Situacao, Ident.TELEFONE1, "
            strSQL += "Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, "
            strSQL += "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
            strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
            strSQL += "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
            strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
            strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
            strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
            strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
            strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
            ' Matric_Ident.Acumulativa is grouped without being selected, because the HAVING
            ' clause filters on it and HAVING may only use grouped columns or aggregates.
            strSQL += "Matric_Ident.EncEdu, Matric_Ident.NomeEnc, Matric_Ident.ResidenciaEnc, Matric_Ident.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, "
            strSQL += "Matric_Ident.Codigo_Nivel_EE, Matric_Ident.Codigo_Socio_EE, "
            strSQL += "Matric_Ident.ID_Nacionalidade_EE, Matric_Ident.ID_SituacaoEmp_EE, Matric_Ident.ID_Freguesia_Residencia_EE, "
            strSQL += "Matric_Ident.ID_Naturalidade_EE, Matric_Ident.TemComputador, Matric_Ident.TemInternet, "
            strSQL += "Matric_Ident.ID_Situacao, Matric_Ident.Acumulativa, Matric_Ident.NIF_EE, Matric_Ident.Id_Ausentar, Matric_Ident.Id_AusentarAlmoco, Matric_Ident.Id_AusentarUltimo, "
            ' Estabelecimentos.ID_Escola appears here under its real name. In the SELECT it is
            ' aliased ID_Estabelecimento, but the GROUP BY must name the actual column.
            strSQL += "Ident.Passaporte, Ident.Cedula, Escaloes_Alunos.EscalaoASE, Estabelecimentos.ID_Escola, Escaloes_Alunos.Apagado, Cursos.TipoCurso "

            ' HAVING holds no aggregate here, so it works as a row filter: the pupil's number,
            ' Acumulativa = 0 and the current year. Numero is a Long and xAnoLectivo a Short, so
            ' only digits reach the text.
            strSQL += "Having (((Ident.Numero) =" & Aluno_Ano_Turma_Regime.Numero & ") And ((Matric_Ident.Acumulativa)=0) " _
            & " And  ((Matric_Ident.AnoLectivo) = " & xAnoLectivo & ")) "
            ' Rows come from the highest Turmas.Ano down. Each row overwrites the last, so with
            ' several classes in the year, the lowest Ano is the one that stays in the variables.
            strSQL += "ORDER BY Turmas.Ano DESC;"


            ' adUseClient makes RecordCount report the real number of rows. With a server
            ' cursor RecordCount can be -1, and the If below would treat a found pupil as absent.
            ' CursorLocation can only be set while objRS is closed, so it must stay after the
            ' Close.
            objRS.CursorLocation = CursorLocationEnum.adUseClient
            ' With adUseClient, ADO gives a static cursor whatever CursorType is passed, so the
            ' full row count is known right after the Open.
            objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' Setting blnAluno_Tem_Matricula here stops the NOCTURNO, ENSPROF and professional
            ' reads further down. It does not stop the two c1 queries that follow. If they return
            ' rows, their values overwrite the ones read here.
            If objRS.RecordCount > 0 Then
                blnAluno_Tem_Matricula = True
                ' Every row is processed in full, so the variables end up holding the values of
                ' the last row in the ordered result.
                Do While Not objRS.EOF
                    ' Every field is cleared before each row, so a null column leaves the default
                    ' rather than the previous row's value. The defaults are an empty reference
                    ' for the strings, 0 for the Longs, Date.MinValue for the dates and False for
                    ' the Booleans. Only this first query reads the Ausentar flags, so a row from
                    ' any later source resets them to False.
                    xAno_Turma = Nothing
                    xTurma = Nothing
                    xEstab_Ensino = Nothing
                    ' Assigning Nothing to a Long gives 0 and to a Date gives Date.MinValue. These
                    ' are the values a null column leaves behind in the result.
                    xID_Estabelecimento = Nothing
                    xNumero = Nothing
                    xNome = Nothing
                    xNascimento = Nothing
                    xBI = Nothing
                    xNFiscal = Nothing
                    xBIvalidade = Nothing
                    xSexo = Nothing
                    xResidencia = Nothing
                    xCodigo_Postal = Nothing
                    xTelefone1 = Nothing
                    xTelefone2 = Nothing
                    xTelefone3 = Nothing
                    xTelemovel = Nothing
                    xEmail = Nothing
                    xRegime = Nothing
                    xID_Naturalidade = Nothing
                    xID_Nacionalidade = Nothing
                    xEncEdu = Nothing
                    xNomeEnc = Nothing
                    xTelefoneEnc = Nothing
                    xPai = Nothing
                    xMae = Nothing
                    xNFiscalPai = Nothing
                    xNFiscalMae = Nothing
                    xEscalao = Nothing
                    xId_Ausentar = Nothing
                    xId_AusentarAlmoco = Nothing
                    xId_AusentarUltimo = Nothing
                    xLocalidade = Nothing
                    xID_CP4 = Nothing
                    xLocalidadeEnc = Nothing
                    xResidenciaEnc = Nothing

                    ' Ano and Turma go through ToString, so a null value gives an empty string
                    ' rather than raising.
                    xAno_Turma = objRS("Ano").Value.ToString()
                    xTurma = objRS("Turma").Value.ToString()
                    ' A null ID_Estabelecimento leaves the 0 set by the reset.
                    If Not IsDBNull(objRS("ID_Estabelecimento").Value) Then
                        xID_Estabelecimento = objRS("ID_Estabelecimento").Value
                    End If
                    ' Numero is read without a null check. The HAVING filter on Ident.Numero
                    ' guarantees it equals the requested number.
                    xNumero = objRS("Numero").Value
                    ' IsDate rejects null and non-date values, leaving the Date.MinValue set by
                    ' the reset.
                    If (IsDate(objRS("Nascimento").Value)) Then
                        xNascimento = objRS("Nascimento").Value
                    End If
                    ' A null BI leaves 0 from the reset. A value with leading zeros loses them
                    ' once it is held as a Long.
                    If (Not (IsDBNull(objRS("BI").Value))) Then
                        xBI = objRS("BI").Value
                    End If
                    ' NFiscal is kept as text, so leading zeros survive, unlike BI, which is
                    ' converted to a Long.
                    xNFiscal = objRS("NFiscal").Value.ToString()
                    xNome = objRS("Nome").Value.ToString()
                    xSexo = objRS("Sexo").Value.ToString()
                    ' VOC and VOCS give regime "V". Any other value, including an empty one, gives
                    ' "R".
                    If (objRS("TipoCurso").Value.ToString() = "VOC" Or objRS("TipoCurso").Value.ToString() = "VOCS") Then
                        xRegime = "V"
                    Else
                        xRegime = "R"
                    End If
                    If (IsDate(objRS("BI_Validade").Value)) Then
                        xBIvalidade = objRS("BI_Validade").Value
                    End If
                    ' Residencia is kept for the pupil and is reused as the guardian's address
                    ' when EncEdu is M, P or A.
                    xResidencia = objRS("Residencia").Value.ToString()
                    xTelefone1 = objRS("TELEFONE1").Value.ToString()
                    xTelefone2 = objRS("TELEFONE2").Value.ToString()
                    xTelefone3 = objRS("TELEFONE3").Value.ToString()
                    ' The postal code is Codigo followed by CP3 as text, then converted to a Long.
                    ' For example, Codigo "1000" and CP3 "001" give 1000001, with CP3's leading
                    ' zeros kept. Text that is not numeric raises in the conversion and ends in
                    ' the Catch. The code is skipped when both parts are empty or ID_Codigo_Postal
                    ' is "0".
                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                        xCodigo_Postal = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                        ' Localidade is only taken together with an accepted postal code.
                        ' Otherwise it keeps Nothing from the reset, even when the row has one.
                        xLocalidade = objRS("Localidade").Value.ToString()
                    End If
                    ' Telemovel is also used as the guardian phone when EncEdu is "A".
                    xTelemovel = objRS("Telemovel").Value.ToString()
                    xEmail = objRS("EMAIL").Value.ToString()
                    ' A null naturalidade or nacionalidade leaves 0. Both IDs are copied as read,
                    ' with no lookup.
                    If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                        xID_Naturalidade = objRS("ID_Naturalidade").Value
                    End If
                    If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                        xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                    End If
                    ' EncEdu is stored as read, even when it matches none of the letters the
                    ' Select Case below looks for.
                    xEncEdu = objRS("EncEdu").Value.ToString()
                    ' The guardian name always comes from the enrolment's NomeEnc, whatever EncEdu
                    ' says. Only the phone, address, postal code and locality follow the mapping
                    ' below.
                    xNomeEnc = objRS("NomeEnc").Value.ToString()
                    ' The guardian's details depend on EncEdu. M, P and A take the pupil's own
                    ' address, postal code and Localidade. Their phone comes from Telemovel_Mae,
                    ' Telemovel_Pai or Telemovel respectively. Any other value, including empty,
                    ' takes the guardian fields stored on the enrolment row.
                    Select Case objRS("EncEdu").Value.ToString()
                        ' For "M" the guardian phone is the mother's mobile, Telemovel_Mae. The
                        ' guardian's address, postal code and locality are the pupil's own.
                        Case "M"
                            xTelefoneEnc = objRS("Telemovel_Mae").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            ' The guardian code is built from the pupil's Codigo and CP3 whenever
                            ' their concatenation is non-empty, since the ID part of this test
                            ' accepts any ID text, including "0". A non-numeric concatenation
                            ' raises when converted to Long and ends in the Catch.
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            ' Localidade is copied even when the code test fails, so a guardian
                            ' can get a locality without a postal code.
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        ' For "P" the only difference from "M" is the phone, which comes from
                        ' Telemovel_Pai.
                        Case "P"
                            xTelefoneEnc = objRS("Telemovel_Pai").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        ' For "A" the guardian phone is the pupil's own Telemovel, and the address
                        ' data is again the pupil's.
                        Case "A"
                            xTelefoneEnc = objRS("Telemovel").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case Else
                            ' Any other EncEdu, including an empty one, uses the guardian data
                            ' stored on the enrolment: TelefoneEnc, ResidenciaEnc and the postal
                            ' code joined through Matric_Ident.ID_Codigo_Postal.
                            xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                            xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()
                            ' Same acceptance test as above, applied to the guardian's own
                            ' postal-code columns. Example: CP_Enc "2000" and CP3_Enc "123" give
                            ' 2000123.
                            If Not String.IsNullOrEmpty(objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()) And (objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal_Enc").Value.ToString())) Then
                                xID_CP4 = objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                    End Select
                    ' The parents' names and NIFs are read for every EncEdu value, independent of
                    ' the guardian mapping.
                    xPai = objRS("PAI").Value.ToString()
                    xMae = objRS("MAE").Value.ToString()
                    xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                    xNFiscalMae = objRS("NFISCALMAE").Value.ToString()
                    ' A null Apagado means there is no Escaloes_Alunos row for that year, or the
                    ' flag is unset, and EscalaoASE is taken as is. When Apagado is True, xEscalao
                    ' stays Nothing rather than "".
                    If String.IsNullOrEmpty(objRS("Apagado").Value.ToString()) Then
                        xEscalao = objRS("EscalaoASE").Value.ToString()
                    Else
                        ' Apagado False keeps EscalaoASE, and True leaves xEscalao Nothing.
                        ' Example: Apagado False with EscalaoASE "A" gives "A". Apagado True with
                        ' the same EscalaoASE gives Nothing.
                        If Not CBool(objRS("Apagado").Value) Then
                            xEscalao = objRS("EscalaoASE").Value.ToString()
                        End If
                    End If

                    ' A null or 0 flag gives False, and any other value gives True. A bit column
                    ' arrives as True, and CInt(True) is -1, so it counts as set.
                    If IsDBNull(objRS("ID_Ausentar").Value) Then
                        xId_Ausentar = False
                    Else
                        ' CInt raises on a value it cannot convert, which ends in the Catch.
                        ' Example: a stored 1 gives True, and a stored 0 gives False.
                        If CInt(objRS("ID_Ausentar").Value) = 0 Then
                            xId_Ausentar = False
                        Else
                            xId_Ausentar = True
                        End If
                    End If

                    ' Same null and zero rule as for ID_Ausentar.
                    If IsDBNull(objRS("ID_AusentarAlmoco").Value) Then
                        xId_AusentarAlmoco = False
                    Else
                        If CInt(objRS("ID_AusentarAlmoco").Value) = 0 Then
                            xId_AusentarAlmoco = False
                        Else
                            xId_AusentarAlmoco = True
                        End If
                    End If

                    ' Same null and zero rule as for ID_Ausentar.
                    If IsDBNull(objRS("ID_AusentarUltimo").Value) Then
                        xId_AusentarUltimo = False
                    Else
                        If CInt(objRS("ID_AusentarUltimo").Value) = 0 Then
                            xId_AusentarUltimo = False
                        Else
                            xId_AusentarUltimo = True
                        End If
                    End If
                    ' Without MoveNext the loop would never reach EOF.
                    objRS.MoveNext()
                Loop
            End If
            ' Closing here is required before the next CursorLocation assignment and the next Open
            ' on the same Recordset.
            objRS.Close()

            ' In SQL Server, Grupo + ' - ' + Classe gives NULL when either part is NULL, and
            ' ToString then turns it into "". Example: Grupo "A" and Classe "3" give "A - 3".
            strSQL = "SELECT [c1_Pre_Grupos].[Grupo] + ' - ' + [c1_Pre_Classes].[Classe] AS Turma, Ident.NUMERO, Ident.NASCIMENTO, "
            strSQL += "Ident.RESIDENCIA, c1_Matric_Ident.AnoLectivo, Ident.NOME, Ident.SEXO, Ident.Data_Alt, Ident.Hora_Alt, "
            strSQL += "Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.Telemovel, Ident.EMAIL, Ident.NElementosAgregado, "
            strSQL += "c1_Matric_Ident.EncEdu, c1_Matric_Ident.NomeEnc, c1_Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, "
            strSQL += "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.TemComputador, c1_Matric_Ident.TemInternet, "
            ' Estab_Ensino comes from c1_estabelecimentos, which the regular query does not join.
            ' This is what lets the c1 loops fill xEstab_Ensino.
            strSQL += "c1_Matric_Ident.Escalao_ASE, Ident.Passaporte, Ident.Cedula, c1_estabelecimentos.Estab_Ensino, c1_situacao.Situacao, "
            strSQL += "c1_Pre_grupos.Grupo, c1_Pre_classes.Classe,  c1_estabelecimentos.ID_Escola AS ID_Estabelecimento, "
            strSQL += "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Servico_Social.SISTEMA, Ident.ID_Codigo_Postal, "
            strSQL += "Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Codigo_Nivel_Pai, "
            strSQL += "Ident.Codigo_Nivel_Mae, Ident.Codigo_Socio_Pai, Ident.Codigo_Socio_Mae, Ident.ID_NaturalidadePais, "
            strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
            strSQL += "Arquivo.Descr AS Arquivo, Ident.NFiscalPAI, Ident.NFiscalMAE, Ident.ID_Nacionalidade_Pai, "
            strSQL += "Ident.ID_Nacionalidade_Mae, Ident.ID_Freguesia_Residencia, Ident.ID_SituacaoEmp_Pai, Ident.ID_SituacaoEmp_Mae, "
            strSQL += "Ident.ID_Naturalidade_Mae, Ident.ID_Naturalidade_Pai, c1_Matric_Ident.ID_Nacionalidade_EE, "
            strSQL += "c1_Matric_Ident.ID_SituacaoEmp_EE, c1_Matric_Ident.ID_Freguesia_Residencia_EE, c1_Matric_Ident.NIF_EE, "
            strSQL += "c1_Matric_Ident.Codigo_Nivel_EE, c1_Matric_Ident.Codigo_Socio_EE, c1_Matric_Ident.ID_Naturalidade_EE, "
            strSQL += "Ident.BI, Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, c1_Matric_Ident.id_situacao, "
            strSQL += "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Escaloes_Alunos.EscalaoAse, Escaloes_Alunos.Apagado "
            ' The RIGHT JOIN keeps every pupil and enrolment row even without a Servico_Social
            ' match. The INNER JOINs drop an enrolment whose establishment, situation, group or
            ' class is missing.
            strSQL += "FROM ((((Servico_Social RIGHT JOIN ((Ident INNER JOIN c1_Matric_Ident ON Ident.NUMERO = c1_Matric_Ident.Numero) "
            strSQL += "LEFT JOIN Arquivo ON Ident.ID_Arquivo = Arquivo.ID_Arquivo) ON Servico_Social.ID_SISTEMA_SOCIAL = Ident.ID_Servico_Social) "
            ' A c1 enrolment reaches its establishment through id_Estab_Ensino_Ano. An unmatched
            ' value drops the row because the join is inner.
            strSQL += "INNER JOIN c1_estabelecimentos ON c1_Matric_Ident.id_Estab_Ensino_Ano = c1_estabelecimentos.id_Estab_Ensino_Ano) "
            strSQL += "INNER JOIN c1_situacao ON c1_Matric_Ident.id_situacao = c1_situacao.ID_Situacao) "
            strSQL += "INNER JOIN c1_Pre_grupos ON c1_Matric_Ident.ID_Grupo = c1_Pre_grupos.ID_Grupo) "
            strSQL += "INNER JOIN c1_Pre_classes ON c1_Pre_grupos.ID_Classe = c1_Pre_classes.ID_Classe "
            ' As in the regular query, the escalão must belong to the same year as the enrolment.
            strSQL += "LEFT JOIN Escaloes_Alunos ON c1_Matric_Ident.Numero = Escaloes_Alunos.Numero AND c1_Matric_Ident.AnoLectivo = Escaloes_Alunos.AnoLectivo "
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= c1_Matric_Ident.ID_Codigo_Postal "
            ' This query has no GROUP BY, so a row repeated by a join is simply read again with
            ' the same values. Both filters use the same number and year as the regular query.
            strSQL += "Where (Ident.Numero =" & Aluno_Ano_Turma_Regime.Numero & " And c1_matric_ident.AnoLectivo = " & xAnoLectivo & ") "

            ' CursorLocation is set again before each Open, while objRS is closed, so RecordCount
            ' can be trusted for every source.
            objRS.CursorLocation = CursorLocationEnum.adUseClient
            objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' The flag may already be True from the regular query, and setting it again changes
            ' nothing. Any row here still replaces the regular values.
            If objRS.RecordCount > 0 Then
                blnAluno_Tem_Matricula = True
                Do While Not objRS.EOF
                    ' Same full reset as in the regular loop, so a row from this source replaces
                    ' the earlier result as a whole rather than field by field.
                    xAno_Turma = Nothing
                    xTurma = Nothing
                    xEstab_Ensino = Nothing
                    xID_Estabelecimento = Nothing
                    xNumero = Nothing
                    xNome = Nothing
                    xNascimento = Nothing
                    xBI = Nothing
                    xNFiscal = Nothing
                    xBIvalidade = Nothing
                    xSexo = Nothing
                    xResidencia = Nothing
                    xCodigo_Postal = Nothing
                    xTelefone1 = Nothing
                    xTelefone2 = Nothing
                    xTelefone3 = Nothing
                    xTelemovel = Nothing
                    xEmail = Nothing
                    xRegime = Nothing
                    xID_Naturalidade = Nothing
                    xID_Nacionalidade = Nothing
                    xEncEdu = Nothing
                    xNomeEnc = Nothing
                    xTelefoneEnc = Nothing
                    xPai = Nothing
                    xMae = Nothing
                    xNFiscalPai = Nothing
                    xNFiscalMae = Nothing
                    xEscalao = Nothing
                    xId_Ausentar = Nothing
                    xId_AusentarAlmoco = Nothing
                    xId_AusentarUltimo = Nothing
                    xLocalidade = Nothing
                    xID_CP4 = Nothing
                    xLocalidadeEnc = Nothing
                    xResidenciaEnc = Nothing

                    ' This query has no year column, so Ano is fixed at "0" for these enrolments.
                    xAno_Turma = "0"
                    ' Turma here is the computed Grupo - Classe text from the query, not a plain
                    ' class column.
                    xTurma = objRS("Turma").Value.ToString()
                    If Not IsDBNull(objRS("ID_Estabelecimento").Value) Then
                        xID_Estabelecimento = objRS("ID_Estabelecimento").Value
                    End If
                    xNumero = objRS("Numero").Value
                    ' Birth date, BI, names and contacts follow the same null handling as in the
                    ' regular loop.
                    If (IsDate(objRS("Nascimento").Value)) Then
                        xNascimento = objRS("Nascimento").Value
                    End If
                    If (Not (IsDBNull(objRS("BI").Value))) Then
                        xBI = objRS("BI").Value
                    End If
                    xNFiscal = objRS("NFiscal").Value.ToString()
                    xNome = objRS("Nome").Value.ToString()
                    xSexo = objRS("Sexo").Value.ToString()
                    ' This source selects no course type, so the regime is always "R".
                    xRegime = "R"
                    If (IsDate(objRS("BI_Validade").Value)) Then
                        xBIvalidade = objRS("BI_Validade").Value
                    End If
                    xResidencia = objRS("Residencia").Value.ToString()
                    xTelefone1 = objRS("TELEFONE1").Value.ToString()
                    xTelefone2 = objRS("TELEFONE2").Value.ToString()
                    xTelefone3 = objRS("TELEFONE3").Value.ToString()
                    ' Same postal-code rule as in the regular loop: no code when Codigo plus CP3
                    ' is empty or the ID is "0".
                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                        xCodigo_Postal = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                        xLocalidade = objRS("Localidade").Value.ToString()
                    End If
                    xTelemovel = objRS("Telemovel").Value.ToString()
                    xEmail = objRS("EMAIL").Value.ToString()
                    If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                        xID_Naturalidade = objRS("ID_Naturalidade").Value
                    End If
                    If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                        xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                    End If
                    ' Only the c1 queries fill Estab_Ensino. A pupil found only by the first query
                    ' keeps it Nothing.
                    xEstab_Ensino = objRS("Estab_Ensino").Value.ToString()
                    xEncEdu = objRS("EncEdu").Value.ToString()
                    xNomeEnc = objRS("NomeEnc").Value.ToString()
                    ' Same guardian mapping by EncEdu as in the first loop.
                    Select Case objRS("EncEdu").Value.ToString()
                        Case "M"
                            xTelefoneEnc = objRS("Telemovel_Mae").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case "P"
                            xTelefoneEnc = objRS("Telemovel_Pai").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case "A"
                            xTelefoneEnc = objRS("Telemovel").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case Else
                            xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                            xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()) And (objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal_Enc").Value.ToString())) Then
                                xID_CP4 = objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                    End Select
                    xPai = objRS("PAI").Value.ToString()
                    xMae = objRS("MAE").Value.ToString()
                    xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                    xNFiscalMae = objRS("NFISCALMAE").Value.ToString()
                    ' Same escalão rule as in the regular loop: a True Apagado leaves Nothing.
                    If String.IsNullOrEmpty(objRS("Apagado").Value.ToString()) Then
                        xEscalao = objRS("EscalaoASE").Value.ToString()
                    Else
                        If Not CBool(objRS("Apagado").Value) Then
                            xEscalao = objRS("EscalaoASE").Value.ToString()
                        End If
                    End If
                    objRS.MoveNext()
                Loop
            End If
            ' Closed before the next query reuses objRS.
            objRS.Close()

            ' This runs even when the earlier queries matched. Any row here overwrites what they
            ' set.
            strSQL = "SELECT c1_turmas.Ano, c1_turmas.Turma, c1_Estabelecimentos.Id_Escola AS ID_Estabelecimento, Ident.NUMERO, Ident.NOME, c1_matric_ident.EncEdu, "
            strSQL += "c1_matric_ident.AnoLectivo, c1_matric_ident.NomeEnc, c1_matric_ident.TelefoneEnc, "
            strSQL += "Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, Ident.SEXO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, "
            strSQL += "Ident.RESIDENCIA,  Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.Telemovel, "
            strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
            strSQL += "Ident.EMAIL, 'D' AS Regime,Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, "
            strSQL += "c1_estabelecimentos.Estab_Ensino, "
            strSQL += "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
            strSQL += "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.ID_Codigo_Postal as Id_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Escaloes_Alunos.EscalaoASE,c1_Matric_Ident.id_situacao, Escaloes_Alunos.Apagado "
            ' The inner joins require a class, a situation and an establishment. The room, archive
            ' and social-service joins are left joins and drop no rows.
            strSQL += "FROM ((((((Ident INNER JOIN c1_matric_ident ON Ident.NUMERO = c1_matric_ident.Numero) "
            strSQL += "INNER JOIN c1_turmas ON c1_matric_ident.id_turma = c1_turmas.id_turma) "
            strSQL += "INNER JOIN c1_situacao ON c1_matric_ident.id_situacao = c1_situacao.ID_Situacao) "
            strSQL += "INNER JOIN c1_estabelecimentos ON c1_matric_ident.id_Estab_Ensino_Ano = c1_estabelecimentos.id_Estab_Ensino_Ano) "
            strSQL += "LEFT JOIN c1_salas ON (c1_matric_ident.id_Estab_Ensino_Ano = c1_salas.id_Estab_Ensino_Ano) AND (c1_matric_ident.id_Sala = c1_salas.id_sala)) "
            strSQL += "LEFT JOIN Arquivo ON Ident.ID_Arquivo = Arquivo.ID_Arquivo) "
            strSQL += "LEFT JOIN Servico_Social ON Ident.ID_Servico_Social = Servico_Social.ID_SISTEMA_SOCIAL "
            ' The escalão is matched on number and year, as in the other queries.
            strSQL += "LEFT JOIN Escaloes_Alunos on c1_Matric_Ident.Numero=Escaloes_Alunos.Numero and c1_Matric_Ident.AnoLectivo=Escaloes_Alunos.AnoLectivo "
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
            strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= c1_Matric_Ident.ID_Codigo_Postal "
            ' Filtered on the same number and configServidor year as the two previous queries.
            strSQL += "Where (Ident.Numero =" & Aluno_Ano_Turma_Regime.Numero & " And c1_matric_ident.AnoLectivo = " & xAnoLectivo & ") "

            objRS.CursorLocation = CursorLocationEnum.adUseClient
            objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' A match here also sets the flag, which keeps the NOCTURNO and later sources from
            ' running.
            If objRS.RecordCount > 0 Then
                blnAluno_Tem_Matricula = True
                Do While Not objRS.EOF
                    ' Same full reset as in the earlier loops, so values from the two previous
                    ' queries do not leak into a row from this one.
                    xAno_Turma = Nothing
                    xTurma = Nothing
                    xEstab_Ensino = Nothing
                    xID_Estabelecimento = Nothing
                    xNumero = Nothing
                    xNome = Nothing
                    xNascimento = Nothing
                    xBI = Nothing
                    xNFiscal = Nothing
                    xBIvalidade = Nothing
                    xSexo = Nothing
                    xResidencia = Nothing
                    xCodigo_Postal = Nothing
                    xTelefone1 = Nothing
                    xTelefone2 = Nothing
                    xTelefone3 = Nothing
                    xTelemovel = Nothing
                    xEmail = Nothing
                    xRegime = Nothing
                    xID_Naturalidade = Nothing
                    xID_Nacionalidade = Nothing
                    xEncEdu = Nothing
                    xNomeEnc = Nothing
                    xTelefoneEnc = Nothing
                    xPai = Nothing
                    xMae = Nothing
                    xNFiscalPai = Nothing
                    xNFiscalMae = Nothing
                    xEscalao = Nothing
                    xId_Ausentar = Nothing
                    xId_AusentarAlmoco = Nothing
                    xId_AusentarUltimo = Nothing
                    xLocalidade = Nothing
                    xID_CP4 = Nothing
                    xLocalidadeEnc = Nothing
                    xResidenciaEnc = Nothing

                    ' Ano comes from c1_turmas, so unlike the Grupo - Classe source, xAno_Turma
                    ' holds a real class year when this source supplies the last row.
                    xAno_Turma = objRS("Ano").Value.ToString()
                    xTurma = objRS("Turma").Value.ToString()
                    If Not IsDBNull(objRS("ID_Estabelecimento").Value) Then
                        xID_Estabelecimento = objRS("ID_Estabelecimento").Value
                    End If
                    xNumero = objRS("Numero").Value
                    If (IsDate(objRS("Nascimento").Value)) Then
                        xNascimento = objRS("Nascimento").Value
                    End If
                    If (Not (IsDBNull(objRS("BI").Value))) Then
                        xBI = objRS("BI").Value
                    End If
                    xNFiscal = objRS("NFiscal").Value.ToString()
                    xNome = objRS("Nome").Value.ToString()
                    xSexo = objRS("Sexo").Value.ToString()
                    ' As in the Grupo - Classe source, the regime is fixed at "R".
                    xRegime = "R"
                    If (IsDate(objRS("BI_Validade").Value)) Then
                        xBIvalidade = objRS("BI_Validade").Value
                    End If
                    xResidencia = objRS("Residencia").Value.ToString()
                    xTelefone1 = objRS("TELEFONE1").Value.ToString()
                    xTelefone2 = objRS("TELEFONE2").Value.ToString()
                    xTelefone3 = objRS("TELEFONE3").Value.ToString()
                    ' Same postal-code rule as in the regular loop.
                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                        xCodigo_Postal = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                        xLocalidade = objRS("Localidade").Value.ToString()
                    End If
                    xTelemovel = objRS("Telemovel").Value.ToString()
                    xEmail = objRS("EMAIL").Value.ToString()
                    If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                        xID_Naturalidade = objRS("ID_Naturalidade").Value
                    End If
                    If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                        xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                    End If
                    ' Estab_Ensino is read the same way as in the Grupo - Classe loop.
                    xEstab_Ensino = objRS("Estab_Ensino").Value.ToString()
                    xEncEdu = objRS("EncEdu").Value.ToString()
                    xNomeEnc = objRS("NomeEnc").Value.ToString()
                    ' Same guardian mapping by EncEdu as in the first loop.
                    Select Case objRS("EncEdu").Value.ToString()
                        Case "M"
                            xTelefoneEnc = objRS("Telemovel_Mae").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case "P"
                            xTelefoneEnc = objRS("Telemovel_Pai").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case "A"
                            xTelefoneEnc = objRS("Telemovel").Value.ToString()
                            xResidenciaEnc = objRS("Residencia").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("Localidade").Value.ToString()
                        Case Else
                            xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                            xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()
                            If Not String.IsNullOrEmpty(objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()) And (objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal_Enc").Value.ToString())) Then
                                xID_CP4 = objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()
                            End If
                            xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                    End Select
                    xPai = objRS("PAI").Value.ToString()
                    xMae = objRS("MAE").Value.ToString()
                    xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                    xNFiscalMae = objRS("NFISCALMAE").Value.ToString()
                    ' Same escalão rule as in the regular loop.
                    If String.IsNullOrEmpty(objRS("Apagado").Value.ToString()) Then
                        xEscalao = objRS("EscalaoASE").Value.ToString()
                    Else
                        If Not CBool(objRS("Apagado").Value) Then
                            xEscalao = objRS("EscalaoASE").Value.ToString()
                        End If
                    End If
                    objRS.MoveNext()
                Loop
            End If
            ' Closed before the NOCTURNO or ENSPROF query, or before the connection itself is
            ' closed.
            objRS.Close()

            ' nocturno 
            If Not blnAluno_Tem_Matricula Then
                ' Max(Turma) is taken per Ciclo and the other grouped columns, so each row carries
                ' the highest class letter or number for that cycle.
                strSQL = "SELECT Nocturno.Ciclo as Ano, Nocturno.Sistema, Max(Nocturno.Turma) AS MaxDeTurma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, "
                strSQL += "Ident.Data_BI, Ident.BI_Validade, Ident.Residencia, Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO, "
                strSQL += "Ident.Data_Alt, Ident.Hora_Alt, Ident.TELEFONE1, "
                strSQL += "Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, "
                strSQL += "Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                strSQL += "Ident.Cedula, Ident.Passaporte, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
                strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                strSQL += "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, "
                strSQL += "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                strSQL += "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal as Id_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                strSQL += "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, Escaloes_Alunos.Apagado "

                ' Nocturno and NocturnoIdent are each joined to Ident on the number, so every
                ' Nocturno row of the pupil pairs with every NocturnoIdent row before grouping.
                strSQL += "FROM ((Ident INNER JOIN Nocturno ON Ident.NUMERO = "
                strSQL += "Nocturno.Numero) INNER JOIN NocturnoIdent ON IDENT.NUMERO = NocturnoIdent.Numero) "
                ' The escalão is matched on the Nocturno row's year.
                strSQL += "LEFT JOIN Escaloes_Alunos ON Nocturno.Numero=Escaloes_Alunos.Numero AND Nocturno.AnoLectivo=Escaloes_Alunos.AnoLectivo "
                strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= NocturnoIdent.ID_Codigo_Postal "

                ' IDENT.ID_Servico_Social is grouped without being selected, so rows that differ
                ' only in that column stay separate.
                strSQL += "GROUP BY Nocturno.Ciclo, Nocturno.Sistema, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.Data_BI, Ident.BI_Validade, Ident.Residencia, "
                strSQL += "Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO,Ident.Data_Alt, Ident.Hora_Alt, "
                strSQL += "Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, "
                strSQL += "Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                strSQL += "Ident.Cedula, Ident.Passaporte, "
                strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                strSQL += "IDENT.ID_Servico_Social, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
                strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                strSQL += "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, "
                strSQL += "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                strSQL += "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                strSQL += "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, Escaloes_Alunos.Apagado "
                ' The Sistema filter keeps these rows to NOCTURNO. The ENSPROF query below reads
                ' the same tables with 'ENSPROF'.
                strSQL += "Having (((Ident.Numero) =" & Aluno_Ano_Turma_Regime.Numero & ") And ((Nocturno.AnoLectivo) = " & xAnoLectivo & _
                    ") AND Nocturno.Sistema = 'NOCTURNO');"

                objRS.CursorLocation = CursorLocationEnum.adUseClient
                ' Client cursor again, so the RecordCount test below is reliable.
                objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                If objRS.RecordCount > 0 Then
                    blnAluno_Tem_Matricula = True
                    Do While Not objRS.EOF


                        ' The HAVING clause already limits Sistema to NOCTURNO, so every returned
                        ' row passes this test and is read.
                        If objRS("Sistema").Value.ToString() = "NOCTURNO" Then

                            ' The reset sits inside the Sistema test, so it runs only for rows
                            ' that are read.
                            xAno_Turma = Nothing
                            xTurma = Nothing
                            xEstab_Ensino = Nothing
                            xID_Estabelecimento = Nothing
                            xNumero = Nothing
                            xNome = Nothing
                            xNascimento = Nothing
                            xBI = Nothing
                            xNFiscal = Nothing
                            xBIvalidade = Nothing
                            xSexo = Nothing
                            xResidencia = Nothing
                            xCodigo_Postal = Nothing
                            xTelefone1 = Nothing
                            xTelefone2 = Nothing
                            xTelefone3 = Nothing
                            xTelemovel = Nothing
                            xEmail = Nothing
                            xRegime = Nothing
                            xID_Naturalidade = Nothing
                            xID_Nacionalidade = Nothing
                            xEncEdu = Nothing
                            xNomeEnc = Nothing
                            xTelefoneEnc = Nothing
                            xPai = Nothing
                            xMae = Nothing
                            xNFiscalPai = Nothing
                            xNFiscalMae = Nothing
                            xEscalao = Nothing
                            xId_Ausentar = Nothing
                            xId_AusentarAlmoco = Nothing
                            xId_AusentarUltimo = Nothing
                            xLocalidade = Nothing
                            xID_CP4 = Nothing
                            xLocalidadeEnc = Nothing
                            xResidenciaEnc = Nothing

                            ' Ano is Nocturno.Ciclo, aliased in the SELECT, so xAno_Turma holds
                            ' the cycle as text.
                            xAno_Turma = objRS("Ano").Value.ToString()
                            ' A null or empty class gives "S\ Turma", and any other value is kept
                            ' as text. OrElse stops CStr from running on DBNull.
                            xTurma = IIf(IsDBNull(objRS("Maxdeturma").Value) OrElse CStr(objRS("Maxdeturma").Value) = "", "S\ Turma", objRS("Maxdeturma").Value).ToString()
                            ' Nocturno has no establishment column, so the sede's ID_Escola read
                            ' at the start is used. It is 0 when the sede has none.
                            xID_Estabelecimento = Id_Escola
                            ' Numero equals the filtered number, as in every other source.
                            xNumero = objRS("Numero").Value
                            If (IsDate(objRS("Nascimento").Value)) Then
                                xNascimento = objRS("Nascimento").Value
                            End If
                            If (Not (IsDBNull(objRS("BI").Value))) Then
                                xBI = objRS("BI").Value
                            End If
                            xNFiscal = objRS("NFiscal").Value.ToString()
                            xNome = objRS("Nome").Value.ToString()
                            xSexo = objRS("Sexo").Value.ToString()
                            ' "N" marks NOCTURNO pupils, and the ENSPROF and professional sources
                            ' use "P".
                            xRegime = "N"
                            If (IsDate(objRS("BI_Validade").Value)) Then
                                xBIvalidade = objRS("BI_Validade").Value
                            End If
                            xResidencia = objRS("Residencia").Value.ToString()
                            xTelefone1 = objRS("TELEFONE1").Value.ToString()
                            xTelefone2 = objRS("TELEFONE2").Value.ToString()
                            xTelefone3 = objRS("TELEFONE3").Value.ToString()
                            ' Same postal-code rule as in the regular loop.
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                                xCodigo_Postal = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                xLocalidade = objRS("Localidade").Value.ToString()
                            End If
                            xTelemovel = objRS("Telemovel").Value.ToString()
                            xEmail = objRS("EMAIL").Value.ToString()
                            If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                                xID_Naturalidade = objRS("ID_Naturalidade").Value
                            End If
                            If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                                xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                            End If
                            xEncEdu = objRS("EncEdu").Value.ToString()
                            xNomeEnc = objRS("NomeEnc").Value.ToString()
                            ' Same guardian mapping by EncEdu as in the first loop.
                            Select Case objRS("EncEdu").Value.ToString()
                                Case "M"
                                    xTelefoneEnc = objRS("Telemovel_Mae").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case "P"
                                    xTelefoneEnc = objRS("Telemovel_Pai").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case "A"
                                    xTelefoneEnc = objRS("Telemovel").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case Else
                                    xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                                    xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()) And (objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal_Enc").Value.ToString())) Then
                                        xID_CP4 = objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                            End Select
                            xPai = objRS("PAI").Value.ToString()
                            xMae = objRS("MAE").Value.ToString()
                            xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                            xNFiscalMae = objRS("NFISCALMAE").Value.ToString()

                            ' Same escalão rule as in the regular loop.
                            If String.IsNullOrEmpty(objRS("Apagado").Value.ToString()) Then
                                xEscalao = objRS("EscalaoASE").Value.ToString()
                            Else
                                If Not CBool(objRS("Apagado").Value) Then
                                    xEscalao = objRS("EscalaoASE").Value.ToString()
                                End If
                            End If

                        End If
                        ' MoveNext sits outside the Sistema test, so the loop advances on every
                        ' row.
                        objRS.MoveNext()
                    Loop
                End If
                ' Closed inside the If, because the Recordset was only opened when this block ran.
                objRS.Close()
            End If

            ' ENSPROF 
            If Not blnAluno_Tem_Matricula And servidor_MiretecProf = "" Then
                ' Ano is derived from which year column matches the current year. Example: if
                ' AnoLectivo1 differs from the current year and AnoLectivo2 equals it, Ano is 11.
                ' If neither matches, Ano is 12.
                strSQL = "SELECT case when NocturnoIdent.AnoLectivo1 = " & xAnoLectivo & " then 10 else " & _
                    "case when NocturnoIdent.AnoLectivo2=" & xAnoLectivo & " then 11 else 12 end end as Ano, Nocturno.Sistema, Max(Nocturno.Turma) AS MaxDeTurma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, "
                ' Apart from Ano, the select list matches the NOCTURNO query, so the loop reads
                ' the same field names.
                strSQL += "Ident.Data_BI,Ident.BI_Validade, Ident.Residencia, Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO, "
                strSQL += "Ident.Data_Alt, Ident.Hora_Alt, Ident.TELEFONE1, "
                strSQL += "Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, "
                strSQL += "Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                strSQL += "Ident.Cedula, Ident.Passaporte, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
                strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                strSQL += "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, "
                strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                strSQL += "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                strSQL += "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal as Id_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                strSQL += "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, "
                strSQL += "NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, Escaloes_Alunos.Apagado "

                ' Same tables and joins as the NOCTURNO query. Only the Ano expression, the extra
                ' grouped year columns and the Sistema value differ.
                strSQL += "FROM ((Ident INNER JOIN Nocturno ON Ident.NUMERO = "
                strSQL += "Nocturno.Numero) INNER JOIN NocturnoIdent ON IDENT.NUMERO = NocturnoIdent.Numero) "
                strSQL += "LEFT JOIN Escaloes_Alunos ON Nocturno.Numero=Escaloes_Alunos.Numero AND Nocturno.AnoLectivo=Escaloes_Alunos.AnoLectivo "
                strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                strSQL += "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= NocturnoIdent.ID_Codigo_Postal "

                ' This CASE must stay identical to the one in the SELECT, because SQL Server only
                ' accepts a selected expression that matches a grouped one. AnoLectivo1 to
                ' AnoLectivo3 are grouped too, so each distinct combination becomes its own row.
                strSQL += "GROUP BY case when NocturnoIdent.AnoLectivo1 = " & xAnoLectivo & " then 10 else case when NocturnoIdent.AnoLectivo2=" & xAnoLectivo & " then 11 else 12 end end, Nocturno.Sistema, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.Data_BI, Ident.BI_Validade, Ident.Residencia, "
                strSQL += "Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO,Ident.Data_Alt, Ident.Hora_Alt, "
                strSQL += "Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, "
                strSQL += "Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                strSQL += "Ident.Cedula, Ident.Passaporte, "
                strSQL += "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                strSQL += "IDENT.ID_Servico_Social, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                strSQL += "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                strSQL += "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                strSQL += "IDENT.NFiscal, IDENT.NFiscalPAI, IDENT.NFiscalMAE, IDENT.ID_Nacionalidade_Pai, "
                strSQL += "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                strSQL += "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                strSQL += "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, "
                strSQL += "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                strSQL += "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                strSQL += "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, NocturnoIdent.AnoLectivo1,NocturnoIdent.AnoLectivo2,NocturnoIdent.AnoLectivo3, Escaloes_Alunos.Apagado "

                ' Filtered on the configServidor year and on Sistema 'ENSPROF'.
                strSQL += "Having (((Ident.Numero) =" & Aluno_Ano_Turma_Regime.Numero & ") And ((Nocturno.AnoLectivo) = " & xAnoLectivo & _
                    ") AND Nocturno.Sistema = 'ENSPROF');"

                objRS.CursorLocation = CursorLocationEnum.adUseClient
                objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ' Several rows can come back, for example one for each distinct AnoLectivo1 to
                ' AnoLectivo3 combination. The last row read then decides the result.
                If objRS.RecordCount > 0 Then
                    blnAluno_Tem_Matricula = True
                    Do While Not objRS.EOF

                        ' As with NOCTURNO, the HAVING filter means every returned row passes this
                        ' test.
                        If objRS("Sistema").Value.ToString() = "ENSPROF" Then

                            ' Same full reset as in the NOCTURNO loop.
                            xAno_Turma = Nothing
                            xTurma = Nothing
                            xEstab_Ensino = Nothing
                            xID_Estabelecimento = Nothing
                            xNumero = Nothing
                            xNome = Nothing
                            xNascimento = Nothing
                            xBI = Nothing
                            xNFiscal = Nothing
                            xBIvalidade = Nothing
                            xSexo = Nothing
                            xResidencia = Nothing
                            xCodigo_Postal = Nothing
                            xTelefone1 = Nothing
                            xTelefone2 = Nothing
                            xTelefone3 = Nothing
                            xTelemovel = Nothing
                            xEmail = Nothing
                            xRegime = Nothing
                            xID_Naturalidade = Nothing
                            xID_Nacionalidade = Nothing
                            xEncEdu = Nothing
                            xNomeEnc = Nothing
                            xTelefoneEnc = Nothing
                            xPai = Nothing
                            xMae = Nothing
                            xNFiscalPai = Nothing
                            xNFiscalMae = Nothing
                            xEscalao = Nothing
                            xId_Ausentar = Nothing
                            xId_AusentarAlmoco = Nothing
                            xId_AusentarUltimo = Nothing
                            xLocalidade = Nothing
                            xID_CP4 = Nothing
                            xLocalidadeEnc = Nothing
                            xResidenciaEnc = Nothing

                            ' Ano is the CASE result, so xAno_Turma is "10", "11" or "12".
                            xAno_Turma = objRS("Ano").Value.ToString()
                            ' Same class fallback and sede establishment as in the NOCTURNO loop.
                            xTurma = IIf(IsDBNull(objRS("Maxdeturma").Value) OrElse CStr(objRS("Maxdeturma").Value) = "", "S\ Turma", objRS("Maxdeturma").Value).ToString()
                            ' The sede establishment, as for NOCTURNO. It is 0 when the sede had
                            ' no ID_Escola.
                            xID_Estabelecimento = Id_Escola
                            xNumero = objRS("Numero").Value
                            If (IsDate(objRS("Nascimento").Value)) Then
                                xNascimento = objRS("Nascimento").Value
                            End If
                            If (Not (IsDBNull(objRS("BI").Value))) Then
                                xBI = objRS("BI").Value
                            End If
                            xNFiscal = objRS("NFiscal").Value.ToString()
                            xNome = objRS("Nome").Value.ToString()
                            xSexo = objRS("Sexo").Value.ToString()
                            ' ENSPROF pupils get regime "P", the same letter as the professional
                            ' branch.
                            xRegime = "P"
                            If (IsDate(objRS("BI_Validade").Value)) Then
                                xBIvalidade = objRS("BI_Validade").Value
                            End If
                            xResidencia = objRS("Residencia").Value.ToString()
                            xTelefone1 = objRS("TELEFONE1").Value.ToString()
                            xTelefone2 = objRS("TELEFONE2").Value.ToString()
                            xTelefone3 = objRS("TELEFONE3").Value.ToString()
                            ' Same postal-code rule as in the regular loop.
                            If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                                xCodigo_Postal = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                xLocalidade = objRS("Localidade").Value.ToString()
                            End If
                            xTelemovel = objRS("Telemovel").Value.ToString()
                            xEmail = objRS("EMAIL").Value.ToString()
                            If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                                xID_Naturalidade = objRS("ID_Naturalidade").Value
                            End If
                            If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                                xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                            End If
                            xEncEdu = objRS("EncEdu").Value.ToString()
                            xNomeEnc = objRS("NomeEnc").Value.ToString()
                            ' Same guardian mapping by EncEdu as in the first loop.
                            Select Case objRS("EncEdu").Value.ToString()
                                Case "M"
                                    xTelefoneEnc = objRS("Telemovel_Mae").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case "P"
                                    xTelefoneEnc = objRS("Telemovel_Pai").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case "A"
                                    xTelefoneEnc = objRS("Telemovel").Value.ToString()
                                    xResidenciaEnc = objRS("Residencia").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()) And (objRS("ID_Codigo_Postal").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal").Value.ToString())) Then
                                        xID_CP4 = objRS("Codigo").Value.ToString() + objRS("CP3").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("Localidade").Value.ToString()
                                Case Else
                                    xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                                    xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()
                                    If Not String.IsNullOrEmpty(objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()) And (objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Or Not String.IsNullOrEmpty(objRS("ID_Codigo_Postal_Enc").Value.ToString())) Then
                                        xID_CP4 = objRS("CP_Enc").Value.ToString() + objRS("CP3_Enc").Value.ToString()
                                    End If
                                    xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                            End Select
                            xPai = objRS("PAI").Value.ToString()
                            xMae = objRS("MAE").Value.ToString()
                            xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                            xNFiscalMae = objRS("NFISCALMAE").Value.ToString()

                            ' Same escalão rule as in the regular loop.
                            If String.IsNullOrEmpty(objRS("Apagado").Value.ToString()) Then
                                xEscalao = objRS("EscalaoASE").Value.ToString()
                            Else
                                If Not CBool(objRS("Apagado").Value) Then
                                    xEscalao = objRS("EscalaoASE").Value.ToString()
                                End If
                            End If

                        End If
                        ' Advances on every row, whether or not it passed the Sistema test.
                        objRS.MoveNext()
                    Loop
                End If
                ' Closed before objConn is closed below.
                objRS.Close()
            End If

            ' The connection is closed before the professional branch, which reuses objConn for
            ' another database.
            objConn.Close()

            '*********** caso não seja encontrado em MIRETEC ou NOCTURNO e esteja no profissional:
            If Not blnAluno_Tem_Matricula And servidor_MiretecProf <> "" Then
                '*********** Ver aqui ambiente de profissional.
                Dim cstringprof As String = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
                ' The professional connection uses the same VerificaCredencial keys and defaults
                ' as the Miretec one.
                cstringprof += "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
                ' Initial Catalog is MiretecProfissional, so unqualified table names in the query
                ' below, such as M_Matricula or T_Codigos_Postais, resolve in that database.
                cstringprof += "Initial Catalog=MiretecProfissional;Data Source=" + servidor_MiretecProf
                ' objConn was closed above and is reopened here on another database. The queries
                ' below therefore run on the professional server, not on Miretec.
                objConn.Open(cstringprof)
                ' When both names match, the linked-server setup is skipped. Otherwise an existing
                ' entry is dropped and added again so sp_addlinkedserver does not meet an existing
                ' name.
                If servidor_Miretec <> servidor_MiretecProf Then
                    ' Each quote is doubled, so a name containing an apostrophe stays a single
                    ' T-SQL string literal.
                    Dim servidorProfSQL As String = Replace(servidor_MiretecProf, "'", "''")
                    ' The lock is on the class's Type object, which every instance in the process
                    ' shares. Two concurrent calls therefore cannot interleave the drop, add and
                    ' login steps for the linked server.
                    SyncLock GetType(trunca042007)
                        ' In sys.servers, server_id 0 is the local server, so the test only
                        ' matches a linked or remote entry with that name. The droplogins option
                        ' removes its login mappings too, which lets sp_addlinkedsrvlogin below
                        ' start from none.
                        objConn.Execute("IF EXISTS (SELECT name FROM sys.servers WHERE (server_id != 0) AND [name] ='" & servidorProfSQL & "') EXEC sp_dropserver '" & servidorProfSQL & "', 'droplogins'")
                        ' Given only a name, sp_addlinkedserver registers a SQL Server linked
                        ' server whose network name is that same name.
                        objConn.Execute("sp_addlinkedserver '" & servidorProfSQL & "'")
                        ' Maps the local login named by the configured user to the same user name
                        ' and password on the linked server. The 'false' argument means the
                        ' caller's own credentials are not passed through. Each value has its
                        ' quotes doubled, like the server name.
                        objConn.Execute("sp_addlinkedsrvlogin  '" & servidorProfSQL & "', 'false', '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "',  '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "', '" & Replace(VerificaCredencial(caminho, "Password", ""), "'", "''") & "'")
                    End SyncLock
                End If
                ' The three-part names MiretecIdent.dbo and Miretec.dbo refer to databases
                ' on the same instance as MiretecProfissional. Both must exist there for this
                ' query to run.
                strSQL = "SELECT C_DistribuicaoCurricular.Ano, M_Turma.Designacao as turma, "
                ' NumeroProcesso is aliased Numero so the loop reads it under the same name as in
                ' the other sources.
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NumeroProcesso as Numero, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NOME, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.PAI, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.MAE, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NFISCALPAI, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NFISCALMAE, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.SEXO, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NASCIMENTO, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.BI, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NFiscal, "
                ' DATA_BI is selected because the loop uses it as the ID validity date.
                strSQL += "MiretecIdent.dbo.I_IdentAluno.DATA_BI, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.RESIDENCIA, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal, "
                strSQL += "T_Codigos_Postais.Localidade, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.TELEFONE1, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.TELEFONE2, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.TELEFONE3, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.Telemovel, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.EMAIL, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.N_BENEF, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.Id_Naturalidade, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.ID_Nacionalidade, "
                ' EncEdu here is the Parentesco text from D_ParentescoMISI, not the M, P or A
                ' codes the other sources use.
                strSQL += "miretec.dbo.Escaloes_Alunos.EscalaoASE, D_ParentescoMISI.Parentesco as EncEdu, "
                strSQL += "D_EncarregadoEducacao.Nome as NomeEnc, "
                strSQL += "D_EncarregadoEducacao.Residencia as ResidenciaEnc, "
                strSQL += "T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, "
                ' FK_CodigoPostal is aliased ID_Codigo_Postal_Enc, the name the loop reads for the
                ' guardian's postal code.
                strSQL += "D_EncarregadoEducacao.FK_CodigoPostal as ID_Codigo_Postal_Enc, "
                strSQL += "D_EncarregadoEducacao.Telefone as TelefoneEnc "
                ' M_Turma.AnoLectivo must match a D_AnoLectivo row through an inner join, so a
                ' class whose year is missing there yields no row. The HAVING then keeps only rows
                ' of an active year.
                strSQL += "FROM ((D_AnoLectivo INNER JOIN "
                strSQL += "(((MiretecIdent.dbo.I_IdentAluno "
                strSQL += "INNER JOIN ((((M_Matricula "
                strSQL += "INNER JOIN M_LinhaMatricula ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula) "
                strSQL += "INNER JOIN M_OfertaTurno ON M_LinhaMatricula.FK_OfertaTurno = M_OfertaTurno.PK_OfertaTurno) "
                strSQL += "INNER JOIN M_OfertaCurricular ON M_OfertaTurno.FK_OfertaCurricular = M_OfertaCurricular.PK_OfertaCurricular) "
                ' The pupil is linked to the enrolment by PK_IdentAluno = FK_Aluno, while the
                ' number filter uses NumeroProcesso.
                strSQL += "INNER JOIN M_Turma ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma) ON MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno = M_Matricula.FK_Aluno) "
                ' The escalão join itself excludes rows whose Apagado is set, and ISNULL makes a
                ' null Apagado count as 0. This is why the loop below reads EscalaoASE without
                ' checking Apagado, unlike the other sources.
                strSQL += "LEFT JOIN Miretec.dbo.Escaloes_Alunos ON MiretecIdent.dbo.I_IdentAluno.NumeroProcesso = miretec.dbo.Escaloes_Alunos.Numero AND miretec.dbo.Escaloes_Alunos.AnoLectivo = M_Turma.AnoLectivo AND ISNULL(miretec.dbo.Escaloes_Alunos.Apagado, 0) = 0) "
                ' Each enrolment line reaches C_DistribuicaoCurricular through its curricular
                ' offer, and an offer without one yields no row.
                strSQL += "INNER JOIN C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular) ON D_AnoLectivo.Ano = M_Turma.AnoLectivo) "
                ' The guardian data is a left join, so a pupil without a guardian still returns a
                ' row, with the guardian fields null.
                strSQL += "LEFT JOIN D_EncarregadoEducacao ON M_Matricula.EncarregadoEducacao = D_EncarregadoEducacao.PK_EncarregadoEducacao) "
                strSQL += "LEFT JOIN D_ParentescoMISI ON D_EncarregadoEducacao.Tipo = D_ParentescoMISI.ID "
                ' Postal codes here are joined on the ID column of MiretecProfissional's table,
                ' not on [ID Codigo Postal] in Miretec_Apendice.
                strSQL += "LEFT JOIN T_Codigos_Postais ON T_Codigos_Postais.ID= MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal "
                strSQL += "LEFT JOIN T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.ID= D_EncarregadoEducacao.FK_CodigoPostal "
                strSQL += "GROUP BY C_DistribuicaoCurricular.Ano, M_Turma.Designacao, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NumeroProcesso, MiretecIdent.dbo.I_IdentAluno.NOME, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.PAI, MiretecIdent.dbo.I_IdentAluno.MAE, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.NFISCALPAI, MiretecIdent.dbo.I_IdentAluno.NFISCALMAE, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.SEXO, MiretecIdent.dbo.I_IdentAluno.NASCIMENTO, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.BI, MiretecIdent.dbo.I_IdentAluno.NFiscal, MiretecIdent.dbo.I_IdentAluno.DATA_BI, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.RESIDENCIA, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal,"
                strSQL += "MiretecIdent.dbo.I_IdentAluno.TELEFONE1, MiretecIdent.dbo.I_IdentAluno.TELEFONE2, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.TELEFONE3, MiretecIdent.dbo.I_IdentAluno.Telemovel, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.EMAIL, MiretecIdent.dbo.I_IdentAluno.N_BENEF, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.Id_Naturalidade, "
                strSQL += "T_Codigos_Postais.Localidade, "
                strSQL += "MiretecIdent.dbo.I_IdentAluno.ID_Nacionalidade, miretec.dbo.Escaloes_Alunos.EscalaoASE, "
                strSQL += "D_ParentescoMISI.Parentesco, D_EncarregadoEducacao.Nome, D_EncarregadoEducacao.Telefone, D_EncarregadoEducacao.Residencia, "
                strSQL += "T_Codigos_Postais_Enc.Localidade, D_EncarregadoEducacao.FK_CodigoPostal, "
                ' D_AnoLectivo.Activo and Escaloes_Alunos.Numero are grouped without being
                ' selected. Activo must be grouped because the HAVING filters on it.
                strSQL += "D_AnoLectivo.Activo, miretec.dbo.Escaloes_Alunos.Numero "

                ' The year filter here is D_AnoLectivo.Activo = 1 from the professional database,
                ' not the configServidor year used by the other sources. More than one active year
                ' row gives more than one row.
                strSQL += "HAVING D_AnoLectivo.Activo=1 AND MiretecIdent.dbo.I_IdentAluno.NumeroProcesso =" & Aluno_Ano_Turma_Regime.Numero & "; "


                objRS.CursorLocation = CursorLocationEnum.adUseClient
                ' Opened on the professional connection with the client cursor set just above, so
                ' RecordCount is reliable here too.
                objRS.Open(strSQL, objConn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                If objRS.RecordCount > 0 Then
                    ' In this branch the flag only becomes True here. A professional match then
                    ' suppresses the not-enrolled message.
                    blnAluno_Tem_Matricula = True
                    Do While Not objRS.EOF


                        ' No earlier source matched when this runs, so the reset only matters
                        ' between rows of this query.
                        xAno_Turma = Nothing
                        xTurma = Nothing
                        xEstab_Ensino = Nothing
                        xID_Estabelecimento = Nothing
                        xNumero = Nothing
                        xNome = Nothing
                        xNascimento = Nothing
                        xBI = Nothing
                        xNFiscal = Nothing
                        xBIvalidade = Nothing
                        xSexo = Nothing
                        xResidencia = Nothing
                        xCodigo_Postal = Nothing
                        xTelefone1 = Nothing
                        xTelefone2 = Nothing
                        xTelefone3 = Nothing
                        xTelemovel = Nothing
                        xEmail = Nothing
                        xRegime = Nothing
                        xID_Naturalidade = Nothing
                        xID_Nacionalidade = Nothing
                        xEncEdu = Nothing
                        xNomeEnc = Nothing
                        xTelefoneEnc = Nothing
                        xPai = Nothing
                        xMae = Nothing
                        xNFiscalPai = Nothing
                        xNFiscalMae = Nothing
                        xEscalao = Nothing
                        xId_Ausentar = Nothing
                        xId_AusentarAlmoco = Nothing
                        xId_AusentarUltimo = Nothing
                        xLocalidade = Nothing
                        xID_CP4 = Nothing
                        xLocalidadeEnc = Nothing
                        xResidenciaEnc = Nothing

                        ' C_DistribuicaoCurricular.Ano is shifted into the same range the ENSPROF
                        ' query gives. Example: 1 gives "10" and 3 gives "12". A null Ano makes
                        ' CInt raise, which ends in the Catch.
                        xAno_Turma = CStr(CInt(objRS("Ano").Value) + 9)
                        ' The class label is M_Turma.Designacao, aliased turma in the SELECT.
                        xTurma = objRS("Turma").Value.ToString()
                        ' The professional tables give no establishment, so the sede's ID_Escola
                        ' from the start is used.
                        xID_Estabelecimento = Id_Escola
                        ' Numero is NumeroProcesso, which the HAVING matched to the requested
                        ' number.
                        xNumero = objRS("Numero").Value
                        If (IsDate(objRS("Nascimento").Value)) Then
                            xNascimento = objRS("Nascimento").Value
                        End If
                        If (Not (IsDBNull(objRS("BI").Value))) Then
                            ' CLng converts the BI, and a non-numeric value raises and ends in the
                            ' Catch.
                            xBI = CLng(IIf(IsDBNull(objRS("BI").Value), 0, objRS("BI").Value))
                        End If
                        xNFiscal = objRS("NFiscal").Value.ToString()
                        xNome = objRS("Nome").Value.ToString()
                        xSexo = objRS("Sexo").Value.ToString()
                        ' Regime "P" for every row, the same as ENSPROF.
                        xRegime = "P"
                        ' This query selects no BI_Validade column, so Data_BI fills the validity.
                        If (IsDate(objRS("Data_BI").Value)) Then
                            xBIvalidade = objRS("Data_BI").Value
                        End If
                        xResidencia = objRS("Residencia").Value.ToString()
                        xTelefone1 = objRS("TELEFONE1").Value.ToString()
                        xTelefone2 = objRS("TELEFONE2").Value.ToString()
                        xTelefone3 = objRS("TELEFONE3").Value.ToString()

                        ' This source stores the postal-code ID from I_IdentAluno, not Codigo
                        ' followed by CP3, so the meaning of xCodigo_Postal differs from the other
                        ' sources.
                        If Not IsDBNull(objRS("ID_Codigo_Postal").Value) And objRS("ID_Codigo_Postal").Value.ToString() <> "0" Then
                            ' The ID is stored as is. Example: an ID_Codigo_Postal of 5321 gives
                            ' xCodigo_Postal 5321, not a Codigo-CP3 number.
                            xCodigo_Postal = objRS("ID_Codigo_Postal").Value
                            xLocalidade = objRS("Localidade").Value.ToString()

                        End If
                        xTelemovel = objRS("Telemovel").Value.ToString()
                        xEmail = objRS("EMAIL").Value.ToString()
                        If Not IsDBNull(objRS("ID_Naturalidade").Value) Then
                            xID_Naturalidade = objRS("ID_Naturalidade").Value
                        End If
                        If Not IsDBNull(objRS("ID_Nacionalidade").Value) Then
                            xID_Nacionalidade = objRS("ID_Nacionalidade").Value
                        End If
                        ' The Parentesco text, or an empty string when there is no guardian or no
                        ' matching parentesco row.
                        xEncEdu = objRS("EncEdu").Value.ToString()
                        xNomeEnc = objRS("NomeEnc").Value.ToString()

                        ' The guardian phone and address come straight from D_EncarregadoEducacao,
                        ' with no choice by relation.
                        xTelefoneEnc = objRS("TelefoneEnc").Value.ToString()
                        xResidenciaEnc = objRS("ResidenciaEnc").Value.ToString()

                        ' As with the pupil, the guardian's postal code here is the
                        ' FK_CodigoPostal ID. There is no EncEdu mapping, because EncEdu holds the
                        ' Parentesco text.
                        If Not IsDBNull(objRS("ID_Codigo_Postal_Enc").Value) And objRS("ID_Codigo_Postal_Enc").Value.ToString() <> "0" Then
                            ' Example: a FK_CodigoPostal of 812 gives xID_CP4 812, with
                            ' LocalidadeEnc from the matching postal-code row.
                            xID_CP4 = objRS("ID_Codigo_Postal_Enc").Value
                            xLocalidadeEnc = objRS("LocalidadeEnc").Value.ToString()
                        End If

                        xPai = objRS("PAI").Value.ToString()
                        xMae = objRS("MAE").Value.ToString()
                        xNFiscalPai = objRS("NFISCALPAI").Value.ToString()
                        xNFiscalMae = objRS("NFISCALMAE").Value.ToString()

                        xEstab_Ensino = "Não implementado ainda"

                        ' EscalaoASE comes from the filtered join, so a deleted escalão and a
                        ' missing one both give an empty string here.
                        xEscalao = objRS("EscalaoASE").Value.ToString()

                        objRS.MoveNext()

                    Loop
                End If
                ' The Recordset and then the connection are closed at the end of the branch, so
                ' the Finally finds the connection already closed.
                objRS.Close()

                objConn.Close()

            End If

            'Transferencia da informação do aluno para a class
            Dim clP_ObjAluno As New subclAluno(xAno_Turma, xTurma, xID_Estabelecimento, xEstab_Ensino, xNumero, xNome, xNascimento, xBI, xNFiscal, xBIvalidade, xResidencia, xCodigo_Postal, _
                                             xLocalidade, xTelefone1, xTelefone2, xTelefone3, xTelemovel, xEmail, xSexo, xRegime, xID_Naturalidade, xID_Nacionalidade, xEncEdu, xNomeEnc, _
                                             xTelefoneEnc, xPai, xMae, xNFiscalPai, xNFiscalMae, xEscalao, xId_Ausentar, xId_AusentarAlmoco, xId_AusentarUltimo, xID_CP4, xResidenciaEnc, xLocalidadeEnc)

            ' ObjAluno is set even when nothing was found. Its fields then hold the defaults from
            ' the declarations, not Nothing.
            ObjAluno = clP_ObjAluno
            ' Reset to empty so that a found pupil reports no message. The next If replaces it
            ' when no source matched.
            xMensagem = ""
            ' The class fields read at the start are copied into ObjEscola only on this path. On
            ' the licence and error paths the caller gets an empty ObjEscola, or one filled only
            ' as far as the Try reached.
            ObjEscola.Codigo_Escola = codigo_escola
            ObjEscola.Nome_escola = nome_escola
            ObjEscola.Mail_Escola = mail_escola

            ' caso o aluno não tenha matricula
            If Not blnAluno_Tem_Matricula Then
                ' Only this message tells the caller the pupil was not found, because the returned
                ' pupil object is never Nothing here.
                xMensagem = "O Aluno não se encontra a frequentar no presente Ano Lectivo!"
            End If
            ' The result bundles the message, the school and the pupil built above.
            Dim m_ObjAluno As New clAluno(xMensagem, ObjEscola, ObjAluno)
            ' Assigning to the function name sets the return value, and the Finally still runs
            ' before the call returns.
            IdentAluno = m_ObjAluno

        Catch ex As Exception
            ' The logged and returned text holds the exception message and its stack trace.
            ' ObjAluno is still Nothing at this point unless the error came after it was set.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            ' The same text is both logged through Gera_Xml2 and returned to the caller.
            xMensagem = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace
            Dim m_ObjAluno As New clAluno(xMensagem, ObjEscola, ObjAluno)
            IdentAluno = m_ObjAluno
        Finally
            ' The state test matters because calling Close on a Connection that is not open
            ' raises. By this point the connection may be open, already closed, or never opened.
            If objConn.State = ObjectStateEnum.adStateOpen Then objConn.Close()
        End Try
    End Function

End Class
