Partial Public Class trunca042007

#Region "Exportacao"


    ''' <summary>
    ''' Returns the enrolled students of the current school year for regime R, V, N or P, optionally
    ''' narrowed to a year (ano) and class (turma). The result is a clAlunos that also carries the
    ''' school's code, name and email and a message. Any other regime value runs no student query
    ''' and returns an empty list with the no-students message. Errors are passed to Gera_Xml2 with
    ''' caminho and returned in the message instead of being thrown, and Progresso is updated as
    ''' rows are read.
    ''' </summary>
    Public Function ListaAlunos_2_3_S_P_N(ByVal ano As String, ByVal turma As String, ByVal regime As String, ByVal caminho As String) As clAlunos
        ' Holds the main server name returned by VerificaServidor(caminho). It becomes the Data
        ' Source of strConn, and it is compared with the professional server name to decide
        ' whether the linked-server batch runs before any query.
        Dim SQLServidor_Ver As String
        ' Holds the professional server name returned by VerificaServidorProfissional(caminho).
        ' Besides choosing which P block runs, it is the Data Source of strConn_Prof and the name
        ' given to the linked server created on the main server.
        Dim SQLServidorProfissional_Ver As String

        ' Process number of the current row, filled in every loop by CLng from the Numero column.
        ' The per-row reset to Nothing sets it to 0. A Numero that CLng cannot convert raises and
        ' ends the export in the Catch block.
        Dim NumeroProcesso As Long
        Dim NomeAluno As String
        Dim Nascimento As Date
        Dim Sexo As String
        ' Every loop assigns the same fixed text to this value. No row ever supplies an internal
        ' process code to subclAluno.
        Dim Cod_Prc_Interno As String
        ' In VB.NET both names in this Dim get the As String type. They receive the PAI and MAE
        ' columns through ToString, so a Null parent name arrives as "" and not as Nothing.
        Dim pai, mae As String
        Dim NifEncEdu As String
        Dim Turma_Ano As String
        ' One-letter tag for the list a student came from. The first R/V query sets R or V from
        ' TipoCurso, and the c1_ and pre-school queries always set R. The night block and the
        ' local professional block both set N, and only the separate-server block sets P.
        Dim Regime_Ensino As String
        ' Identity number stored as a Long. Text in the BI column that is not a whole number
        ' within Long range makes CLng raise and ends the export. A Null BI leaves the 0 set by
        ' the per-row reset.
        Dim BI As Long
        Dim NFiscal As String
        Dim NFiscalPAI As String
        Dim NFiscalMAE As String
        Dim BI_Validade As Date
        Dim Morada As String
        ' In the local blocks this is the text of Codigo followed by CP3, turned into a number, so
        ' leading zeros are lost: Codigo "0123" with CP3 "456" gives "0123456", which becomes
        ' 123456. In the separate-server block it holds the postal-code key instead.
        Dim Morada_Codigo_Postal As Long
        Dim Morada_Localidade As String
        Dim Telefone1 As String
        Dim Telefone2 As String
        Dim Telefone3 As String
        Dim Telemovel As String
        Dim Email As String
        ' The Naturalidade and Nacionalidade IDs are read only when their column is not Null. A
        ' Null column leaves the 0 that the per-row reset puts into these Long values.
        Dim ID_Naturalidade As Long
        Dim ID_Nacionalidade As Long
        Dim EncEdu As String
        Dim NomeEnc As String
        Dim TelefoneEnc As String
        Dim LocalidadeEnc As String
        ' Establishment code of the current row. The R/V, c1_ and pre-school queries read it
        ' through their ID_Estabelecimento alias. The night and both professional blocks copy
        ' Est_Ensino_Sede, because their queries carry no establishment.
        Dim Est_Ensino As Long
        ' Filled once during setup from the establishment with Sede=1, before any regime block
        ' runs. It is then copied unchanged into every night and professional student.
        Dim Est_Ensino_Sede As Long
        ' The three absence flags start False here and are reset to False before each row. Only
        ' the current-matriculas query reads them from the database.
        Dim id_ausentar As Boolean
        Dim id_ausentaralmoco As Boolean
        Dim id_ausentarultimo As Boolean
        Dim MoradaEnc As String
        Dim AnoAluno As String
        Dim TurmaAluno As String
        ' Nothing and "" are different results here. A student whose Escaloes_Alunos row is marked
        ' Apagado keeps Nothing. A student with no Escaloes_Alunos row for the year gets "", the
        ' ToString of the Null EscalaoASE column.
        Dim EscalaoAsE As String
        ' Guardian's postal code. In the local blocks it is built from the same Codigo and CP3
        ' digits as the student's, or from CP_Enc and CP3_Enc, so the same leading-zero loss
        ' applies. In the separate-server block it is the FK_CodigoPostal key.
        Dim CodigoPostalEncEdu As Long

        ' One list collects the students of every query that runs, in the order the queries run.
        ' Each query's rows are appended after those of the query before it, and the list is never
        ' sorted as a whole.
        Dim ListaAlunos As List(Of subclAluno)
        ' This one variable holds each SQL statement in turn and, at the end, the message passed
        ' to clAlunos. It is set to "" before the result is built, so a successful run with
        ' students returns an empty message.
        Dim ResultadoString As String
        ' Receives the school's code, name and email only at the end of the Try, after every
        ' regime block has finished.
        Dim Escola As clEscola


        ' Row counter for Progresso. The three R/V queries and the separate-server query set it
        ' back to 0 before their loops, so the percentage restarts for each of them.
        Dim Number As Integer

        ' One connection and one recordset serve every query of the call. Each regime block opens
        ' DataBase and closes both objects before the next block starts. The Finally block only
        ' checks DataBase, closing it when a failure left it open.
        Dim DataBase As ADODB.Connection
        Dim Tabela As ADODB.Recordset

        ' Position of " - " in Ano_Turma as returned by InStr, kept in a Short. Left and Mid use
        ' it to split the year from the class in the first two R/V loops.
        Dim pos1 As Short

        ' The T-SQL batch that recreates the linked server on the main connection. It is built and
        ' run only when the two server names differ and the professional one is not empty.
        Dim linkedserver As String


        ' Both ADO objects are created before the Try, so the Finally block can always read
        ' DataBase.State, even when the first Open fails.
        DataBase = New ADODB.Connection
        Tabela = New ADODB.Recordset

        ' Number starts at 0 here. The night block and the local professional block do not reset
        ' it, so their first percentage counts from this value.
        Number = 0

        ' These starting values give each local a defined value before the Try. Every loop repeats
        ' the same reset before reading a row, so only the first use depends on them.
        Turma_Ano = Nothing
        TurmaAluno = Nothing
        Cod_Prc_Interno = Nothing
        NomeAluno = Nothing
        NFiscal = Nothing
        Morada = Nothing
        Telefone1 = Nothing
        Telefone2 = Nothing
        Telefone3 = Nothing
        Telemovel = Nothing
        Email = Nothing
        Sexo = Nothing
        Regime_Ensino = Nothing
        EncEdu = Nothing
        NomeEnc = Nothing
        TelefoneEnc = Nothing
        pai = Nothing
        mae = Nothing
        NFiscalPAI = Nothing
        NFiscalMAE = Nothing
        EscalaoAsE = Nothing
        AnoAluno = Nothing
        NifEncEdu = Nothing
        id_ausentar = False
        id_ausentaralmoco = False
        id_ausentarultimo = False
        LocalidadeEnc = Nothing
        MoradaEnc = Nothing
        ' The list exists before any database work, so the Catch block can hand back whatever
        ' students were appended before an error.
        ListaAlunos = New List(Of subclAluno)
        ' Escola is created with empty values before the Try, so the Catch block always has an
        ' object to return.
        Escola = New clEscola("", "", "")

        ' An empty professional server name means professional students are read from the main
        ' database through the Nocturno tables. Any other value sends the P regime to a separate
        ' connection on that server.
        SQLServidor_Ver = VerificaServidor(caminho)
        ' Both server names are read from caminho before the connection strings are built, because
        ' each string ends with its server as the Data Source.
        SQLServidorProfissional_Ver = VerificaServidorProfissional(caminho)

        ' The server lookups and the credential reads for both strings run before the Try. An
        ' exception raised here reaches the caller directly instead of being turned into a
        ' returned message.
        Dim strConn As String
        ' Both connection strings use the same login; only Initial Catalog and Data Source differ.
        strConn = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        ' VerificaCredencial is called again for every piece of the login that a string needs. The
        ' user and password are looked up once for each use rather than once for the whole call.
        strConn = strConn + "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        ' The server name is appended as it is. Whatever VerificaServidor returns becomes the
        ' whole Data Source value, and nothing follows it in the string.
        strConn = strConn + "Initial Catalog=Miretec;Data Source=" + SQLServidor_Ver
        Dim strConn_Prof As String
        strConn_Prof = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        strConn_Prof = strConn_Prof + "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        strConn_Prof = strConn_Prof + "Initial Catalog=MiretecProfissional;Data Source=" + SQLServidorProfissional_Ver
        ' AnoLectivo is a Short, so the configServidor value must fit a 16-bit integer. CStr
        ' writes it into every filter as a plain number, and the CASE expressions of the local
        ' professional query use it the same way.
        Dim AnoLectivo As Short

        ' Everything from the first Open to the building of the result runs inside this Try. Any
        ' database, conversion or parsing error is returned to the caller as a message rather than
        ' thrown.
        Try

            ' A failed Open here reaches the Catch block with an empty list and an Escola that
            ' still holds its empty values.
            DataBase.Open(strConn)

            ' This runs on the main server before any query, when the professional server is
            ' separate and named. An existing linked server of that name is dropped with its
            ' logins, added again, and the local login is mapped to the remote login of the same
            ' name. server_id 0 is the local server itself, so that entry is never dropped.
            ' Single quotes in the name are doubled to keep it inside the T-SQL literals.
            If (SQLServidor_Ver <> SQLServidorProfissional_Ver) And (SQLServidorProfissional_Ver <> "") Then

                ' Take a professional server called PROF. The batch looks in sys.servers for a
                ' non-local entry named PROF and drops it with its logins if one exists. It then
                ' adds PROF as a linked server and creates the login mapping. The batch runs again
                ' on every call that reaches this branch.
                linkedserver = "IF EXISTS (SELECT name FROM sys.servers " & _
                "WHERE (server_id != 0) AND [name] ='" & Replace(SQLServidorProfissional_Ver, "'", "''") & "') "
                linkedserver = linkedserver + "   BEGIN "
                linkedserver = linkedserver + "   EXEC sp_dropserver '" & Replace(SQLServidorProfissional_Ver, "'", "''") & "', 'droplogins' "
                linkedserver = linkedserver + "   END "
                linkedserver = linkedserver + "EXEC sp_addlinkedserver '" & Replace(SQLServidorProfissional_Ver, "'", "''") & "'"
                ' The second argument 'false' means the local login does not connect with its own
                ' credentials. The remote connection uses the user and password given after it,
                ' which are the same values the connection strings use.
                linkedserver = linkedserver + "EXEC sp_addlinkedsrvlogin  '" & Replace(SQLServidorProfissional_Ver, "'", "''") & "', 'false', '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "',  '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "', '" & Replace(VerificaCredencial(caminho, "Password", ""), "'", "''") & "'"
                ' Locking on the Type object of trunca042007 makes every instance in the process
                ' wait for the others. Two exports therefore cannot interleave their drop and add
                ' steps on the same linked server. The lock does not reach other processes.
                SyncLock GetType(trunca042007)
                    ' The whole batch, with its IF, drop, add and login mapping, is sent as one
                    ' command text on the main connection. An error from any part of it ends the
                    ' export in the Catch block before AnoLectivo is read.
                    DataBase.Execute(linkedserver)
                End SyncLock
            End If

            ' AnoLectivo is taken from the first row of configServidor and inserted as a number
            ' into the filters below. With no row, the field read fails at EOF and the export ends
            ' in the Catch block.
            Tabela.Open("select * from configServidor;", DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            ' The field value is converted implicitly to Short. A Null anolectivo cannot be
            ' converted, so it ends the export in the Catch block just as a missing row does.
            AnoLectivo = Tabela.Fields("anolectivo").Value

            ' Each Close is needed because the same Tabela object is opened again on the next line
            ' that uses it.
            Tabela.Close()

            ' Only the first row returned is read. When several establishments have Sede=1, the
            ' one the server returns first supplies Est_Ensino_Sede.
            Tabela.Open("select * from Estabelecimentos where Sede=1;", DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            ' Only a Null ID_Escola falls back to 0. If no establishment has Sede=1, the field
            ' read fails at EOF and the export ends in the Catch block.
            If Not IsDBNull(Tabela.Fields("ID_Escola").Value) Then

                ' ID_Escola is converted implicitly to Long. A value outside Long range or not
                ' numeric raises and ends the export.
                Est_Ensino_Sede = Tabela.Fields("ID_Escola").Value

            Else

                Est_Ensino_Sede = 0

            End If

            Tabela.Close()

            ' Only the first row of Escola is used. The code, name, email and type read from it
            ' are kept for the result and for the Tipo lookup that follows.
            Tabela.Open("select * from Escola;", DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
            ' codigo_escola, nome_escola, mail_escola and tipo_escola are not locals of this
            ' method, so their values outlive the call. Only the first row of Escola is read.
            codigo_escola = Tabela.Fields("codigonovo").Value
            ' ToString turns a Null school name into "" rather than raising, so the name built
            ' later is then just the designation followed by a space.
            nome_escola = Tabela.Fields("escola").Value.ToString


            ' A Null email becomes "", so Mail_Escola is never DBNull.
            If Tabela.Fields("email").Value Is DBNull.Value Then

                mail_escola = ""

            Else
                mail_escola = Tabela.Fields("email").Value
            End If

            ' tipo_escola is needed straight away: the next query uses it to find the designation
            ' placed in front of the school name.
            tipo_escola = Tabela.Fields("ID_Tipo").Value

            Tabela.Close()

            ' tipo_escola is inserted as a number. The designation of that type is then put in
            ' front of the school name: designação "X" and escola "Y" give "X Y".
            Tabela.Open("select * from Tipo where id_tipo= " & CStr(tipo_escola) & ";", DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            ' The column name is written with a cedilla and without an accent on the final vowel,
            ' so it must match the Tipo table exactly. With no Tipo row for that id, the field
            ' read fails at EOF and the export ends in the Catch block.
            nome_escola = Tabela.Fields("designaçao").Value.ToString + " " + nome_escola

            ' After this Close only the connection is still open, and the line that follows closes
            ' it before any regime block runs.
            Tabela.Close()

            ' The connection is closed after the setup reads; each regime block opens it again for
            ' its own queries.
            DataBase.Close()

            ' For R and V, three queries run in turn and their students are appended to the same
            ' list. The first reads current matriculas with the TipoCurso filter, the second the
            ' c1_ tables, and the third the c1_Pre_ groups.
            If regime = "R" Or regime = "V" Then

                ' The R/V block opens the main connection again and keeps it open through all
                ' three of its queries. It closes it only after the pre-school query.
                DataBase.Open(strConn)

                ' Ano_Turma is built with T-SQL STR(), which right-justifies the number in a
                ' 10-character field. Ano 10 with Turma A gives "        10 - A", with eight
                ' leading spaces. The parsing in the loop depends on this exact " - " separator.
                ' Max wraps an expression that is also in the GROUP BY, so it returns that group's
                ' single value, and the ORDER BY uses the same Max expression.
                ResultadoString = "SELECT Max(str([Ano]) + ' - ' + [Turma]) AS Ano_Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, "
                ResultadoString = ResultadoString + "Ident.RESIDENCIA, Matric_Ident.AnoLectivo, Matric_Ident.ID_Turma, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
                ' The loop reads the establishment through the ID_Estabelecimento alias. Renaming
                ' the alias here means changing every loop that reads that field name.
                ResultadoString = ResultadoString + "Ident.Hora_Alt, Turmas.Ano, Turmas.Turma, Estabelecimentos.ID_Escola AS ID_Estabelecimento,Arquivo.Descr AS Arquivo, Ident.TELEFONE1, Ident.TELEFONE2, "
                ResultadoString = ResultadoString + "Ident.TELEFONE3, Ident.ID_Codigo_Postal,Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, "
                ResultadoString = ResultadoString + "Ident.ID_Nacionalidade, Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "Matric_Ident.EncEdu, Matric_Ident.NomeEnc, Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "Matric_Ident.Codigo_Nivel_EE, Matric_Ident.Codigo_Socio_EE, "
                ' CP_Enc, CP3_Enc, LocalidadeEnc and ID_Codigo_Postal_Enc are aliases of the
                ' guardian postal lookup. The Case Else branch of the EncEdu Select reads those
                ' exact names.
                ResultadoString = ResultadoString + "Matric_Ident.ID_Nacionalidade_EE, Matric_Ident.ID_SituacaoEmp_EE, Matric_Ident.ResidenciaEnc, Matric_Ident.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Matric_Ident.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "Matric_Ident.ID_Naturalidade_EE, Matric_Ident.TemComputador, Matric_Ident.TemInternet, "
                ' The three Ausentar columns are read by name in the loop. ADO field lookup
                ' ignores letter case, so Id_Ausentar here is found by Fields("ID_Ausentar").
                ResultadoString = ResultadoString + "Matric_Ident.ID_Situacao, Matric_Ident.Acumulativa, Matric_Ident.NIF_EE, Escaloes_Alunos.EscalaoASE, Matric_Ident.Id_Ausentar, Matric_Ident.Id_AusentarAlmoco, Matric_Ident.Id_AusentarUltimo, "
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula, Escaloes_Alunos.Apagado, Cursos.TipoCurso "
                ' Servico_Social is RIGHT JOINed, and Arquivo, Escaloes_Alunos, both postal-code
                ' lookups and Cursos are LEFT JOINed, so missing any of them does not drop a
                ' student. The Turmas and Estabelecimentos INNER JOINs do drop a matricula with no
                ' class or establishment. Escaloes_Alunos is matched on both Numero and
                ' AnoLectivo, so the escalão belongs to the same school year. Two aliases of
                ' T_Codigos_Postais from Miretec_Apendice give the student's and the guardian's
                ' postal codes.
                ResultadoString = ResultadoString + "FROM Servico_Social RIGHT JOIN (((Ident INNER JOIN Matric_Ident ON Ident.NUMERO = Matric_Ident.Numero) "
                ResultadoString = ResultadoString + "INNER JOIN Turmas ON Matric_Ident.ID_Turma = Turmas.ID_Turma INNER JOIN Estabelecimentos ON Turmas.ID_Estabelecimento = Estabelecimentos.ID_Estabelecimento) LEFT JOIN Arquivo ON Ident.ID_Arquivo = "
                ResultadoString = ResultadoString + "Arquivo.ID_Arquivo) ON Servico_Social.ID_SISTEMA_SOCIAL = Ident.ID_Servico_Social "
                ResultadoString = ResultadoString + "LEFT JOIN Escaloes_Alunos ON Matric_Ident.Numero = Escaloes_Alunos.Numero AND Matric_Ident.AnoLectivo=Escaloes_Alunos.AnoLectivo "
                ' The three-part name reads the postal table from a second database on the same
                ' server. The login given to strConn must be able to read that database as well.
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= Matric_Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Cursos ON Cursos.Id_Curso_T=Matric_Ident.id_Curso "
                ' Every non-aggregated column in the SELECT list must also appear in this GROUP
                ' BY, or SQL Server rejects the query. A column added to the SELECT has to be
                ' added here as well. Grouping by every selected column also folds together rows
                ' that the joins duplicate exactly.
                ResultadoString = ResultadoString + "GROUP BY str([Ano]) + ' - ' + [Turma], Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, "
                ' This list holds the same columns as the SELECT in a different order. The order
                ' of GROUP BY columns does not change which rows are grouped together.
                ResultadoString = ResultadoString + "Ident.RESIDENCIA, Matric_Ident.AnoLectivo, Matric_Ident.ID_Turma, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
                ResultadoString = ResultadoString + "Ident.Hora_Alt, Turmas.Ano, Turmas.Turma, Estabelecimentos.ID_Escola, Matric_Ident.ID_Situacao, Arquivo.Descr, Ident.TELEFONE1, "
                ResultadoString = ResultadoString + "Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, "
                ResultadoString = ResultadoString + "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "Matric_Ident.EncEdu, Matric_Ident.NomeEnc, Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "Matric_Ident.Codigo_Nivel_EE, Matric_Ident.Codigo_Socio_EE, "
                ResultadoString = ResultadoString + "Matric_Ident.ID_Nacionalidade_EE, Matric_Ident.ID_SituacaoEmp_EE, Matric_Ident.ResidenciaEnc, Matric_Ident.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, Matric_Ident.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "Matric_Ident.ID_Naturalidade_EE, Matric_Ident.TemComputador, Matric_Ident.TemInternet, "
                ResultadoString = ResultadoString + "Matric_Ident.ID_Situacao, Matric_Ident.Acumulativa, Matric_Ident.NIF_EE, Escaloes_Alunos.EscalaoASE, Matric_Ident.Id_Ausentar, Matric_Ident.Id_AusentarAlmoco, Matric_Ident.Id_AusentarUltimo, "
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula, Escaloes_Alunos.Apagado, Cursos.TipoCurso "

                ' An ano of "" or "0" means every year, and turma is then ignored. A turma is
                ' applied only together with a non-empty ano. Single quotes in the inputs are
                ' doubled so they stay inside the SQL string literal.
                If ano = "" Or ano = "0" Then

                    ' HAVING here tests only grouped columns, so it filters as a WHERE would. Only
                    ' rows of the current AnoLectivo with Acumulativa = 0 are kept; the c1_ and
                    ' Nocturno queries have no Acumulativa test.
                    ResultadoString = ResultadoString & "Having (((Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & ") And ((Matric_Ident.Acumulativa)=0)) "

                ElseIf turma = "" Then

                    ' With ano "10" and turma "" this adds "... And ((Matric_Ident.Acumulativa)=0)
                    ' AND Turmas.Ano = '10') ", so ano always goes out as a quoted literal.
                    ResultadoString = ResultadoString & "Having (((Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & ") And ((Matric_Ident.Acumulativa)=0) AND Turmas.Ano = '" & Replace(ano, "'", "''") & "') "

                Else
                    ' With ano "10" and turma "B" the filter ends "AND Turmas.Ano = '10' AND
                    ' Turmas.Turma ='B') ". Both values are quoted after their single quotes are
                    ' doubled.
                    ResultadoString = ResultadoString & "Having (((Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & ") And ((Matric_Ident.Acumulativa)=0) AND Turmas.Ano = '" & Replace(ano, "'", "''") & "' AND Turmas.Turma ='" & Replace(turma, "'", "''") & "') "

                End If

                ' The block is entered only for R or V, so this Else branch always builds the V
                ' list.
                If regime = "R" Then

                    ' NOT IN yields unknown, not true, when TipoCurso is Null. The explicit "is
                    ' Null" is what keeps students with no course, or no matching Cursos row, in
                    ' the R list.
                    ResultadoString = ResultadoString & "AND (Cursos.TipoCurso Not In ('VOC', 'VOCS') or Cursos.TipoCurso is Null) "

                Else

                    ' For V only VOC and VOCS courses pass; the "is not Null" is already implied
                    ' by the IN test.
                    ResultadoString = ResultadoString + "AND (Cursos.TipoCurso In ('VOC', 'VOCS') and Cursos.TipoCurso is not Null) "

                End If

                ' Students come grouped by year and class, then by name. Because STR pads years to
                ' 10 characters, "         9 - A" sorts before "        10 - A", since a space
                ' sorts before a digit. Each query is ordered on its own, and the rows of each
                ' later query are appended after those of the previous one.
                ResultadoString = ResultadoString + "ORDER BY Max(str([Ano]) + ' - ' + [Turma]),Ident.NOME;"

                ' A client-side cursor makes RecordCount return the real number of rows. Both the
                ' If below and the progress percentage rely on it; a server-side forward cursor
                ' can report -1. CursorLocation stays adUseClient on Tabela for every later Open.
                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The keyset and optimistic-lock arguments would allow updates, but the loop only
                ' reads fields and moves forward.
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                ' Reset before this query's loop so its percentage starts from zero.
                Number = 0

                ' An empty result skips the loop, and Progresso keeps whatever value it had
                ' before.
                If Tabela.RecordCount > 0 Then

                    ' EOF becomes true once MoveNext passes the last row, so each row is read
                    ' exactly once.
                    While Not Tabela.EOF

                        ' Every per-student value is reset before its row is read, because several
                        ' are assigned only when their column is not Null or holds a valid date.
                        ' Without the reset, a student with a Null field would inherit the
                        ' previous student's value.
                        Turma_Ano = Nothing
                        TurmaAluno = Nothing
                        ' Est_Ensino is a Long, so Nothing sets it to 0. It stays 0 when
                        ' ID_Estabelecimento is Null.
                        Est_Ensino = Nothing
                        Cod_Prc_Interno = Nothing
                        NumeroProcesso = Nothing
                        NomeAluno = Nothing
                        Nascimento = Nothing
                        BI = Nothing
                        NFiscal = Nothing
                        BI_Validade = Nothing
                        Morada = Nothing
                        Telefone1 = Nothing
                        Telefone2 = Nothing
                        Telefone3 = Nothing
                        Telemovel = Nothing
                        Email = Nothing
                        Sexo = Nothing
                        Regime_Ensino = Nothing
                        ID_Naturalidade = Nothing
                        ID_Nacionalidade = Nothing
                        Morada_Codigo_Postal = Nothing
                        Morada_Localidade = Nothing
                        EncEdu = Nothing
                        NomeEnc = Nothing
                        TelefoneEnc = Nothing
                        NifEncEdu = Nothing
                        AnoAluno = Nothing
                        pai = Nothing
                        mae = Nothing
                        NFiscalPAI = Nothing
                        NFiscalMAE = Nothing
                        EscalaoAsE = Nothing
                        id_ausentar = False
                        id_ausentaralmoco = False
                        id_ausentarultimo = False
                        CodigoPostalEncEdu = Nothing
                        LocalidadeEnc = Nothing
                        MoradaEnc = Nothing


                        ' InStr is 1-based and finds the first " - ". For "        10 - A" it
                        ' returns 11, so Left takes 10 characters and Turma_Ano keeps the leading
                        ' spaces ("        10"). Mid from position 14 gives "A". If " - " is
                        ' absent, InStr returns 0 and Left is called with -1, which raises and
                        ' ends the whole export in the Catch block.
                        pos1 = InStr(Tabela.Fields("Ano_Turma").Value, " - ")

                        Turma_Ano = Microsoft.VisualBasic.Left((CType(Tabela.Fields("Ano_Turma").Value, String)), (pos1 - 1))

                        ' When Turma is an empty string the text ends in " - " and Mid starts past
                        ' its end. "        10 - " has 13 characters and pos1 is 11, so Mid from
                        ' 14 returns "" and TurmaAluno is empty.
                        TurmaAluno = Mid(CType(Tabela.Fields("Ano_Turma").Value, String), pos1 + 3)

                        ' ID_Estabelecimento here is Estabelecimentos.ID_Escola, renamed in the
                        ' SELECT. CLng converts it only when it is not Null.
                        If Not IsDBNull(Tabela.Fields("ID_Estabelecimento").Value) Then Est_Ensino = CLng(Tabela.Fields("ID_Estabelecimento").Value)

                        ' Numero comes from the Ident side of the INNER JOIN with Matric_Ident, on
                        ' the column that joins the two tables.
                        NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                        ' When Nascimento is Null or not a date, the value stays at the Date
                        ' default (Date.MinValue) set by the reset.
                        If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)


                        ' A Null BI leaves 0. A value that CLng cannot convert raises and ends the
                        ' export in the Catch block.
                        If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(IIf(IsDBNull(Tabela.Fields("BI").Value), 0, Tabela.Fields("BI").Value))

                        ' A Null NFiscal becomes "" through ToString. The fiscal number stays
                        ' text, unlike BI, which is converted to a number.
                        NFiscal = Tabela.Fields("NFiscal").Value.ToString

                        ' Name and sex are kept as text, and a Null in either becomes "".
                        NomeAluno = Tabela.Fields("Nome").Value.ToString

                        Sexo = Tabela.Fields("Sexo").Value.ToString

                        ' DBNull.ToString gives "", so a student with no course or a Null
                        ' TipoCurso is tagged R. Only VOC and VOCS give V, matching the TipoCurso
                        ' filter of the query.
                        If Tabela.Fields("TipoCurso").Value.ToString = "VOC" Or Tabela.Fields("TipoCurso").Value.ToString = "VOCS" Then

                            Regime_Ensino = "V"

                        Else

                            Regime_Ensino = "R"

                        End If

                        ' The identity card's expiry follows the same rule as Nascimento. A Null
                        ' or non-date value leaves the Date default from the reset.
                        If IsDate(Tabela.Fields("BI_Validade").Value) Then BI_Validade = CDate(Tabela.Fields("BI_Validade").Value)

                        ' The student's address and three phones are copied as text, with "" for
                        ' any Null column.
                        Morada = Tabela.Fields("Residencia").Value.ToString
                        Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                        Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                        Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                        ' The postal code is the text of Codigo followed by CP3, converted to a
                        ' Long. Codigo "1234" and CP3 "567" give 1234567, and a CP3 of "045" gives
                        ' 1234045. Both parts must contain digits only, or CLng raises. When both
                        ' parts are empty or ID_Codigo_Postal is "0", Morada_Codigo_Postal and
                        ' Morada_Localidade keep their reset values.
                        If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                            If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                Morada_Codigo_Postal = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                            End If
                        End If

                        ' Telemovel is read here for the student. The Case "A" branch below reads
                        ' the same column as the guardian's phone.
                        Telemovel = Tabela.Fields("Telemovel").Value.ToString
                        Email = Tabela.Fields("EMAIL").Value.ToString

                        If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                        If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                        ' EncEdu is kept as read for subclAluno, and the same text decides the
                        ' Select that follows.
                        EncEdu = Tabela.Fields("EncEdu").Value.ToString
                        ' NomeEnc always comes from the enrolment row, whatever EncEdu holds.
                        NomeEnc = Tabela.Fields("NomeEnc").Value.ToString

                        ' EncEdu decides where the guardian's contact data comes from. For M, P
                        ' and A, the address, postal code and locality are the student's own
                        ' (Residencia, Codigo, CP3, Localidade). The phone is then Telemovel_Mae,
                        ' Telemovel_Pai or the student's Telemovel respectively. Any other value,
                        ' including empty, uses the guardian fields from the enrolment row
                        ' (TelefoneEnc, ResidenciaEnc, CP_Enc, CP3_Enc, LocalidadeEnc). The same
                        ' Select is repeated in five result loops and the copies must be kept in
                        ' step.
                        Select Case Tabela.Fields("EncEdu").Value.ToString

                            ' M takes the mother's mobile. Address, postal code and locality are
                            ' the student's own.
                            Case "M"

                                ' Telemovel_Mae is read from Ident. When it is empty, the line
                                ' after the Select replaces it with the enrolment row's
                                ' TelefoneEnc.
                                TelefoneEnc = Tabela.Fields("Telemovel_Mae").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                ' The outer test needs Codigo and CP3 to hold some text between
                                ' them. When both are Null, the guardian postal code stays at the
                                ' 0 from the reset.
                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    ' This test is true for any non-empty ID. So, unlike the
                                    ' student's own postal code, a row with ID_Codigo_Postal "0"
                                    ' still fills CodigoPostalEncEdu when Codigo and CP3 have
                                    ' text. LocalidadeEnc is set outside the test, so it is filled
                                    ' even when no postal code is.
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                ' LocalidadeEnc copies the student's locality in the M, P and A
                                ' branches.
                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            Case "P"

                                ' P takes the father's mobile from Ident. Address, postal code and
                                ' locality come from the same student columns as in the M branch.
                                TelefoneEnc = Tabela.Fields("Telemovel_Pai").Value.ToString


                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString
                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString


                            ' A takes the student's own mobile as the guardian phone, together
                            ' with the student's address data.
                            Case "A"

                                TelefoneEnc = Tabela.Fields("Telemovel").Value.ToString


                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            ' Any EncEdu other than exactly M, P or A, including an empty one,
                            ' takes every guardian value from the enrolment row's own columns.
                            Case Else

                                TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString
                                MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString
                                ' This test reads CP_Enc and CP3_Enc from the LEFT JOIN on
                                ' Matric_Ident.ID_Codigo_Postal. A missing lookup row leaves both
                                ' "" and skips the conversion.
                                If Not String.IsNullOrEmpty(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString)
                                    End If
                                End If

                                ' LocalidadeEnc is the alias of the guardian lookup's Localidade.
                                ' It is filled even when no guardian postal code is.
                                LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString


                        End Select


                        ' Matric_Ident.TelefoneEnc stands in only when the Select found no phone.
                        If TelefoneEnc = "" Then TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString

                        ' Parent names and fiscal numbers always come from Ident, whatever EncEdu
                        ' selects for the guardian.
                        pai = Tabela.Fields("PAI").Value.ToString
                        mae = Tabela.Fields("MAE").Value.ToString
                        NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                        NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                        Cod_Prc_Interno = "Não implementado ainda"

                        ' Apagado is empty when Escaloes_Alunos has no row for this student and
                        ' year, or the column is Null. In that case EscalaoASE is taken as it is,
                        ' which is "" when there is no row. When Apagado is true, EscalaoAsE stays
                        ' Nothing.
                        If String.IsNullOrEmpty(Tabela.Fields("Apagado").Value.ToString) Then

                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        ElseIf Not CBool(Tabela.Fields("Apagado").Value) Then

                            ' CBool turns the Apagado value into a Boolean. Only a false value
                            ' lets the escalão through, and a true one leaves EscalaoAsE as
                            ' Nothing.
                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        End If

                        ' Only Null and a value whose text is "0" give False; any other value
                        ' gives True. These three flags are read only in this query; every other
                        ' block passes them as False.
                        If IsDBNull(Tabela.Fields("ID_Ausentar").Value) Then

                            id_ausentar = False

                        ElseIf Tabela.Fields("ID_Ausentar").Value.ToString = "0" Then

                            id_ausentar = False

                        Else

                            id_ausentar = True

                        End If


                        ' ID_AusentarAlmoco goes through the same three cases as ID_Ausentar: Null
                        ' gives False, "0" gives False, and anything else gives True.
                        If IsDBNull(Tabela.Fields("ID_AusentarAlmoco").Value) Then

                            id_ausentaralmoco = False

                        ElseIf Tabela.Fields("ID_AusentarAlmoco").Value.ToString = "0" Then

                            id_ausentaralmoco = False

                        Else

                            id_ausentaralmoco = True

                        End If

                        ' ID_AusentarUltimo follows the same three cases, with Null and "0" as the
                        ' only values that give False.
                        If IsDBNull(Tabela.Fields("ID_AusentarUltimo").Value) Then

                            id_ausentarultimo = False

                        ElseIf Tabela.Fields("ID_AusentarUltimo").Value.ToString = "0" Then

                            id_ausentarultimo = False

                        Else

                            id_ausentarultimo = True

                        End If

                        ' subclAluno takes its 36 values by position, so this order must match its
                        ' constructor. The same call appears in all six result loops, and a change
                        ' to the constructor has to be carried into each of them.
                        Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                        ' Each student is appended to the shared list. This query's rows therefore
                        ' come first, before those of the c1_ and pre-school queries.
                        ListaAlunos.Add(Aluno)

                        ' MoveNext comes before the count, so when the last row has been read EOF
                        ' ends the loop after its percentage is set.
                        Tabela.MoveNext()
                        ' Number counts the rows added so far by this query, and the next line
                        ' turns it into a percentage.
                        Number = Number + 1
                        ' Progresso is a percentage of the current query only: after the 3rd of 12
                        ' rows it is 25. Number is reset before each query, so the value climbs to
                        ' 100 once per query rather than once per call.
                        Progresso = Number / Tabela.RecordCount * 100

                    End While

                End If

                ' The same Recordset object is reused for each query, so it must be closed before
                ' the next Open. The two queries that follow run for both R and V, have no
                ' TipoCurso filter, and tag every row R.
                Tabela.Close()

                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                '------------------------------------------Antigo 2,3,S----------------------------------------
                '--------------------------------------------------------------------------------------------------

                ResultadoString = "SELECT str([c1_Turmas].[Ano]) + ' - ' + [c1_Turmas].[Turma] AS Ano_Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.RESIDENCIA,"
                ' This query reads the c1_ tables and has no GROUP BY, so a student matched by
                ' more than one row of a joined table is added more than once. The INNER JOINs to
                ' c1_estabelecimentos and c1_situacao drop a matricula that has no matching row in
                ' either.
                ResultadoString = ResultadoString + "c1_Matric_Ident.AnoLectivo, Ident.NOME, Ident.SEXO, Ident.Data_Alt, Ident.Hora_Alt, Ident.TELEFONE1, Ident.TELEFONE2, "
                ResultadoString = ResultadoString + "Ident.TELEFONE3, Ident.Telemovel, Ident.EMAIL, Ident.NElementosAgregado, c1_Turmas.Ano, c1_Turmas.Turma, "
                ' The establishment is again exposed as ID_Estabelecimento, here taken from
                ' c1_Estabelecimentos.id_Escola, so the loop can read it the same way as in the
                ' first query.
                ResultadoString = ResultadoString + "c1_Estabelecimentos.id_Escola AS ID_Estabelecimento, c1_Matric_Ident.EncEdu, c1_Matric_Ident.NomeEnc, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, c1_Matric_Ident.ResidenciaEnc, "
                ' Escalao_ASE from c1_Matric_Ident and EscalaoAse from Escaloes_Alunos are both
                ' returned. Fields("EscalaoASE") in the loop finds only the second, because the
                ' lookup ignores case but not the underscore.
                ResultadoString = ResultadoString + "c1_Matric_Ident.TemComputador, c1_Matric_Ident.TemInternet, c1_Matric_Ident.Escalao_ASE, Ident.Passaporte, Ident.Cedula, "
                ResultadoString = ResultadoString + "c1_estabelecimentos.Estab_Ensino, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Codigo_Nivel_Pai, "
                ResultadoString = ResultadoString + "Ident.Codigo_Nivel_Mae, Ident.Codigo_Socio_Pai, Ident.Codigo_Socio_Mae, Ident.ID_Nacionalidade_Pai, Ident.ID_Nacionalidade_Mae, "
                ResultadoString = ResultadoString + "Ident.ID_SituacaoEmp_Pai, Ident.ID_SituacaoEmp_Mae, Ident.ID_Naturalidade_Mae, Ident.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.ID_Nacionalidade_EE, c1_Matric_Ident.ID_SituacaoEmp_EE, c1_Matric_Ident.ID_Naturalidade_EE, Ident.BI, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, Arquivo.Descr AS Arquivo, Servico_Social.SISTEMA, Ident.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.NIF_EE, Ident.ID_Freguesia_Residencia, c1_Matric_Ident.id_situacao, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.Codigo_Nivel_EE, c1_Matric_Ident.Codigo_Socio_EE, c1_Matric_Ident.ID_Freguesia_Residencia_EE, "
                ' The guardian postal aliases repeat the names of the first query, so the Case
                ' Else code can read CP_Enc, CP3_Enc and LocalidadeEnc unchanged.
                ResultadoString = ResultadoString + "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Escaloes_Alunos.EscalaoAse, Escaloes_Alunos.Apagado "
                ResultadoString = ResultadoString + "FROM (((Servico_Social RIGHT JOIN (((Ident INNER JOIN c1_Matric_Ident ON Ident.NUMERO = c1_Matric_Ident.Numero) "
                ResultadoString = ResultadoString + "INNER JOIN c1_Turmas ON c1_Matric_Ident.id_turma = c1_Turmas.id_turma) "
                ResultadoString = ResultadoString + "LEFT JOIN Arquivo ON Ident.ID_Arquivo = Arquivo.ID_Arquivo) "
                ResultadoString = ResultadoString + "ON Servico_Social.ID_SISTEMA_SOCIAL = Ident.ID_Servico_Social) INNER JOIN c1_estabelecimentos "
                ' Each matricula is tied to its establishment through id_Estab_Ensino_Ano. The
                ' establishment-year row supplies the id_Escola returned as ID_Estabelecimento.
                ResultadoString = ResultadoString + "ON c1_Matric_Ident.id_Estab_Ensino_Ano = c1_estabelecimentos.id_Estab_Ensino_Ano) "
                ResultadoString = ResultadoString + "INNER JOIN c1_situacao ON c1_Matric_Ident.id_situacao = c1_situacao.ID_Situacao) "
                ' Escaloes_Alunos is matched on Numero and AnoLectivo together, as in the first
                ' query, so only the escalão of the matricula's own year is returned.
                ResultadoString = ResultadoString + "LEFT JOIN Escaloes_Alunos ON c1_Matric_Ident.Numero = Escaloes_Alunos.Numero "
                ResultadoString = ResultadoString + "AND c1_Matric_Ident.AnoLectivo = Escaloes_Alunos.AnoLectivo "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= c1_Matric_Ident.ID_Codigo_Postal "


                ' Unlike the first query, the filter here is a WHERE with no Acumulativa test. ano
                ' is matched against c1_turmas.ano and turma against c1_turmas.turma.
                If ano = "" Or ano = "0" Then
                    ' With ano "" or "0" only the year test is applied: for AnoLectivo 15 the
                    ' clause reads "where ((c1_Matric_Ident.AnoLectivo) = 15)  ".
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & ")  "
                ElseIf turma = "" Then
                    ' With ano "7" and turma "" the clause adds "AND c1_turmas.ano = '7'" to the
                    ' year test.
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & " AND c1_turmas.ano = '" & Replace(ano, "'", "''") & "')  "
                Else
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & " AND c1_turmas.ano = '" & Replace(ano, "'", "''") & "' AND c1_turmas.turma = '" & Replace(turma, "'", "''") & "')  "
                End If


                ' This uses the same padded ordering as the first query, so years sort numerically
                ' within this query's rows.
                ResultadoString = ResultadoString + "ORDER BY str([c1_Turmas].[Ano]) + ' - ' + [c1_Turmas].[Turma],Ident.NOME;"

                ' CursorLocation is set again before this Open, so the client-side cursor and its
                ' reliable RecordCount hold here too.
                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                ' Number restarts for the c1_ query, so Progresso climbs from zero a second time
                ' in the same call.
                Number = 0

                ' With no c1_ rows the loop is skipped and the list keeps only the first query's
                ' students.
                If Tabela.RecordCount > 0 Then

                    While Not Tabela.EOF

                        Turma_Ano = Nothing
                        TurmaAluno = Nothing
                        Est_Ensino = Nothing
                        Cod_Prc_Interno = Nothing
                        NumeroProcesso = Nothing
                        NomeAluno = Nothing
                        Nascimento = Nothing
                        BI = Nothing
                        NFiscal = Nothing
                        BI_Validade = Nothing
                        Morada = Nothing
                        Telefone1 = Nothing
                        Telefone2 = Nothing
                        Telefone3 = Nothing
                        Telemovel = Nothing
                        Email = Nothing
                        Sexo = Nothing
                        Regime_Ensino = Nothing
                        ID_Naturalidade = Nothing
                        ID_Nacionalidade = Nothing
                        Morada_Codigo_Postal = Nothing
                        Morada_Localidade = Nothing
                        EncEdu = Nothing
                        NomeEnc = Nothing
                        TelefoneEnc = Nothing
                        pai = Nothing
                        mae = Nothing
                        NFiscalPAI = Nothing
                        NFiscalMAE = Nothing
                        EscalaoAsE = Nothing
                        id_ausentar = False
                        id_ausentaralmoco = False
                        id_ausentarultimo = False
                        CodigoPostalEncEdu = Nothing
                        LocalidadeEnc = Nothing
                        MoradaEnc = Nothing


                        ' The split is the same as in the first loop, since Ano_Turma here is also
                        ' built with STR and " - ". The same rule for a missing separator applies.
                        pos1 = InStr(Tabela.Fields("Ano_Turma").Value, " - ")

                        Turma_Ano = Microsoft.VisualBasic.Left((CType(Tabela.Fields("Ano_Turma").Value, String)), (pos1 - 1))

                        TurmaAluno = Mid(CType(Tabela.Fields("Ano_Turma").Value, String), pos1 + 3)

                        If Not IsDBNull(Tabela.Fields("ID_Estabelecimento").Value) Then Est_Ensino = CLng(Tabela.Fields("ID_Estabelecimento").Value)

                        ' Numero comes from the Ident side of the INNER JOIN with c1_Matric_Ident.
                        NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                        If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)


                        ' The IIf inside repeats the Null test already made by the If, so a Null
                        ' BI leaves 0 and any other value goes to CLng.
                        If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(IIf(IsDBNull(Tabela.Fields("BI").Value), 0, Tabela.Fields("BI").Value))

                        NFiscal = Tabela.Fields("NFiscal").Value.ToString

                        NomeAluno = Tabela.Fields("Nome").Value.ToString

                        Sexo = Tabela.Fields("Sexo").Value.ToString

                        ' Every row from the c1_ tables is tagged R, whatever the regime argument.
                        Regime_Ensino = "R"

                        If IsDate(Tabela.Fields("BI_Validade").Value) Then BI_Validade = CDate(Tabela.Fields("BI_Validade").Value)

                        Morada = Tabela.Fields("Residencia").Value.ToString
                        Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                        Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                        Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                        If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                            If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                Morada_Codigo_Postal = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                            End If
                        End If

                        Telemovel = Tabela.Fields("Telemovel").Value.ToString
                        Email = Tabela.Fields("EMAIL").Value.ToString

                        If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                        If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                        EncEdu = Tabela.Fields("EncEdu").Value.ToString
                        NomeEnc = Tabela.Fields("NomeEnc").Value.ToString

                        ' The guardian Select is the same as in the first loop, with the same
                        ' branch for each of M, P and A and the same Case Else columns.
                        Select Case Tabela.Fields("EncEdu").Value.ToString

                            Case "M"

                                TelefoneEnc = Tabela.Fields("Telemovel_Mae").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            Case "P"

                                TelefoneEnc = Tabela.Fields("Telemovel_Pai").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString
                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString


                            Case "A"

                                TelefoneEnc = Tabela.Fields("Telemovel").Value.ToString


                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString


                            Case Else

                                ' Case Else reads the guardian phone, address and postal data from
                                ' c1_Matric_Ident through the aliases of this query.
                                TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString


                                MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString

                        End Select

                        ' In this loop the guardian phone chosen in the Select is kept; no later
                        ' line replaces it.
                        pai = Tabela.Fields("PAI").Value.ToString
                        ' Parent names and fiscal numbers come from Ident in this query too. ADO
                        ' matches NFiscalPAI and NFiscalMAE to the upper-case column names.
                        mae = Tabela.Fields("MAE").Value.ToString
                        NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                        NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                        Cod_Prc_Interno = "Não implementado ainda"

                        If String.IsNullOrEmpty(Tabela.Fields("Apagado").Value.ToString) Then

                            ' EscalaoASE here resolves to Escaloes_Alunos.EscalaoAse, not to
                            ' c1_Matric_Ident.Escalao_ASE, so the Apagado test and the value read
                            ' come from the same joined row.
                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        ElseIf Not CBool(Tabela.Fields("Apagado").Value) Then

                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        End If


                        ' The constructor call is the same as in the first loop, so the three
                        ' absence flags go in as the False set by the reset.
                        Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                        ListaAlunos.Add(Aluno)

                        Tabela.MoveNext()
                        Number = Number + 1
                        ' The percentage is taken against this query's own RecordCount, starting
                        ' again from zero.
                        Progresso = Number / Tabela.RecordCount * 100

                    End While

                End If

                ' Only the recordset is closed here. The connection stays open for the pre-school
                ' query.
                Tabela.Close()


                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                '-------------------------------- Antigo FIc Fica dentro do 2,3,S
                '--------------------------------------------------------------------------------------------------

                ResultadoString = "SELECT [c1_Pre_Grupos].[Grupo] + ' - ' + [c1_Pre_Classes].[Classe] AS Ano_Turma, Ident.NUMERO, Ident.NASCIMENTO, "
                ' Ano_Turma here is Grupo and Classe joined by " - ", with no STR padding. The
                ' filters compare ano with c1_Pre_Grupos.Grupo and turma with
                ' c1_Pre_Classes.Classe, so the same year and class values given for the other
                ' queries are matched against group and class names here.
                ResultadoString = ResultadoString + "Ident.RESIDENCIA, c1_Matric_Ident.AnoLectivo, Ident.NOME, Ident.SEXO, Ident.Data_Alt, Ident.Hora_Alt, "
                ResultadoString = ResultadoString + "Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.Telemovel, Ident.EMAIL, Ident.NElementosAgregado, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.EncEdu, c1_Matric_Ident.NomeEnc, c1_Matric_Ident.TelefoneEnc, Ident.PAI, Ident.MAE, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.TemComputador, c1_Matric_Ident.TemInternet, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.Escalao_ASE, Ident.Passaporte, Ident.Cedula, c1_estabelecimentos.Estab_Ensino, c1_situacao.Situacao, "
                ' Grupo and Classe are also returned on their own, but the loop only reads the
                ' joined Ano_Turma text.
                ResultadoString = ResultadoString + "c1_Pre_grupos.Grupo, c1_Pre_classes.Classe,  c1_estabelecimentos.ID_Escola AS ID_Estabelecimento, "
                ResultadoString = ResultadoString + "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Servico_Social.SISTEMA, Ident.ID_Codigo_Postal, "
                ResultadoString = ResultadoString + "Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Codigo_Nivel_Pai, "
                ResultadoString = ResultadoString + "Ident.Codigo_Nivel_Mae, Ident.Codigo_Socio_Pai, Ident.Codigo_Socio_Mae, Ident.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "Arquivo.Descr AS Arquivo, Ident.NFiscalPAI, Ident.NFiscalMAE, Ident.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "Ident.ID_Nacionalidade_Mae, Ident.ID_Freguesia_Residencia, Ident.ID_SituacaoEmp_Pai, Ident.ID_SituacaoEmp_Mae, "
                ResultadoString = ResultadoString + "Ident.ID_Naturalidade_Mae, Ident.ID_Naturalidade_Pai, c1_Matric_Ident.ID_Nacionalidade_EE, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.ID_SituacaoEmp_EE, c1_Matric_Ident.ID_Freguesia_Residencia_EE, c1_Matric_Ident.NIF_EE, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.Codigo_Nivel_EE, c1_Matric_Ident.Codigo_Socio_EE, c1_Matric_Ident.ID_Naturalidade_EE, "
                ResultadoString = ResultadoString + "Ident.BI, Ident.NFiscal, Ident.DATA_BI, Ident.BI_Validade, c1_Matric_Ident.id_situacao, "
                ResultadoString = ResultadoString + "c1_Matric_Ident.ResidenciaEnc, c1_Matric_Ident.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, Escaloes_Alunos.EscalaoAse, Escaloes_Alunos.Apagado "
                ResultadoString = ResultadoString + "FROM ((((Servico_Social RIGHT JOIN ((Ident INNER JOIN c1_Matric_Ident ON Ident.NUMERO = c1_Matric_Ident.Numero) "
                ResultadoString = ResultadoString + "LEFT JOIN Arquivo ON Ident.ID_Arquivo = Arquivo.ID_Arquivo) ON Servico_Social.ID_SISTEMA_SOCIAL = Ident.ID_Servico_Social) "
                ResultadoString = ResultadoString + "INNER JOIN c1_estabelecimentos ON c1_Matric_Ident.id_Estab_Ensino_Ano = c1_estabelecimentos.id_Estab_Ensino_Ano) "
                ResultadoString = ResultadoString + "INNER JOIN c1_situacao ON c1_Matric_Ident.id_situacao = c1_situacao.ID_Situacao) "
                ' The INNER JOIN to c1_Pre_grupos keeps only matriculas that have an ID_Grupo with
                ' a matching group, which is what limits this list to pre-school enrolments.
                ResultadoString = ResultadoString + "INNER JOIN c1_Pre_grupos ON c1_Matric_Ident.ID_Grupo = c1_Pre_grupos.ID_Grupo) "
                ' The class is reached through the group's ID_Classe, so each group belongs to
                ' exactly one Classe row in this join.
                ResultadoString = ResultadoString + "INNER JOIN c1_Pre_classes ON c1_Pre_grupos.ID_Classe = c1_Pre_classes.ID_Classe "
                ResultadoString = ResultadoString + "LEFT JOIN Escaloes_Alunos ON c1_Matric_Ident.Numero = Escaloes_Alunos.Numero AND c1_Matric_Ident.AnoLectivo = Escaloes_Alunos.AnoLectivo "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= c1_Matric_Ident.ID_Codigo_Postal "


                If ano = "" Or ano = "0" Then
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & ")  "
                ElseIf turma = "" Then
                    ' With ano "3" and turma "" the filter adds "AND c1_Pre_Grupos.Grupo = '3'".
                    ' ano must equal a group name for any row to pass.
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & " AND c1_Pre_Grupos.Grupo = '" & Replace(ano, "'", "''") & "')  "
                Else
                    ResultadoString = ResultadoString + "where ((c1_Matric_Ident.AnoLectivo) = " & CStr(AnoLectivo) & " AND c1_Pre_Grupos.Grupo = '" & Replace(ano, "'", "''") & "' AND c1_Pre_Classes.Classe = '" & Replace(turma, "'", "''") & "')  "
                End If

                ' The ORDER BY sorts the unpadded text character by character, so its order is
                ' alphabetical and not numeric.
                ResultadoString = ResultadoString + "ORDER BY [c1_Pre_Grupos].[Grupo] + ' - ' + [c1_Pre_Classes].[Classe],Ident.NOME;"

                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The same client-side cursor gives a real RecordCount for this query's progress.
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                ' Number restarts for the pre-school query, the third and last of the R/V block.
                Number = 0

                If Tabela.RecordCount > 0 Then

                    While Not Tabela.EOF

                        Turma_Ano = Nothing
                        TurmaAluno = Nothing
                        Est_Ensino = Nothing
                        Cod_Prc_Interno = Nothing
                        NumeroProcesso = Nothing
                        NomeAluno = Nothing
                        Nascimento = Nothing
                        BI = Nothing
                        NFiscal = Nothing
                        BI_Validade = Nothing
                        Morada = Nothing
                        Telefone1 = Nothing
                        Telefone2 = Nothing
                        Telefone3 = Nothing
                        Telemovel = Nothing
                        Email = Nothing
                        Sexo = Nothing
                        Regime_Ensino = Nothing
                        ID_Naturalidade = Nothing
                        ID_Nacionalidade = Nothing
                        Morada_Codigo_Postal = Nothing
                        Morada_Localidade = Nothing
                        EncEdu = Nothing
                        NomeEnc = Nothing
                        TelefoneEnc = Nothing
                        pai = Nothing
                        mae = Nothing
                        NFiscalPAI = Nothing
                        NFiscalMAE = Nothing
                        EscalaoAsE = Nothing
                        id_ausentar = False
                        id_ausentaralmoco = False
                        id_ausentarultimo = False
                        CodigoPostalEncEdu = Nothing
                        LocalidadeEnc = Nothing
                        MoradaEnc = Nothing


                        pos1 = InStr(Tabela.Fields("Ano_Turma").Value, " - ")

                        ' For these rows Turma_Ano is always "0", and TurmaAluno carries the whole
                        ' "Grupo - Classe" text.
                        Turma_Ano = "0"

                        ' TurmaAluno keeps the whole joined text: Grupo "G1" with Classe "A" gives
                        ' "G1 - A".
                        TurmaAluno = CType(Tabela.Fields("Ano_Turma").Value, String)

                        ' ID_Estabelecimento is c1_estabelecimentos.ID_Escola, read only when it
                        ' is not Null.
                        If Not IsDBNull(Tabela.Fields("ID_Estabelecimento").Value) Then Est_Ensino = CLng(Tabela.Fields("ID_Estabelecimento").Value)

                        NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                        If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)


                        ' BI is converted directly here, only when the column is not Null, with
                        ' the same result as the IIf form used in the earlier loops.
                        If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(Tabela.Fields("BI").Value)

                        NFiscal = Tabela.Fields("NFiscal").Value.ToString

                        NomeAluno = Tabela.Fields("Nome").Value.ToString

                        Sexo = Tabela.Fields("Sexo").Value.ToString

                        Regime_Ensino = "R"

                        If IsDate(Tabela.Fields("BI_Validade").Value) Then BI_Validade = CDate(Tabela.Fields("BI_Validade").Value)

                        Morada = Tabela.Fields("Residencia").Value.ToString
                        Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                        Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                        Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                        If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                            If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                Morada_Codigo_Postal = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                            End If
                        End If

                        Telemovel = Tabela.Fields("Telemovel").Value.ToString
                        Email = Tabela.Fields("EMAIL").Value.ToString

                        If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                        If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                        EncEdu = Tabela.Fields("EncEdu").Value.ToString
                        NomeEnc = Tabela.Fields("NomeEnc").Value.ToString

                        ' The guardian Select is once more the same as in the first loop, and
                        ' changes there must be carried here as well.
                        Select Case Tabela.Fields("EncEdu").Value.ToString

                            Case "M"

                                TelefoneEnc = Tabela.Fields("Telemovel_Mae").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            Case "P"

                                TelefoneEnc = Tabela.Fields("Telemovel_Pai").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString
                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            Case "A"

                                TelefoneEnc = Tabela.Fields("Telemovel").Value.ToString

                                MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                            Case Else

                                TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString
                                MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString

                                If Not String.IsNullOrEmpty(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString) Then
                                    If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString) Then
                                        CodigoPostalEncEdu = CLng(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString)
                                    End If
                                End If

                                LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString

                        End Select

                        pai = Tabela.Fields("PAI").Value.ToString
                        mae = Tabela.Fields("MAE").Value.ToString
                        NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                        NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                        Cod_Prc_Interno = "Não implementado ainda"

                        If String.IsNullOrEmpty(Tabela.Fields("Apagado").Value.ToString) Then

                            ' EscalaoASE resolves to Escaloes_Alunos.EscalaoAse, since
                            ' c1_Matric_Ident.Escalao_ASE has a different name.
                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        ElseIf Not CBool(Tabela.Fields("Apagado").Value) Then

                            EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                        End If


                        ' The pre-school student is built with the same 36 positional values, with
                        ' Turma_Ano "0" in the first position.
                        Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                        ListaAlunos.Add(Aluno)

                        Tabela.MoveNext()
                        Number = Number + 1
                        ' Progresso is taken against this query's RecordCount and again climbs to
                        ' 100 when the last pre-school row has been read.
                        Progresso = Number / Tabela.RecordCount * 100

                    End While

                End If

                ' The recordset is closed before the connection, which is closed on the next line
                ' that runs.
                Tabela.Close()


                ' This closes the main connection after the three R/V queries.
                DataBase.Close()

            End If


            '--------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------
            '------------------------------------------ Nocturno----------------------------------------
            '--------------------------------------------------------------------------------------------------

            If regime = "N" Then

                ' The night list comes from Nocturno and NocturnoIdent on the main database. Ciclo
                ' is returned as Ano and becomes Turma_Ano as plain text, with no STR padding or "
                ' - " parsing. Number is not reset here; it is still 0 because this block and the
                ' R/V block never run in the same call.
                DataBase.Open(strConn)

                ' Nocturno.Turma is also in the GROUP BY, so Max returns the single value of each
                ' group.
                ResultadoString = "SELECT Nocturno.Ciclo as Ano, Max(Nocturno.Turma) AS Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.Data_BI, Ident.BI_Validade, "
                ResultadoString = ResultadoString + "Ident.Residencia, Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
                ResultadoString = ResultadoString + "Ident.Hora_Alt, Arquivo.Descr AS Arquivo, Ident.TELEFONE1, Ident.TELEFONE2, "
                ResultadoString = ResultadoString + "Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, "
                ResultadoString = ResultadoString + "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Nacionalidade_EE,  NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, "
                ' Nocturno.Sistema is renamed Regime, and the loop reads it as Fields("regime") to
                ' test for NOCTURNO.
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula, Nocturno.Sistema AS Regime, Escaloes_Alunos.Apagado "
                ' Arquivo is RIGHT OUTER JOINed to the whole nested join of IDENT, Nocturno,
                ' NocturnoIdent and Escaloes_Alunos. A student with no Arquivo row therefore stays
                ' in the result.
                ResultadoString = ResultadoString + "FROM Arquivo RIGHT OUTER JOIN "
                ResultadoString = ResultadoString + "IDENT INNER JOIN "
                ResultadoString = ResultadoString + "Nocturno ON IDENT.NUMERO = Nocturno.Numero INNER JOIN "
                ' NocturnoIdent is joined on the student number alone. Each NocturnoIdent row of a
                ' student adds a row, and the GROUP BY merges them only when every grouped column
                ' agrees.
                ResultadoString = ResultadoString + "NocturnoIdent ON IDENT.NUMERO = NocturnoIdent.Numero LEFT OUTER JOIN "
                ResultadoString = ResultadoString + "Escaloes_Alunos ON Nocturno.Numero = Escaloes_Alunos.Numero AND Nocturno.AnoLectivo = Escaloes_Alunos.AnoLectivo ON "
                ResultadoString = ResultadoString + "Arquivo.ID_Arquivo = IDENT.ID_Arquivo LEFT OUTER JOIN "
                ResultadoString = ResultadoString + "Servico_Social ON IDENT.ID_Servico_Social = Servico_Social.ID_SISTEMA_SOCIAL "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= NocturnoIdent.ID_Codigo_Postal "


                ' IDENT.ID_Servico_Social is grouped here although it is not selected. SQL Server
                ' allows extra grouping columns, which split groups only when their values differ.
                ResultadoString = ResultadoString + "GROUP BY Nocturno.Ciclo, Nocturno.Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.Data_BI, Ident.BI_Validade, Ident.Residencia, "
                ResultadoString = ResultadoString + "Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO,Ident.Data_Alt, Ident.Hora_Alt, "
                ResultadoString = ResultadoString + "Arquivo.Descr, Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, "
                ResultadoString = ResultadoString + "Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                ResultadoString = ResultadoString + "Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.ID_Servico_Social, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, "
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula,Nocturno.Sistema, Escaloes_Alunos.Apagado "

                If ano = "" Or ano = "0" Then

                    ' Rows are limited to the current AnoLectivo and Sistema 'NOCTURNO'. When
                    ' given, ano is matched against Nocturno.Ciclo and turma against
                    ' Nocturno.Turma.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'NOCTURNO') "

                ElseIf turma = "" Then

                    ' With ano "2" and turma "" the HAVING adds "AND Nocturno.Ciclo='2'" to the
                    ' year and Sistema tests.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'NOCTURNO' AND Nocturno.Ciclo='" & Replace(ano, "'", "''") & "') "

                Else
                    ' With ano "2" and turma "B" it adds "Nocturno.Ciclo='2' AND
                    ' Nocturno.Turma='B'", comparing turma with the same column shown as Turma.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'NOCTURNO' AND Nocturno.Ciclo='" & Replace(ano, "'", "''") & "' AND Nocturno.Turma='" & Replace(turma, "'", "''") & "' ) "

                End If

                ' Rows are sorted by class, then name. Ciclo is not part of the sort, so classes
                ' with the same name in different cycles are interleaved by name.
                ResultadoString = ResultadoString + "ORDER BY Max(Nocturno.Turma), Ident.NOME;"

                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The night query runs on the main connection, with the same client-side cursor
                ' set just above.
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                ' With no night students the loop is skipped and the list stays empty, which leads
                ' to the no-students message.
                If Tabela.RecordCount > 0 Then

                    ' MoveLast then MoveFirst walks to the end of the recordset and back, leaving
                    ' the cursor on the first row when the loop starts.
                    Tabela.MoveLast()
                    Tabela.MoveFirst()

                    While Not Tabela.EOF

                        ' The HAVING already limits Sistema to NOCTURNO, so this test normally
                        ' passes. MoveNext sits outside the If so a skipped row still advances the
                        ' cursor; inside the If the loop would never leave that row. Number and
                        ' Progresso only advance for kept rows.
                        If Tabela.Fields("regime").Value.ToString = "NOCTURNO" Then

                            Turma_Ano = Nothing
                            TurmaAluno = Nothing
                            Est_Ensino = Nothing
                            Cod_Prc_Interno = Nothing
                            NumeroProcesso = Nothing
                            NomeAluno = Nothing
                            Nascimento = Nothing
                            BI = Nothing
                            NFiscal = Nothing
                            BI_Validade = Nothing
                            Morada = Nothing
                            Telefone1 = Nothing
                            Telefone2 = Nothing
                            Telefone3 = Nothing
                            Telemovel = Nothing
                            Email = Nothing
                            Sexo = Nothing
                            Regime_Ensino = Nothing
                            ID_Naturalidade = Nothing
                            ID_Nacionalidade = Nothing
                            Morada_Codigo_Postal = Nothing
                            Morada_Localidade = Nothing
                            EncEdu = Nothing
                            NomeEnc = Nothing
                            TelefoneEnc = Nothing
                            pai = Nothing
                            mae = Nothing
                            NFiscalPAI = Nothing
                            NFiscalMAE = Nothing
                            EscalaoAsE = Nothing
                            id_ausentar = False
                            id_ausentaralmoco = False
                            id_ausentarultimo = False
                            CodigoPostalEncEdu = Nothing
                            LocalidadeEnc = Nothing
                            MoradaEnc = Nothing

                            ' Ciclo is copied as text, so Ciclo 3 gives Turma_Ano "3" with no
                            ' padding.
                            Turma_Ano = Tabela.Fields("Ano").Value.ToString
                            ' An empty or Null Turma becomes the fixed text "S\ Turma".
                            ' DBNull.ToString is "", so the first test already covers Null.
                            TurmaAluno = IIf(Tabela.Fields("Turma").Value.ToString = "" Or IsDBNull(Tabela.Fields("turma").Value), "S\ Turma", Tabela.Fields("Turma").Value).ToString

                            ' These queries do not join Estabelecimentos, so every night and
                            ' professional student gets the Sede establishment read at the start,
                            ' or 0 when its ID_Escola is Null.
                            Est_Ensino = Est_Ensino_Sede

                            ' Numero comes from IDENT through the INNER JOIN with Nocturno.
                            NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                            If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)

                            ' BI is converted only when it is not Null. A value CLng cannot handle
                            ' ends the export in the Catch block.
                            If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(Tabela.Fields("BI").Value)

                            NFiscal = Tabela.Fields("NFiscal").Value.ToString

                            NomeAluno = Tabela.Fields("Nome").Value.ToString

                            Sexo = Tabela.Fields("Sexo").Value.ToString

                            ' Every kept row of the night query is tagged N.
                            Regime_Ensino = "N"

                            If IsDate(Tabela.Fields("BI_Validade").Value) Then BI_Validade = CDate(Tabela.Fields("BI_Validade").Value)

                            Morada = Tabela.Fields("Residencia").Value.ToString
                            Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                            Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                            Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                            If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                    Morada_Codigo_Postal = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                                End If
                            End If

                            Telemovel = Tabela.Fields("Telemovel").Value.ToString
                            Email = Tabela.Fields("EMAIL").Value.ToString

                            If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                            If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                            EncEdu = Tabela.Fields("EncEdu").Value.ToString
                            NomeEnc = Tabela.Fields("NomeEnc").Value.ToString

                            ' The night block uses the same EncEdu Select as the R/V loops, over
                            ' NocturnoIdent's guardian columns and aliases.
                            Select Case Tabela.Fields("EncEdu").Value.ToString

                                Case "M"

                                    TelefoneEnc = Tabela.Fields("Telemovel_Mae").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case "P"

                                    TelefoneEnc = Tabela.Fields("Telemovel_Pai").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case "A"

                                    TelefoneEnc = Tabela.Fields("Telemovel").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case Else

                                    TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString

                                    MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString

                            End Select


                            pai = Tabela.Fields("PAI").Value.ToString
                            mae = Tabela.Fields("MAE").Value.ToString
                            NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                            NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                            ' The same fixed text is given to night students as to every other
                            ' block's students.
                            Cod_Prc_Interno = "Não implementado ainda"

                            If String.IsNullOrEmpty(Tabela.Fields("Apagado").Value.ToString) Then

                                EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                            ElseIf Not CBool(Tabela.Fields("Apagado").Value) Then

                                EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                            End If

                            Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                            ListaAlunos.Add(Aluno)

                            ' Number counts only kept rows, but it is divided by the full
                            ' RecordCount, so skipped rows keep the percentage below 100.
                            Number = Number + 1
                            Progresso = Number / Tabela.RecordCount * 100

                        End If

                        ' MoveNext runs for every row, kept or not, so the loop always moves on.
                        Tabela.MoveNext()

                    End While

                End If

                Tabela.Close()

                ' The night block closes the main connection after closing the recordset.
                DataBase.Close()

            End If

            '--------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------
            '------------------------------------------ Profissional ----------------------------------------
            '--------------------------------------------------------------------------------------------------

            If regime = "P" And SQLServidorProfissional_Ver = "" Then

                ' This block runs when no separate professional server is configured. Professional
                ' students are read from the same Nocturno tables as the night course, with
                ' Sistema 'ENSPROF'. The year shown is 10 when AnoLectivo1 equals the current
                ' AnoLectivo, 11 when AnoLectivo2 does, and 12 otherwise.
                DataBase.Open(strConn)

                ' A student whose AnoLectivo1 and AnoLectivo2 both differ from the current year
                ' gets 12, whatever AnoLectivo3 holds.
                ResultadoString = "SELECT case when NocturnoIdent.AnoLectivo1 = " & CStr(AnoLectivo) & " then 10 else case when NocturnoIdent.AnoLectivo2=" & CStr(AnoLectivo) & " then 11 else 12 end end as Ano, Nocturno_Turmas.Turma AS Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.Data_BI, Ident.BI_Validade, "
                ResultadoString = ResultadoString + "Ident.Residencia, Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO, Ident.Data_Alt, "
                ResultadoString = ResultadoString + "Ident.Hora_Alt, Arquivo.Descr AS Arquivo, Ident.TELEFONE1, Ident.TELEFONE2, "
                ResultadoString = ResultadoString + "Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, "
                ResultadoString = ResultadoString + "Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, "
                ResultadoString = ResultadoString + "Ident.ID_Naturalidade, Ident.ID_Nacionalidade, Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Nacionalidade_EE,  NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal as ID_Codigo_Postal_Enc, T_Codigos_Postais_Enc.Codigo as CP_Enc, T_Codigos_Postais_Enc.CP3 as CP3_Enc, T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, "
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula, Nocturno.Sistema AS Regime, Escaloes_Alunos.Apagado "
                ResultadoString = ResultadoString + "FROM Arquivo RIGHT OUTER JOIN "
                ResultadoString = ResultadoString + "IDENT INNER JOIN "
                ResultadoString = ResultadoString + "Nocturno ON IDENT.NUMERO = Nocturno.Numero INNER JOIN "
                ResultadoString = ResultadoString + "NocturnoIdent ON IDENT.NUMERO = NocturnoIdent.Numero LEFT OUTER JOIN "
                ResultadoString = ResultadoString + "Escaloes_Alunos ON Nocturno.Numero = Escaloes_Alunos.Numero AND Nocturno.AnoLectivo = Escaloes_Alunos.AnoLectivo ON "
                ResultadoString = ResultadoString + "Arquivo.ID_Arquivo = IDENT.ID_Arquivo LEFT OUTER JOIN "
                ResultadoString = ResultadoString + "Servico_Social ON IDENT.ID_Servico_Social = Servico_Social.ID_SISTEMA_SOCIAL "
                ' The INNER JOIN to Nocturno_Turmas drops any row whose Nocturno.ID_Turma has no
                ' class, and the class name shown as Turma comes from here.
                ResultadoString = ResultadoString + "INNER JOIN Nocturno_Turmas ON Nocturno.ID_Turma = Nocturno_Turmas.ID_Turma "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais ON Miretec_Apendice.dbo.T_Codigos_Postais.[ID Codigo Postal]= Ident.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN Miretec_Apendice.dbo.T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.[ID Codigo Postal]= NocturnoIdent.ID_Codigo_Postal "

                ' Only the class whose offer started the matching number of years ago is kept. A
                ' class with AnoLectivo 15 and AnoLectivoOferta 14 gives 15 - 14 + 10 = 11, which
                ' matches students whose AnoLectivo2 equals the current AnoLectivo.
                ResultadoString = ResultadoString + "WHERE Nocturno_turmas.AnoLectivo- Nocturno_turmas.AnoLectivoOferta+10 = (CASE WHEN (NocturnoIdent.AnoLectivo1) = " & CStr(AnoLectivo) & " THEN 10 ELSE "
                ' This closes the CASE that matches the SELECT's year, so each student is paired
                ' only with classes whose offer age gives the same 10, 11 or 12.
                ResultadoString = ResultadoString + "CASE WHEN (NocturnoIdent.AnoLectivo2) = " & CStr(AnoLectivo) & " THEN 11 ELSE 12 END END) "

                ' Offers are limited to the current year or the one or two years before, which
                ' keeps the computed value between 10 and 12.
                ResultadoString = ResultadoString + "and Nocturno_turmas.AnoLectivoOferta in (Nocturno_turmas.AnoLectivo-2, Nocturno_turmas.AnoLectivo-1,Nocturno_turmas.AnoLectivo) "

                ' The CASE expression is repeated verbatim because SQL Server does not accept the
                ' Ano alias in GROUP BY or HAVING. The SELECT, WHERE, GROUP BY and HAVING copies must stay
                ' identical, including the way AnoLectivo is inserted as a number.
                ResultadoString = ResultadoString + "GROUP BY case when NocturnoIdent.AnoLectivo1 = " & CStr(AnoLectivo) & " then 10 else case when NocturnoIdent.AnoLectivo2=" & CStr(AnoLectivo) & " then 11 else 12 end end, Nocturno_Turmas.Turma, Ident.NUMERO, Ident.NASCIMENTO, Ident.BI, Ident.NFiscal, Ident.Data_BI, Ident.BI_Validade, Ident.Residencia, "
                ResultadoString = ResultadoString + "Nocturno.AnoLectivo, Ident.NOME, Ident.SEXO,Ident.Data_Alt, Ident.Hora_Alt, "
                ResultadoString = ResultadoString + "Arquivo.Descr, Ident.TELEFONE1, Ident.TELEFONE2, Ident.TELEFONE3, Ident.ID_Codigo_Postal, Miretec_Apendice.dbo.T_Codigos_Postais.Codigo, Miretec_Apendice.dbo.T_Codigos_Postais.CP3, Miretec_Apendice.dbo.T_Codigos_Postais.Localidade, "
                ResultadoString = ResultadoString + "Ident.Telemovel, Ident.N_BENEF, Ident.EMAIL, Ident.ID_Naturalidade, Ident.ID_Nacionalidade, "
                ResultadoString = ResultadoString + "Servico_Social.SISTEMA, "
                ResultadoString = ResultadoString + "IDENT.ID_Servico_Social, IDENT.Codigo_Nivel_Pai, IDENT.Codigo_Nivel_Mae, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Socio_Pai, IDENT.Codigo_Socio_Mae, IDENT.ID_NaturalidadePais, "
                ResultadoString = ResultadoString + "IDENT.Codigo_Prof_Pai, IDENT.Codigo_Prof_Mae, IDENT.NElementosAgregado, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Pai, "
                ResultadoString = ResultadoString + "IDENT.Telemovel_Pai, Ident.Telemovel_Mae, "
                ResultadoString = ResultadoString + "IDENT.ID_Nacionalidade_Mae, IDENT.ID_Freguesia_Residencia, IDENT.ID_SituacaoEmp_Pai, "
                ResultadoString = ResultadoString + "IDENT.ID_SituacaoEmp_Mae, IDENT.ID_Naturalidade_Mae, IDENT.ID_Naturalidade_Pai, "
                ResultadoString = ResultadoString + "NocturnoIdent.EncEdu, NocturnoIdent.NomeEnc, NocturnoIdent.TelefoneEnc, Ident.PAI, Ident.MAE, Ident.NFISCALPAI, Ident.NFISCALMAE, "
                ResultadoString = ResultadoString + "NocturnoIdent.Codigo_Nivel_EE, NocturnoIdent.Codigo_Socio_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Nacionalidade_EE, NocturnoIdent.ID_SituacaoEmp_EE, NocturnoIdent.ResidenciaEnc, NocturnoIdent.ID_Codigo_Postal, T_Codigos_Postais_Enc.Codigo, T_Codigos_Postais_Enc.CP3,T_Codigos_Postais_Enc.Localidade, NocturnoIdent.ID_Freguesia_Residencia_EE, "
                ResultadoString = ResultadoString + "NocturnoIdent.ID_Naturalidade_EE, NocturnoIdent.TemComputador, NocturnoIdent.TemInternet, NocturnoIdent.NIF_EE, Escaloes_Alunos.EscalaoASE, "
                ' AnoLectivo1, AnoLectivo2 and AnoLectivo3 are grouped although not selected, so
                ' students who differ only in these years stay in separate groups.
                ResultadoString = ResultadoString + "Ident.Passaporte, Ident.Cedula,Nocturno.Sistema,NocturnoIdent.AnoLectivo1,NocturnoIdent.AnoLectivo2,NocturnoIdent.AnoLectivo3, Escaloes_Alunos.Apagado "

                If ano = "" Or ano = "0" Then

                    ' ENSPROF keeps only professional rows of the current year in the Nocturno
                    ' tables.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'ENSPROF') "

                ElseIf turma = "" Then

                    ' With ano "11" the CASE result is compared with '11'. SQL Server converts the
                    ' literal to the CASE's integer type, so an ano that is not a number fails on
                    ' the server and ends in the Catch block.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'ENSPROF' AND case when NocturnoIdent.AnoLectivo1 = " & CStr(AnoLectivo) & " then 10 else case when NocturnoIdent.AnoLectivo2=" & CStr(AnoLectivo) & " then 11 else 12 end end='" & Replace(ano, "'", "''") & "') "

                Else
                    ' turma is compared with Nocturno_Turmas.Turma, the same column that is shown
                    ' as Turma.
                    ResultadoString = ResultadoString & "Having (Nocturno.AnoLectivo = " & CStr(AnoLectivo) & " AND Nocturno.Sistema = 'ENSPROF' AND case when NocturnoIdent.AnoLectivo1 = " & CStr(AnoLectivo) & " then 10 else case when NocturnoIdent.AnoLectivo2=" & CStr(AnoLectivo) & " then 11 else 12 end end='" & Replace(ano, "'", "''") & "' AND Nocturno_Turmas.Turma='" & Replace(turma, "'", "''") & "' ) "

                End If

                ' The sort uses Max of Nocturno.Turma, Nocturno's own class column, while the
                ' Turma returned comes from Nocturno_Turmas, so the displayed classes follow the
                ' order of the Nocturno values.
                ResultadoString = ResultadoString + "ORDER BY Max(Nocturno.Turma), Ident.NOME;"

                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The local professional query runs on the main connection, with the client-side
                ' cursor set just above.
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                If Tabela.RecordCount > 0 Then

                    ' As in the night block, the cursor goes to the end and back so the loop
                    ' starts on the first row.
                    Tabela.MoveLast()
                    Tabela.MoveFirst()

                    While Not Tabela.EOF

                        ' As in the night block, the HAVING already limits Sistema to ENSPROF.
                        ' MoveNext stays outside this If so that a skipped row still advances the
                        ' loop.
                        If Tabela.Fields("regime").Value.ToString = "ENSPROF" Then

                            Turma_Ano = Nothing
                            TurmaAluno = Nothing
                            Est_Ensino = Nothing
                            Cod_Prc_Interno = Nothing
                            NumeroProcesso = Nothing
                            NomeAluno = Nothing
                            Nascimento = Nothing
                            BI = Nothing
                            NFiscal = Nothing
                            BI_Validade = Nothing
                            Morada = Nothing
                            Telefone1 = Nothing
                            Telefone2 = Nothing
                            Telefone3 = Nothing
                            Telemovel = Nothing
                            Email = Nothing
                            Sexo = Nothing
                            Regime_Ensino = Nothing
                            ID_Naturalidade = Nothing
                            ID_Nacionalidade = Nothing
                            Morada_Codigo_Postal = Nothing
                            Morada_Localidade = Nothing
                            EncEdu = Nothing
                            NomeEnc = Nothing
                            TelefoneEnc = Nothing
                            pai = Nothing
                            mae = Nothing
                            NFiscalPAI = Nothing
                            NFiscalMAE = Nothing
                            EscalaoAsE = Nothing
                            id_ausentar = False
                            id_ausentaralmoco = False
                            id_ausentarultimo = False
                            CodigoPostalEncEdu = Nothing
                            LocalidadeEnc = Nothing
                            MoradaEnc = Nothing

                            ' Ano is the CASE result, so Turma_Ano is "10", "11" or "12" as text.
                            Turma_Ano = Tabela.Fields("Ano").Value.ToString
                            ' An empty or Null Turma becomes "S\ Turma", the same as in the night
                            ' block.
                            TurmaAluno = IIf(Tabela.Fields("Turma").Value.ToString = "" Or IsDBNull(Tabela.Fields("turma").Value), "S\ Turma", Tabela.Fields("Turma").Value).ToString

                            ' Professional students in the main database also take the Sede
                            ' establishment read during setup.
                            Est_Ensino = Est_Ensino_Sede

                            NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                            If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)

                            If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(Tabela.Fields("BI").Value)

                            NFiscal = Tabela.Fields("NFiscal").Value.ToString

                            NomeAluno = Tabela.Fields("Nome").Value.ToString

                            Sexo = Tabela.Fields("Sexo").Value.ToString

                            ' Rows from this block are tagged N, the same as the night block. Only
                            ' the separate professional server block sets P.
                            Regime_Ensino = "N"

                            If IsDate(Tabela.Fields("BI_Validade").Value) Then BI_Validade = CDate(Tabela.Fields("BI_Validade").Value)

                            Morada = Tabela.Fields("Residencia").Value.ToString
                            Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                            Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                            Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                            If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                    Morada_Codigo_Postal = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                    Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                                End If
                            End If

                            Telemovel = Tabela.Fields("Telemovel").Value.ToString
                            Email = Tabela.Fields("EMAIL").Value.ToString

                            If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                            If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                            EncEdu = Tabela.Fields("EncEdu").Value.ToString
                            NomeEnc = Tabela.Fields("NomeEnc").Value.ToString

                            ' Same EncEdu Select as the night block, over NocturnoIdent's guardian
                            ' columns.
                            Select Case Tabela.Fields("EncEdu").Value.ToString

                                Case "M"

                                    TelefoneEnc = Tabela.Fields("Telemovel_Mae").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case "P"

                                    TelefoneEnc = Tabela.Fields("Telemovel_Pai").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case "A"

                                    TelefoneEnc = Tabela.Fields("Telemovel").Value.ToString

                                    MoradaEnc = Tabela.Fields("Residencia").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("Codigo").Value.ToString + Tabela.Fields("CP3").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("Localidade").Value.ToString

                                Case Else

                                    TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString

                                    MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString

                                    If Not String.IsNullOrEmpty(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString) Then
                                        If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" OrElse Not String.IsNullOrEmpty(Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString) Then
                                            CodigoPostalEncEdu = CLng(Tabela.Fields("CP_Enc").Value.ToString + Tabela.Fields("CP3_Enc").Value.ToString)
                                        End If
                                    End If

                                    LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString

                            End Select


                            pai = Tabela.Fields("PAI").Value.ToString
                            mae = Tabela.Fields("MAE").Value.ToString
                            NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                            NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                            Cod_Prc_Interno = "Não implementado ainda"

                            If String.IsNullOrEmpty(Tabela.Fields("Apagado").Value.ToString) Then

                                EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                            ElseIf Not CBool(Tabela.Fields("Apagado").Value) Then

                                EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString

                            End If

                            Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                            ListaAlunos.Add(Aluno)

                            ' As in the night block, only kept rows raise Number, and the divisor
                            ' is the full RecordCount.
                            Number = Number + 1
                            Progresso = Number / Tabela.RecordCount * 100

                        End If

                        Tabela.MoveNext()

                    End While

                End If

                Tabela.Close()

                ' The local professional block closes the main connection after its recordset.
                DataBase.Close()

            End If

            '--------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------
            '------------------------------------------ Profissional em servidor diferente -------------------
            '--------------------------------------------------------------------------------------------------

            If regime = "P" And SQLServidorProfissional_Ver <> "" Then

                ' This block runs when the professional data is on another server. The query runs
                ' on MiretecProfissional there and reads identity data from that server's
                ' MiretecIdent database through three-part names. Postal codes come from that
                ' server's T_Codigos_Postais, not from Miretec_Apendice.
                strConn_Prof = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
                ' strConn_Prof is rebuilt with fresh VerificaCredencial calls, so the login is
                ' read again just before this connection opens.
                strConn_Prof = strConn_Prof + "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
                strConn_Prof = strConn_Prof + "Initial Catalog=MiretecProfissional;Data Source=" + SQLServidorProfissional_Ver

                ' This block opens a connection to the professional server only. None of the other
                ' regime blocks runs in the same call, so the list holds only these students.
                DataBase.Open(strConn_Prof)

                ' The class name comes from M_Turma.Designacao as turma, and NumeroProcesso is
                ' renamed Numero so that the loop reads it like the other blocks.
                ResultadoString = "SELECT C_DistribuicaoCurricular.Ano, M_Turma.Designacao as turma, MiretecIdent.dbo.I_IdentAluno.NumeroProcesso as Numero, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.NOME, MiretecIdent.dbo.I_IdentAluno.PAI, MiretecIdent.dbo.I_IdentAluno.NFISCALPAI, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.MAE, MiretecIdent.dbo.I_IdentAluno.NFISCALMAE, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.SEXO, MiretecIdent.dbo.I_IdentAluno.NASCIMENTO, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.BI, MiretecIdent.dbo.I_IdentAluno.NFiscal, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.DATA_BI, MiretecIdent.dbo.I_IdentAluno.RESIDENCIA, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal, T_Codigos_Postais.Localidade, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.TELEFONE1, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.TELEFONE2, MiretecIdent.dbo.I_IdentAluno.TELEFONE3, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.Telemovel, MiretecIdent.dbo.I_IdentAluno.EMAIL, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.N_BENEF, MiretecIdent.dbo.I_IdentAluno.Id_Naturalidade, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.ID_Nacionalidade, M_Matricula.EscalaoAse, "
                ' The guardian relation is returned as EncEdu, taken from
                ' D_ParentescoMISI.Parentesco, and the guardian name as NomeEnc.
                ResultadoString = ResultadoString + "D_ParentescoMISI.Parentesco as EncEdu, D_EncarregadoEducacao.Nome as NomeEnc, "
                ResultadoString = ResultadoString + "D_EncarregadoEducacao.Residencia as ResidenciaEnc, "
                ResultadoString = ResultadoString + "T_Codigos_Postais_Enc.Localidade as LocalidadeEnc, "
                ResultadoString = ResultadoString + "D_EncarregadoEducacao.FK_CodigoPostal as ID_Codigo_Postal_Enc, "
                ResultadoString = ResultadoString + "D_EncarregadoEducacao.Telefone as TelefoneEnc "
                ' D_AnoLectivo joins M_Turma on its Ano, which links each matricula to a year row
                ' whose Activo flag the HAVING tests.
                ResultadoString = ResultadoString + "FROM ((D_AnoLectivo INNER JOIN ((MiretecIdent.dbo.I_IdentAluno "
                ' Each matricula is followed through its lines, shift offers, curricular offers
                ' and class. A student with several matching lines gives several joined rows
                ' before the GROUP BY.
                ResultadoString = ResultadoString + "INNER JOIN ((((M_Matricula INNER JOIN M_LinhaMatricula ON M_Matricula.PK_Matricula = M_LinhaMatricula.FK_Matricula) "
                ResultadoString = ResultadoString + "INNER JOIN M_OfertaTurno ON M_LinhaMatricula.FK_OfertaTurno = M_OfertaTurno.PK_OfertaTurno) "
                ResultadoString = ResultadoString + "INNER JOIN M_OfertaCurricular ON M_OfertaTurno.FK_OfertaCurricular = M_OfertaCurricular.PK_OfertaCurricular) "
                ResultadoString = ResultadoString + "INNER JOIN M_Turma ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma) ON MiretecIdent.dbo.I_IdentAluno.PK_IdentAluno = M_Matricula.FK_Aluno) "
                ResultadoString = ResultadoString + "INNER JOIN C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular) ON D_AnoLectivo.Ano = M_Turma.AnoLectivo) "
                ' LEFT JOINs to the guardian and relation tables keep a student whose matricula
                ' has no guardian. Those guardian fields then arrive as Null and become "".
                ResultadoString = ResultadoString + "LEFT JOIN D_EncarregadoEducacao ON M_Matricula.EncarregadoEducacao = D_EncarregadoEducacao.PK_EncarregadoEducacao) "
                ResultadoString = ResultadoString + "LEFT JOIN D_ParentescoMISI ON D_EncarregadoEducacao.Tipo = D_ParentescoMISI.ID "
                ' The postal lookups use this server's T_Codigos_Postais on its ID column, for the
                ' student and, under another alias, for the guardian.
                ResultadoString = ResultadoString + "LEFT JOIN T_Codigos_Postais ON T_Codigos_Postais.ID= MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal "
                ResultadoString = ResultadoString + "LEFT JOIN T_Codigos_Postais as T_Codigos_Postais_Enc ON T_Codigos_Postais_Enc.ID= D_EncarregadoEducacao.FK_CodigoPostal "
                ' D_AnoLectivo.Activo is grouped so that the HAVING clause can test it. Every
                ' other grouped column matches the SELECT.
                ResultadoString = ResultadoString + "GROUP BY C_DistribuicaoCurricular.Ano, M_Turma.Designacao, MiretecIdent.dbo.I_IdentAluno.NumeroProcesso, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.NOME, MiretecIdent.dbo.I_IdentAluno.PAI, MiretecIdent.dbo.I_IdentAluno.MAE, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.NFISCALPAI, MiretecIdent.dbo.I_IdentAluno.NFISCALMAE, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.SEXO, MiretecIdent.dbo.I_IdentAluno.NASCIMENTO, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.BI, MiretecIdent.dbo.I_IdentAluno.NFiscal, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.DATA_BI, MiretecIdent.dbo.I_IdentAluno.RESIDENCIA, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.ID_Codigo_Postal, T_Codigos_Postais.Localidade, MiretecIdent.dbo.I_IdentAluno.TELEFONE1, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.TELEFONE2, MiretecIdent.dbo.I_IdentAluno.TELEFONE3, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.Telemovel, MiretecIdent.dbo.I_IdentAluno.EMAIL, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.N_BENEF, MiretecIdent.dbo.I_IdentAluno.Id_Naturalidade, "
                ResultadoString = ResultadoString + "MiretecIdent.dbo.I_IdentAluno.ID_Nacionalidade, M_Matricula.EscalaoAse, D_ParentescoMISI.Parentesco, "
                ResultadoString = ResultadoString + "D_EncarregadoEducacao.Nome, D_EncarregadoEducacao.Telefone, D_AnoLectivo.Activo, D_EncarregadoEducacao.Residencia, "
                ResultadoString = ResultadoString + "T_Codigos_Postais_Enc.Localidade, D_EncarregadoEducacao.FK_CodigoPostal "

                If ano = "" Or ano = "0" Then

                    ' The school year here is the D_AnoLectivo row with Activo = 1 on the
                    ' professional server, not the AnoLectivo read from configServidor. The two
                    ' must agree for this list to cover the same year as the others. There is no
                    ' ORDER BY, so these rows come in whatever order the server returns them.
                    ResultadoString = ResultadoString + "HAVING (((D_AnoLectivo.Activo)=1)); "

                ElseIf turma = "" Then

                    ' ano is shifted down by 9 to match C_DistribuicaoCurricular.Ano: "10" is sent
                    ' as "1" and "12" as "3". CInt raises for an ano that is not a whole number,
                    ' which ends the export in the Catch block.
                    ResultadoString = ResultadoString + "HAVING (((D_AnoLectivo.Activo)=1) AND C_DistribuicaoCurricular.Ano ='" & CType(CInt(ano) - 9, String) & "' ); "

                Else

                    ' With ano "11" and turma "B" the filter reads "C_DistribuicaoCurricular.Ano
                    ' ='2' AND  M_Turma.Designacao = 'B'".
                    ResultadoString = ResultadoString + "HAVING (((D_AnoLectivo.Activo)=1) AND C_DistribuicaoCurricular.Ano ='" & CType(CInt(ano) - 9, String) & "' AND  M_Turma.Designacao = '" & Replace(turma, "'", "''") & "' ); "

                End If

                Tabela.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ' The query runs with the client-side cursor set just above, so RecordCount is
                ' real for the progress value.
                Tabela.Open(ResultadoString, DataBase, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

                ' Number restarts for this query, although no other query has run in this call.
                Number = 0

                If Tabela.RecordCount > 0 Then

                    ' Unlike the night and local professional blocks, every row here is kept, with
                    ' no Sistema test.
                    While Not Tabela.EOF

                        Turma_Ano = Nothing
                        TurmaAluno = Nothing
                        Est_Ensino = Nothing
                        Cod_Prc_Interno = Nothing
                        NumeroProcesso = Nothing
                        NomeAluno = Nothing
                        Nascimento = Nothing
                        BI = Nothing
                        NFiscal = Nothing
                        BI_Validade = Nothing
                        Morada = Nothing
                        Telefone1 = Nothing
                        Telefone2 = Nothing
                        Telefone3 = Nothing
                        Telemovel = Nothing
                        Email = Nothing
                        Sexo = Nothing
                        Regime_Ensino = Nothing
                        ID_Naturalidade = Nothing
                        ID_Nacionalidade = Nothing
                        Morada_Codigo_Postal = Nothing
                        Morada_Localidade = Nothing
                        EncEdu = Nothing
                        NomeEnc = Nothing
                        TelefoneEnc = Nothing
                        pai = Nothing
                        mae = Nothing
                        NFiscalPAI = Nothing
                        NFiscalMAE = Nothing
                        EscalaoAsE = Nothing
                        id_ausentar = False
                        id_ausentaralmoco = False
                        id_ausentarultimo = False
                        CodigoPostalEncEdu = Nothing
                        LocalidadeEnc = Nothing
                        MoradaEnc = Nothing


                        ' This reverses the shift applied to the filter: Ano 1 gives "10" and Ano
                        ' 3 gives "12". A Null Ano makes CInt raise.
                        Turma_Ano = CType(CInt(Tabela.Fields("Ano").Value) + 9, String)
                        ' TurmaAluno is the class Designacao as text, with no "S\ Turma"
                        ' substitute for an empty value.
                        TurmaAluno = Tabela.Fields("turma").Value.ToString
                        ' The professional server supplies no establishment, so the Sede value
                        ' from the main database is used.
                        Est_Ensino = Est_Ensino_Sede

                        ' Numero is the alias of I_IdentAluno.NumeroProcesso.
                        NumeroProcesso = CLng(Tabela.Fields("Numero").Value)

                        If IsDate(Tabela.Fields("Nascimento").Value) Then Nascimento = CDate(Tabela.Fields("Nascimento").Value)

                        ' The IIf repeats the Null test of the If, so a Null BI leaves 0 and any
                        ' other value goes to CLng.
                        If Not IsDBNull(Tabela.Fields("BI").Value) Then BI = CLng(IIf(IsDBNull(Tabela.Fields("BI").Value), 0, Tabela.Fields("BI").Value))

                        NFiscal = Tabela.Fields("NFiscal").Value.ToString

                        NomeAluno = Tabela.Fields("Nome").Value.ToString

                        Sexo = Tabela.Fields("Sexo").Value.ToString

                        ' Only this block tags students P.
                        Regime_Ensino = "P"

                        ' This query has no BI_Validade column, so BI_Validade is filled from
                        ' Data_BI.
                        If IsDate(Tabela.Fields("Data_BI").Value) Then BI_Validade = CDate(Tabela.Fields("Data_BI").Value)

                        ' Address and phones come from I_IdentAluno, with "" for Null.
                        Morada = Tabela.Fields("Residencia").Value.ToString
                        Telefone1 = Tabela.Fields("TELEFONE1").Value.ToString
                        Telefone2 = Tabela.Fields("TELEFONE2").Value.ToString
                        Telefone3 = Tabela.Fields("TELEFONE3").Value.ToString

                        ' Here Morada_Codigo_Postal holds the ID_Codigo_Postal key itself, not the
                        ' Codigo and CP3 digits the other blocks build. Localidade is only read
                        ' when that key is non-zero. CodigoPostalEncEdu below follows the same
                        ' rule with FK_CodigoPostal.
                        If Not IsDBNull(Tabela.Fields("ID_Codigo_Postal").Value) Then

                            ' A key of "0" is treated like no postal code: both
                            ' Morada_Codigo_Postal and Morada_Localidade keep their reset values.
                            If Tabela.Fields("ID_Codigo_Postal").Value.ToString <> "0" Then
                                Morada_Codigo_Postal = CLng(Tabela.Fields("ID_Codigo_Postal").Value)
                                Morada_Localidade = Tabela.Fields("Localidade").Value.ToString
                            End If
                        End If

                        Telemovel = Tabela.Fields("Telemovel").Value.ToString
                        Email = Tabela.Fields("EMAIL").Value.ToString

                        ' Fields("ID_Naturalidade") finds the Id_Naturalidade column because ADO
                        ' field lookup ignores case.
                        If Not IsDBNull(Tabela.Fields("ID_Naturalidade").Value) Then ID_Naturalidade = CLng(Tabela.Fields("ID_Naturalidade").Value)
                        If Not IsDBNull(Tabela.Fields("ID_Nacionalidade").Value) Then ID_Nacionalidade = CLng(Tabela.Fields("ID_Nacionalidade").Value)

                        ' EncEdu here is the Parentesco text from D_ParentescoMISI, not an M, P or
                        ' A code. No Select on EncEdu is applied: the guardian's phone and address
                        ' always come from D_EncarregadoEducacao.
                        EncEdu = Tabela.Fields("EncEdu").Value.ToString
                        NomeEnc = Tabela.Fields("NomeEnc").Value.ToString
                        ' The phone is D_EncarregadoEducacao.Telefone as it is, with no fallback
                        ' to another column.
                        TelefoneEnc = Tabela.Fields("TelefoneEnc").Value.ToString
                        MoradaEnc = Tabela.Fields("ResidenciaEnc").Value.ToString

                        ' A Null FK_CodigoPostal leaves CodigoPostalEncEdu at 0 and LocalidadeEnc
                        ' at Nothing.
                        If Not IsDBNull(Tabela.Fields("ID_Codigo_Postal_Enc").Value) Then

                            If Tabela.Fields("ID_Codigo_Postal_Enc").Value.ToString <> "0" Then
                                CodigoPostalEncEdu = CLng(Tabela.Fields("ID_Codigo_Postal_Enc").Value)
                                ' Unlike the local blocks, LocalidadeEnc is filled only when the
                                ' guardian key is non-zero.
                                LocalidadeEnc = Tabela.Fields("LocalidadeEnc").Value.ToString
                            End If
                        End If

                        pai = Tabela.Fields("PAI").Value.ToString
                        mae = Tabela.Fields("MAE").Value.ToString
                        NFiscalPAI = Tabela.Fields("NFiscalPAI").Value.ToString
                        NFiscalMAE = Tabela.Fields("NFiscalMAE").Value.ToString

                        Cod_Prc_Interno = "Não implementado ainda"
                        ' EscalaoASE comes from M_Matricula with no Apagado test, and the ausentar
                        ' flags stay False.
                        EscalaoAsE = Tabela.Fields("EscalaoASE").Value.ToString


                        ' The constructor receives the same 36 positions, with P as the regime and
                        ' the professional server's keys as postal codes.
                        Dim Aluno As New subclAluno(Turma_Ano, TurmaAluno, Est_Ensino, Cod_Prc_Interno, NumeroProcesso, NomeAluno, Nascimento, BI, NFiscal, BI_Validade, Morada, Morada_Codigo_Postal, Morada_Localidade, Telefone1, Telefone2, Telefone3, Telemovel, Email, Sexo, Regime_Ensino, ID_Naturalidade, ID_Nacionalidade, EncEdu, NomeEnc, TelefoneEnc, pai, mae, NFiscalPAI, NFiscalMAE, EscalaoAsE, id_ausentar, id_ausentaralmoco, id_ausentarultimo, CodigoPostalEncEdu, MoradaEnc, LocalidadeEnc)

                        ListaAlunos.Add(Aluno)

                        Tabela.MoveNext()
                        Number = Number + 1
                        ' The percentage is taken against this query's RecordCount.
                        Progresso = Number / Tabela.RecordCount * 100

                    End While

                End If

                Tabela.Close()

                ' Closing here leaves nothing for the Finally block to close on a successful run.
                DataBase.Close()


            End If

            '######################################################################
            '######################################################################

            ResultadoString = ""

            ' The school values come from the setup reads, so they are filled even when no regime
            ' block ran.
            Escola.Codigo_Escola = codigo_escola
            Escola.Nome_escola = nome_escola
            Escola.Mail_Escola = mail_escola


            ' The message is empty on success. An empty list gives this text but still returns a
            ' clAlunos with the school data.
            If ListaAlunos.Count = 0 Then

                ' This message is set only when the list is empty. Any student from any block
                ' leaves the message as "".
                ResultadoString = "Não existem alunos matriculados no presente ano lectivo!"

            End If

            ' The result bundles the message, the school data and every student appended by the
            ' blocks that ran.
            Dim Matriculas As New clAlunos(ResultadoString, Escola, ListaAlunos)

            ' Return still runs the Finally block, which only closes the connection if it is open.
            Return Matriculas

        Catch ex As Exception

            ' The error goes to Gera_Xml2 with the same caminho. The caller gets a clAlunos whose
            ' message holds the error text and stack trace, together with the students added
            ' before the failure. If the failure comes before the school data is copied into
            ' Escola, Escola keeps the empty values it was created with.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)

            ' The caller gets the same text that was passed to Gera_Xml2, message and stack trace
            ' together.
            ResultadoString = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace

            ' The list passed here holds every student appended before the failure, possibly from
            ' several queries.
            Dim Matriculas As New clAlunos(ResultadoString, Escola, ListaAlunos)

            Return Matriculas


        Finally
            ' Each block closes its own connection, so this matters when a failure left one open,
            ' such as an error inside a loop. Tabela is not touched here.
            If DataBase.State = ADODB.ObjectStateEnum.adStateOpen Then DataBase.Close()
        End Try


    End Function

#End Region

End Class
