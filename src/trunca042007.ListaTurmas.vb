' Builds the class list for one school, with a student total for each class, and returns it in a
' clTurmas together with the school's code, name and e-mail. It first reads the current school
' year from configServidor, and the sede establishment and school record from the Miretec
' database. The regime argument then picks the queries: regular or VOC classes followed by
' c1_Turmas classes (and, for R only, pre-school groups), Nocturno rows, or ENSPROF classes taken
' either from the Nocturno tables or from the MiretecProfissional catalog. For each class row a
' second query is run, and its RecordCount becomes the student total. The row becomes a
' subclTurmas with a cycle label derived from its year. School data pass through the class fields
' codigo_escola, nome_escola, mail_escola and tipo_escola, the loops report progress in the class
' field Progresso, and failures are logged with Gera_Xml2 and returned as error text instead of
' being thrown.
Imports ADODB
Imports ADOX
Imports System.Xml
Partial Public Class trunca042007


    ''' <summary>
    ''' ano and turma are optional filters, and regime selects the source: R for regular classes, V
    ''' for VOC/VOCS courses, N for NOCTURNO rows and P for ENSPROF classes. caminho is passed to
    ''' VerificaServidor, VerificaServidorProfissional and VerificaCredencial, and to Gera_Xml2 on
    ''' failure. A regime matching none of the four letters, in any case, adds no classes but still
    ''' returns the school data with an empty error string.
    ''' </summary>
    Public Function ListaTurmas_2_3_S_P_N(ByVal ano As String, ByVal turma As String, ByVal caminho As String, ByVal regime As String) As clTurmas
        Dim Conn As New Connection
        Dim Rs_A As New Recordset, Rs_m As New Recordset
        Dim Rs_e As New Recordset
        Dim str_rs As String, Escola As New clEscola("", "", "")
        ' Rows from every query of the chosen regime are appended here in the order the queries
        ' run. The Catch returns whatever had been added before the failure.
        Dim lista_Turmas As New List(Of subclTurmas)
        Dim str_ano_turma As String, str_turma_turma As String, str_id_estabelecimento As Long, str_totalidades As Integer
        ' In VB.NET all three names are declared Boolean and start as False. A loop that does not
        ' assign them passes on whatever an earlier loop of the same call left in them.
        Dim consultaWeb1, consultaWeb2, consultaWeb3 As Boolean
        ' ciclo is only reassigned inside the Select Case blocks. A year outside their cases keeps
        ' the previous row's label, or "" on the first row.
        Dim ciclo As String = ""
        ' An empty servidorprofissional sends regime P to the Nocturno tables on the main server
        ' instead of the MiretecProfissional catalog.
        Dim servidor As String = VerificaServidor(caminho)
        Dim servidorprofissional As String = VerificaServidorProfissional(caminho)
        Dim cmd As String
        ' The main connection targets catalog Miretec on servidor. The same Password and
        ' Utilizador lookups are used again for str_cn_prof and for the linked-server login in the
        ' P branch.
        Dim str_cn As String = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        str_cn = str_cn & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        str_cn = str_cn & "Initial Catalog=Miretec;Data Source=" & servidor
        Dim str_cn_prof As String = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        str_cn_prof = str_cn_prof & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        str_cn_prof = str_cn_prof & "Initial Catalog=MiretecProfissional;Data Source=" & servidorprofissional
        Try
            ' Everything from here on runs inside the Try. A failed Open, a missing row or a bad
            ' conversion therefore ends in the Catch, not in an exception for the caller.
            Conn.Open(str_cn)
            str_rs = ""
            ' Only the first configServidor row is read. Its anolectivo filters every later query
            ' by school year. An empty table makes Fields fail at EOF, and the call ends in the
            ' Catch.
            Rs_A.Open("select * from configServidor;", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            Dim ano_lectivo As Short = Rs_A.Fields("anolectivo").Value
            Rs_A.Close()
            ' The first Estabelecimentos row with sede=1 supplies Id_Escola. The N and P branches
            ' use it as the establishment id of every class they report.
            Rs_A.Open("select * from Estabelecimentos where sede=1;", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            Dim Id_Escola As Long
            Id_Escola = Rs_A.Fields("ID_Escola").Value
            Rs_A.Close()
            Rs_A.Open("select * from Escola;", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            'Guarda dados da escola para enviar para o objecto do xml
            codigo_escola = Rs_A.Fields("codigonovo").Value
            ' ToString turns a null name into "", and a null e-mail is replaced just below.
            ' codigo_escola and tipo_escola are assigned without such a guard.
            nome_escola = (Rs_A.Fields("escola").Value).ToString
            If Rs_A.Fields("email").Value Is DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = Rs_A.Fields("email").Value
            End If
            tipo_escola = Rs_A.Fields("ID_Tipo").Value
            Rs_A.Close()
            ' The Tipo designation is put in front of the school name with one space between: a
            ' school named N of a type designated T is reported as "T N".
            Rs_A.Open("select * from Tipo where id_tipo= " & tipo_escola & ";", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            nome_escola = (Rs_A.Fields("designaçao").Value).ToString & " " & nome_escola
            Rs_A.Close()
            Dim n As Integer
            ' UCase makes the regime test case-insensitive, so "r" and "R" take the same branch.
            If UCase(regime) = "R" Then
                Dim ano_integer As Integer
                ' ano is converted implicitly to Integer, and a non-numeric ano throws and ends in
                ' the Catch. Nothing or "" gives 0, which means no year filter.
                If Not String.IsNullOrEmpty(ano) Then ano_integer = ano Else ano_integer = 0
                str_rs = "SELECT ID_Turma, Ano, Turma, ConsultaWeb1, ConsultaWeb2, ConsultaWeb3, ID_Escola AS Id_Estabelecimento "
                str_rs = str_rs & "from Turmas INNER JOIN Estabelecimentos ON Turmas.Id_Estabelecimento=Estabelecimentos.Id_Estabelecimento "
                str_rs = str_rs & "Left Join Cursos on Cursos.Id_Curso_T=Turmas.id_curso "
                ' The four cases combine the optional filters, and single quotes in turma are
                ' doubled before it is embedded. A negative ano such as "-1" matches neither
                ' ano_integer > 0 nor = 0. It falls to the Else, so the turma filter is dropped as
                ' well and only the school year applies.
                If ano_integer > 0 And Not String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND " & "Ano = " & ano_integer & " AND Turma = '" & Replace(turma, "'", "''") & "' "
                ElseIf ano_integer > 0 And String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND Ano = " & ano_integer & " "
                ElseIf ano_integer = 0 And Not String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND Turma = '" & Replace(turma, "'", "''") & "' "
                Else
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " "
                End If
                ' Excludes VOC and VOCS courses but keeps classes with no course, whose TipoCurso
                ' is null through the Left Join. Branch V uses the opposite IN test, which drops
                ' null TipoCurso.
                str_rs = str_rs & "AND (TipoCurso not in ('VOC','VOCS') or TipoCurso is null) "
                str_rs = str_rs & "Order by Ano,Turma;"
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                n = 0
                ' The RecordCount test skips the loop for an empty result, and the loop itself
                ' stops at EOF.
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        ' The class total is the number of matric_ident rows for this ID_Turma
                        ' whose ID_Situacao is not null and is none of TR, EF, AM or NF. It is
                        ' read from RecordCount on the client-side cursor.
                        cmd = "select * from matric_ident  where (id_turma = " & Rs_A.Fields("id_Turma").Value & " And " & _
                                       "(((Matric_Ident.ID_Situacao)<>'TR' And (Matric_Ident.ID_Situacao)<>'EF' And (Matric_Ident.ID_Situacao)<>'AM' " & _
                                       "And (Matric_Ident.ID_Situacao)<>'NF') AND (Matric_Ident.ID_Situacao) Is not Null));"
                        Rs_m.Open(cmd, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                        ' An empty or null Turma is reported as "S\ Turma". IIf evaluates both
                        ' arms, and ToString on DBNull already gives "", so the first test alone
                        ' catches null.
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        ' ID_Estabelecimento is the ID_Escola alias from the join, and null
                        ' becomes 0.
                        str_id_estabelecimento = IIf(IsDBNull(Rs_A.Fields("ID_Estabelecimento").Value), 0, Rs_A.Fields("ID_Estabelecimento").Value)
                        str_totalidades = Rs_m.RecordCount
                        ' The three flags are copied from the Turmas row. A null value cannot
                        ' convert to Boolean and would end in the Catch.
                        consultaWeb1 = Rs_A.Fields("ConsultaWeb1").Value
                        consultaWeb2 = Rs_A.Fields("ConsultaWeb2").Value
                        consultaWeb3 = Rs_A.Fields("ConsultaWeb3").Value
                        Rs_m.Close()
                        ' This first loop counts n but, unlike the loops that follow, never
                        ' updates Progresso.
                        n = n + 1
                        ' Maps the year to a cycle label: 1-4 give "1", 5-6 give "2", 7-9 give
                        ' "3", 10-12 give "S", 91 gives "Sem Ciclo" and 0 gives "Pré". For
                        ' example, Ano 7 gives "3". CInt throws on a non-numeric year. Every later
                        ' loop uses the same table.
                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        ' Constructor argument order: year, class label, cycle, student total,
                        ' establishment id, then the three consultation flags.
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop
                End If
                Rs_A.Close()
                ' Second pass of regime R. It lists every c1_Turmas class of the school year,
                ' whatever ano and turma are, joined to c1_Estabelecimentos on
                ' ID_Estab_Ensino_Ano.
                str_rs = "SELECT ID_Turma, Ano, Turma, Id_Escola AS ID_Estabelecimento from c1_Turmas INNER JOIN c1_Estabelecimentos ON C1_Turmas.ID_Estab_Ensino_Ano=C1_Estabelecimentos.Id_Estab_Ensino_Ano "
                str_rs = str_rs & "where Ano_Lectivo=" & ano_lectivo
                str_rs = str_rs & " Order by Ano,Turma;"
                ' Once set, adUseClient stays on Rs_A for every later open in this call.
                Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                ' n restarts at 0, so Progresso follows this loop alone, rising from
                ' 100/RecordCount to 100.
                n = 0
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        ' This total also comes from matric_ident, keyed by the c1_Turmas
                        ' ID_Turma. Unlike the first loop, it also counts rows whose ID_Situacao
                        ' is null, while still excluding TR, EF, AM and NF.
                        Rs_m.Open("select * from matric_ident where (id_turma = " & Rs_A.Fields("id_Turma").Value & " And " & _
                                       "(((Matric_Ident.ID_Situacao)<>'TR' And (Matric_Ident.ID_Situacao)<>'EF' And (Matric_Ident.ID_Situacao)<>'AM' " & _
                                       "And (Matric_Ident.ID_Situacao)<>'NF') Or (Matric_Ident.ID_Situacao) Is Null));", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                        str_id_estabelecimento = IIf(IsDBNull(Rs_A.Fields("ID_Estabelecimento").Value), 0, Rs_A.Fields("ID_Estabelecimento").Value)
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        str_totalidades = Rs_m.RecordCount
                        ' c1_Turmas rows have no flag columns, so all three flags are set True for
                        ' these classes.
                        consultaWeb1 = True
                        consultaWeb2 = True
                        consultaWeb3 = True
                        Rs_m.Close()
                        n = n + 1
                        ' Progresso is the percentage of rows done. The 3rd of 12 rows gives
                        ' (3/12)*100 = 25. Because / is floating-point division, the last row
                        ' yields exactly 100.
                        Progresso = (n / Rs_A.RecordCount) * 100

                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop

                End If
                Rs_A.Close()
                ' Third pass, run only in regime R. It lists pre-school groups of the school year,
                ' each labelled Grupo + ' - ' + Classe, with no ano or turma filter.
                str_rs = "SELECT c1_Pre_Grupos.ID_Grupo, c1_Pre_Grupos.Grupo + ' - ' + c1_Pre_Classes.Classe as Turma, C1_Estabelecimentos.ID_Escola AS ID_Estabelecimento "
                str_rs = str_rs & "FROM c1_Pre_Classes INNER JOIN c1_Pre_Grupos ON c1_Pre_Classes.ID_Classe = c1_Pre_Grupos.ID_Classe INNER JOIN c1_Estabelecimentos on C1_Pre_Classes.ID_Estab_Ensino_Ano=c1_Estabelecimentos.Id_Estab_Ensino_Ano "
                str_rs = str_rs & "where c1_Pre_Classes.AnoLectivo=" & ano_lectivo
                str_rs = str_rs & " Order by c1_Pre_Grupos.Grupo,c1_Pre_Classes.Classe;"
                Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                n = 0
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        ' A group's total is the number of its c1_matric_ident rows with
                        ' ID_Situacao 1 or null.
                        Rs_m.Open("select * from c1_matric_ident where (id_grupo = " & Rs_A.Fields("id_grupo").Value & " And " & _
                                       "(((c1_Matric_Ident.ID_Situacao)=1) Or (c1_Matric_Ident.ID_Situacao) Is Null));", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        ' Every group is reported as year "0", which the cycle table turns into
                        ' "Pré".
                        str_ano_turma = "0"
                        str_id_estabelecimento = IIf(IsDBNull(Rs_A.Fields("ID_Estabelecimento").Value), 0, Rs_A.Fields("ID_Estabelecimento").Value)
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        str_totalidades = Rs_m.RecordCount
                        Rs_m.Close()
                        n = n + 1
                        Progresso = (n / Rs_A.RecordCount) * 100

                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        ' The flags are not assigned in this loop. They are True if the c1_Turmas
                        ' loop had any rows, otherwise the last Turmas row's values, otherwise
                        ' False.
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop
                End If
                Rs_A.Close()
            ElseIf UCase(regime) = "N" Then
                Dim ano_escolar As String
                ' ano stays a string here, and "" or "0" means no Ciclo filter. VB compares
                ' Nothing as equal to "", so a Nothing turma adds no class filter either.
                If Not IsNothing(ano) Then
                    ano_escolar = ano
                Else
                    ano_escolar = ""
                End If
                ' Groups Nocturno rows into one row per Ciclo, Turma, school year, Sistema and
                ' flag set. Ciclo is aliased as Ano and later passed through the cycle table as if
                ' it were a school year.
                str_rs = "SELECT Nocturno.Ciclo AS Ano, Nocturno.Turma, Nocturno.Sistema, Nocturno_Turmas.ConsultaWeb1, Nocturno_Turmas.ConsultaWeb2, Nocturno_Turmas.ConsultaWeb3 "
                str_rs = str_rs & "From Nocturno INNER JOIN Nocturno_Turmas ON Nocturno.ID_Turma = Nocturno_Turmas.ID_Turma "
                str_rs = str_rs & "GROUP BY Nocturno.Ciclo, Nocturno.Turma, Nocturno.AnoLectivo, Nocturno.Sistema, Nocturno_Turmas.ConsultaWeb1, Nocturno_Turmas.ConsultaWeb2, Nocturno_Turmas.ConsultaWeb3 "
                ' The filters sit in HAVING because the query is grouped. Every case keeps Sistema
                ' = 'NOCTURNO' and the current school year.
                If ano_escolar <> "" And turma <> "" And ano_escolar <> "0" Then
                    str_rs = str_rs & "Having Nocturno.Sistema = 'NOCTURNO' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Nocturno.Ciclo = '" & Replace(ano_escolar, "'", "''") & "' AND Nocturno.Turma = '" & Replace(turma, "'", "''") & "' "
                ElseIf ano_escolar <> "" And ano_escolar <> "0" Then
                    str_rs = str_rs & "Having Nocturno.Sistema = 'NOCTURNO' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Nocturno.Ciclo = '" & Replace(ano_escolar, "'", "''") & "' "
                ElseIf turma <> "" Then
                    str_rs = str_rs & "Having Nocturno.Sistema = 'NOCTURNO' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Nocturno.Turma = '" & Replace(turma, "'", "''") & "' "
                Else
                    str_rs = str_rs & "Having Nocturno.Sistema = 'NOCTURNO' AND Nocturno.AnoLectivo=" & ano_lectivo & " "
                End If
                str_rs = str_rs & "ORDER BY Nocturno.Ciclo, Nocturno.Turma;"
                Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                n = 0
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        ' The count groups by Ciclo, Sistema, Turma, year and Numero but filters
                        ' only by class name, year and system. RecordCount is therefore the number
                        ' of distinct (Ciclo, Numero) pairs for that class name across all Ciclo
                        ' values.
                        str_rs = "SELECT Nocturno.Ciclo, Nocturno.Sistema, Nocturno.Turma, Nocturno.Numero "
                        str_rs = str_rs & "From Nocturno "
                        str_rs = str_rs & "GROUP BY Nocturno.Ciclo, Nocturno.Sistema, Nocturno.Turma, Nocturno.AnoLectivo, Nocturno.Numero "
                        str_rs = str_rs & "Having (((Nocturno.Turma) = '" & Replace((IIf(Not IsDBNull(Rs_A.Fields("Turma").Value), Rs_A.Fields("Turma").Value, "")).ToString, "'", "''") & "') And " & _
                                  "((Nocturno.AnoLectivo) = " & ano_lectivo & ") AND Nocturno.Sistema='NOCTURNO') "
                        str_rs = str_rs & "ORDER BY Nocturno.Ciclo, Nocturno.Turma;"
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        Rs_m.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                        ' Nocturno rows carry no establishment, so the sede school's Id_Escola
                        ' from the start of the call is used.
                        str_id_estabelecimento = Id_Escola
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        str_totalidades = Rs_m.RecordCount
                        consultaWeb1 = Rs_A.Fields("ConsultaWeb1").Value
                        consultaWeb2 = Rs_A.Fields("ConsultaWeb2").Value
                        consultaWeb3 = Rs_A.Fields("ConsultaWeb3").Value
                        Rs_m.Close()
                        n = n + 1
                        Progresso = (n / Rs_A.RecordCount) * 100
                        ' Ciclo must hold an integer string for CInt. It is read as a year, so a
                        ' Ciclo of "3" yields ciclo "1".
                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop
                End If
                Rs_A.Close()

            ElseIf UCase(regime) = "V" Then
                ' Regime V repeats regime R's first two passes with the course test inverted. The
                ' pre-school pass is not run.
                Dim ano_integer As Integer
                If Not String.IsNullOrEmpty(ano) Then ano_integer = ano Else ano_integer = 0
                str_rs = "SELECT ID_Turma, Ano, Turma, ConsultaWeb1, ConsultaWeb2, ConsultaWeb3, ID_Escola AS Id_Estabelecimento "
                str_rs = str_rs & "from Turmas INNER JOIN Estabelecimentos ON Turmas.Id_Estabelecimento=Estabelecimentos.Id_Estabelecimento "
                str_rs = str_rs & "Left Join Cursos on Cursos.Id_Curso_T=Turmas.id_curso "
                If ano_integer > 0 And Not String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND " & "Ano = " & ano_integer & " AND Turma = '" & Replace(turma, "'", "''") & "' "
                ElseIf ano_integer > 0 And String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND Ano = " & ano_integer & " "
                ElseIf ano_integer = 0 And Not String.IsNullOrEmpty(turma) Then
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " AND Turma = '" & Replace(turma, "'", "''") & "' "
                Else
                    str_rs = str_rs & "where AnoLectivo=" & ano_lectivo & " "
                End If
                ' Only VOC and VOCS courses are kept. A class with no course is dropped, because
                ' IN is not true for null.
                str_rs = str_rs & "AND (TipoCurso in ('VOC','VOCS')) "
                str_rs = str_rs & "Order by Ano,Turma;"
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                n = 0
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        Dim CMD1 As String = "select * from matric_ident  where (id_turma = " & Rs_A.Fields("id_Turma").Value & " And " & _
                                       "(((Matric_Ident.ID_Situacao)<>'TR' And (Matric_Ident.ID_Situacao)<>'EF' And (Matric_Ident.ID_Situacao)<>'AM' " & _
                                       "And (Matric_Ident.ID_Situacao)<>'NF') AND (Matric_Ident.ID_Situacao) Is not Null));"
                        Rs_m.Open(CMD1, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        str_id_estabelecimento = IIf(IsDBNull(Rs_A.Fields("ID_Estabelecimento").Value), 0, Rs_A.Fields("ID_Estabelecimento").Value)
                        str_totalidades = Rs_m.RecordCount
                        consultaWeb1 = Rs_A.Fields("ConsultaWeb1").Value
                        consultaWeb2 = Rs_A.Fields("ConsultaWeb2").Value
                        consultaWeb3 = Rs_A.Fields("ConsultaWeb3").Value
                        Rs_m.Close()
                        n = n + 1

                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop
                End If
                Rs_A.Close()
                ' As in regime R, every c1_Turmas class of the year is appended after the VOC
                ' classes, regardless of ano and turma, with all flags True.
                str_rs = "SELECT ID_Turma, Ano, Turma, Id_Escola AS ID_Estabelecimento from c1_Turmas INNER JOIN c1_Estabelecimentos ON C1_Turmas.ID_Estab_Ensino_Ano=C1_Estabelecimentos.Id_Estab_Ensino_Ano "
                str_rs = str_rs & "where Ano_Lectivo=" & ano_lectivo
                str_rs = str_rs & " Order by Ano,Turma;"
                Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                n = 0
                If Rs_A.RecordCount > 0 Then
                    Do While Not Rs_A.EOF = True
                        Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                        Rs_m.Open("select * from matric_ident where (id_turma = " & Rs_A.Fields("id_Turma").Value & " And " & _
                                       "(((Matric_Ident.ID_Situacao)<>'TR' And (Matric_Ident.ID_Situacao)<>'EF' And (Matric_Ident.ID_Situacao)<>'AM' " & _
                                       "And (Matric_Ident.ID_Situacao)<>'NF') Or (Matric_Ident.ID_Situacao) Is Null));", Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                        str_id_estabelecimento = IIf(IsDBNull(Rs_A.Fields("ID_Estabelecimento").Value), 0, Rs_A.Fields("ID_Estabelecimento").Value)
                        str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                        str_totalidades = Rs_m.RecordCount
                        consultaWeb1 = True
                        consultaWeb2 = True
                        consultaWeb3 = True
                        Rs_m.Close()
                        n = n + 1
                        Progresso = (n / Rs_A.RecordCount) * 100

                        Select Case CInt(str_ano_turma)
                            Case 1, 2, 3, 4
                                ciclo = "1"
                            Case 5, 6
                                ciclo = "2"
                            Case 7, 8, 9
                                ciclo = "3"
                            Case 10, 11, 12
                                ciclo = "S"
                            Case 91
                                ciclo = "Sem Ciclo"
                            Case 0
                                ciclo = "Pré"
                        End Select
                        Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                        lista_Turmas.Add(subturmas)
                        Rs_A.MoveNext()
                    Loop

                End If
                Rs_A.Close()
            ElseIf UCase(regime) = "P" Then
                ' With no professional server configured, ENSPROF classes are read from the
                ' Nocturno tables of the Miretec database.
                If servidorprofissional = "" Then
                    Dim ano_escolar As String
                    If Not IsNothing(ano) Then
                        ano_escolar = ano
                    Else
                        ano_escolar = ""
                    End If
                    ' Ano is derived per student from NocturnoIdent. It is 10 when AnoLectivo1 is
                    ' the current year, 11 when AnoLectivo2 is, and otherwise 12.
                    str_rs = "SELECT case when (NocturnoIdent.AnoLectivo1) = " & ano_lectivo & " then 10 else " & _
                            "case when (NocturnoIdent.AnoLectivo2)=" & ano_lectivo & " then 11 else 12 " & _
                            "end end as Ano, Nocturno.Turma, Nocturno.Sistema, Nocturno_Turmas.ConsultaWeb1, Nocturno_Turmas.ConsultaWeb2, Nocturno_Turmas.ConsultaWeb3 "
                    str_rs = str_rs & "From Nocturno INNER JOIN Nocturno_Turmas ON Nocturno.ID_Turma = Nocturno_Turmas.ID_Turma "
                    str_rs = str_rs & "INNER JOIN NocturnoIdent ON Nocturno.NUMERO = NocturnoIdent.Numero "
                    ' A row is kept only when its offer age plus 10 equals that derived year. For
                    ' example, an offer started one year before the class's AnoLectivo gives 1 +
                    ' 10 = 11, which matches students whose AnoLectivo2 is the current year. The
                    ' next condition limits offers to ages 0, 1 and 2.
                    str_rs = str_rs & "WHERE Nocturno_turmas.AnoLectivo- Nocturno_turmas.AnoLectivoOferta+10 = (CASE WHEN (NocturnoIdent.AnoLectivo1) = " & ano_lectivo & " THEN 10 ELSE "
                    str_rs = str_rs & "CASE WHEN (NocturnoIdent.AnoLectivo2) = " & ano_lectivo & " THEN 11 ELSE 12 END END) "
                    str_rs = str_rs & "and Nocturno_turmas.AnoLectivoOferta in (Nocturno_turmas.AnoLectivo-2, Nocturno_turmas.AnoLectivo-1,Nocturno_turmas.AnoLectivo) "
                    ' GROUP BY repeats the whole CASE because SQL Server does not accept the Ano
                    ' alias there.
                    str_rs = str_rs & "GROUP BY case when (NocturnoIdent.AnoLectivo1) = " & ano_lectivo & " then 10 else " & _
                            "case when (NocturnoIdent.AnoLectivo2)=" & ano_lectivo & " then 11 else 12 " & _
                            "end end, Nocturno.Turma, Nocturno.AnoLectivo, Nocturno.Sistema, Nocturno_Turmas.ConsultaWeb1, Nocturno_Turmas.ConsultaWeb2, Nocturno_Turmas.ConsultaWeb3 "
                    'Buscar por ano_escolar e turma
                    If ano_escolar <> "" And turma <> "" And ano_escolar <> "0" Then
                        ' The year filter compares Max(Ciclo) with ano_escolar rather than the
                        ' derived Ano.
                        str_rs = str_rs & "Having Nocturno.Sistema = 'ENSPROF' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Max(Ciclo) = '" & Replace(ano_escolar, "'", "''") & "' AND Nocturno.Turma = '" & Replace(turma, "'", "''") & "' "
                    ElseIf ano_escolar <> "" And ano_escolar <> "0" Then
                        str_rs = str_rs & "Having Nocturno.Sistema = 'ENSPROF' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Max(Ciclo) = '" & Replace(ano_escolar, "'", "''") & "' "
                    ElseIf turma <> "" Then
                        str_rs = str_rs & "Having Nocturno.Sistema = 'ENSPROF' AND Nocturno.AnoLectivo=" & ano_lectivo & " AND Nocturno.Turma = '" & Replace(turma, "'", "''") & "' "
                    Else
                        str_rs = str_rs & "Having Nocturno.Sistema = 'ENSPROF' AND Nocturno.AnoLectivo=" & ano_lectivo & " "
                    End If
                    ' ORDER BY can use the Ano alias, unlike GROUP BY above.
                    str_rs = str_rs & "ORDER BY Ano, Nocturno.Turma;"
                    Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                    Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                    n = 0
                    If Rs_A.RecordCount > 0 Then
                        Do While Not Rs_A.EOF = True
                            str_rs = "SELECT Nocturno.Ciclo, Nocturno.Sistema, Nocturno.Turma, Nocturno.Numero "
                            str_rs = str_rs & "From Nocturno "
                            str_rs = str_rs & "GROUP BY Nocturno.Ciclo, Nocturno.Sistema, Nocturno.Turma, Nocturno.AnoLectivo, Nocturno.Numero "
                            ' Same per-class count as in regime N, restricted to Sistema
                            ' 'ENSPROF'.
                            str_rs = str_rs & "Having (((Nocturno.Turma) = '" & Replace((IIf(Not IsDBNull(Rs_A.Fields("Turma").Value), Rs_A.Fields("Turma").Value, "")).ToString, "'", "''") & "') And " & _
                                      "((Nocturno.AnoLectivo) = " & ano_lectivo & ") AND Nocturno.Sistema='ENSPROF') "
                            str_rs = str_rs & "ORDER BY Nocturno.Ciclo, Nocturno.Turma;"
                            Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                            Rs_m.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                            ' Ano here is always the computed 10, 11 or 12, so every class on this
                            ' path gets ciclo "S".
                            str_ano_turma = (Rs_A.Fields("Ano").Value).ToString
                            str_id_estabelecimento = Id_Escola
                            str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                            str_totalidades = Rs_m.RecordCount
                            consultaWeb1 = Rs_A.Fields("ConsultaWeb1").Value
                            consultaWeb2 = Rs_A.Fields("ConsultaWeb2").Value
                            consultaWeb3 = Rs_A.Fields("ConsultaWeb3").Value
                            Rs_m.Close()
                            n = n + 1
                            Progresso = (n / Rs_A.RecordCount) * 100
                            Select Case CInt(str_ano_turma)
                                Case 1, 2, 3, 4
                                    ciclo = "1"
                                Case 5, 6
                                    ciclo = "2"
                                Case 7, 8, 9
                                    ciclo = "3"
                                Case 10, 11, 12
                                    ciclo = "S"
                                Case 91
                                    ciclo = "Sem Ciclo"
                                Case 0
                                    ciclo = "Pré"
                            End Select
                            Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                            lista_Turmas.Add(subturmas)
                            Rs_A.MoveNext()
                        Loop
                    End If
                    Rs_A.Close()
                    'Por agora só é preciso identirifcar o ano escolar e a turma o resto nao existiu
                Else

                    ' When the professional server differs from the main one, the main server gets
                    ' a linked server of that name. Any existing one is dropped together with its
                    ' logins and then added again. The Utilizador credential serves as both local
                    ' and remote login, and the Password credential as the remote password.
                    If servidor <> servidorprofissional Then
                        Dim cmd_ As String
                        cmd_ = "IF EXISTS (SELECT name FROM sys.servers WHERE (server_id != 0) AND [name] ='" & Replace(servidorprofissional, "'", "''") & "') "
                        cmd_ = cmd_ & "   BEGIN "
                        cmd_ = cmd_ & "   EXEC sp_dropserver '" & Replace(servidorprofissional, "'", "''") & "', 'droplogins' "
                        cmd_ = cmd_ & "   END "
                        cmd_ = cmd_ & "EXEC sp_addlinkedserver '" & Replace(servidorprofissional, "'", "''") & "'"
                        cmd_ = cmd_ & "EXEC sp_addlinkedsrvlogin  '" & Replace(servidorprofissional, "'", "''") & "', 'false', '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "',  '" & Replace(VerificaCredencial(caminho, "Utilizador", "Trunca"), "'", "''") & "', '" & Replace(VerificaCredencial(caminho, "Password", ""), "'", "''") & "'"
                        ' Locking on the type object serialises this drop-and-add across
                        ' concurrent calls in the process. A second call therefore cannot drop a
                        ' linked server that another call has just added.
                        SyncLock GetType(trunca042007)
                            Conn.Execute(cmd_)
                        End SyncLock
                    End If

                    ' Conn is closed and reopened on the MiretecProfissional catalog of
                    ' servidorprofissional. The Finally closes whichever connection is open at
                    ' that point.
                    Conn.Close()
                    str_cn_prof = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
                    str_cn_prof = str_cn_prof & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
                    str_cn_prof = str_cn_prof & "Initial Catalog=MiretecProfissional;Data Source=" & servidorprofissional
                    Conn.Open(str_cn_prof)
                    ' One row per curricular year and class Designacao in the active school year
                    ' (D_AnoLectivo.Activo=1), reached through the class's curricular offers.
                    str_rs = "SELECT C_DistribuicaoCurricular.Ano AS Ano, M_Turma.Designacao AS Turma "
                    str_rs = str_rs & "FROM (M_OfertaCurricular INNER JOIN (M_Turma INNER JOIN D_AnoLectivo ON M_Turma.AnoLectivo = D_AnoLectivo.Ano) ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma) INNER JOIN C_DistribuicaoCurricular ON M_OfertaCurricular.FK_DistribuicaoCurricular = C_DistribuicaoCurricular.PK_DistribuicaoCurricular "
                    str_rs = str_rs & "GROUP BY C_DistribuicaoCurricular.Ano, M_Turma.Designacao, D_AnoLectivo.Activo "
                    ' ano is shifted down by 9 to match C_DistribuicaoCurricular.Ano, as the results
                    ' report it shifted up: "10" is sent as "1". A Nothing ano compares equal to "",
                    ' so it applies no year filter.
                    If ano <> "" And turma <> "" And ano <> "0" Then
                        ' CInt(ano) throws on a non-numeric ano and the call ends in the Catch.
                        ' For example, ano "11" filters on curricular year '2'.
                        str_rs = str_rs & "Having D_AnoLectivo.Activo=1 AND C_DistribuicaoCurricular.Ano = '" & CType(CInt(ano) - 9, String) & "'  AND M_Turma.Designacao = '" & Replace(turma, "'", "''") & "' "
                    ElseIf ano <> "" And ano <> "0" Then
                        str_rs = str_rs & "Having D_AnoLectivo.Activo=1 AND C_DistribuicaoCurricular.Ano = '" & CType(CInt(ano) - 9, String) & "' "
                    ElseIf turma <> "" Then 'Ano vazio e turma preenchidos
                        str_rs = str_rs & "Having D_AnoLectivo.Activo=1 AND M_Turma.Designacao = '" & Replace(turma, "'", "''") & "' "
                    Else
                        str_rs = str_rs & "Having D_AnoLectivo.Activo=1 "
                    End If
                    str_rs = str_rs & "ORDER BY C_DistribuicaoCurricular.Ano, M_Turma.Designacao;"
                    Rs_A.CursorLocation = CursorLocationEnum.adUseClient
                    Rs_A.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                    n = 0
                    If Rs_A.RecordCount > 0 Then
                        Do While Not Rs_A.EOF = True
                            ' Grouping by Designacao, Activo and FK_Aluno gives one row per
                            ' student enrolled through any offer shift of a class with this
                            ' Designacao in the active year. RecordCount is therefore the number
                            ' of distinct students.
                            str_rs = "SELECT M_Turma.Designacao as Turma, M_Matricula.FK_Aluno "
                            str_rs = str_rs & "FROM (((M_LinhaMatricula INNER JOIN M_Matricula ON M_LinhaMatricula.FK_Matricula = M_Matricula.PK_Matricula) INNER JOIN M_OfertaTurno ON M_LinhaMatricula.FK_OfertaTurno = M_OfertaTurno.PK_OfertaTurno) INNER JOIN M_OfertaCurricular AS M_OfertaCurricular_1 ON M_OfertaTurno.FK_OfertaCurricular = M_OfertaCurricular_1.PK_OfertaCurricular) INNER JOIN (M_Turma INNER JOIN D_AnoLectivo ON M_Turma.AnoLectivo = D_AnoLectivo.Ano) ON M_OfertaCurricular_1.FK_Turma = M_Turma.PK_Turma "
                            str_rs = str_rs & "GROUP BY M_Turma.Designacao, D_AnoLectivo.Activo, M_Matricula.FK_Aluno "
                            str_rs = str_rs & "HAVING (((M_Turma.Designacao)='" & Replace((IIf(Not IsDBNull(Rs_A.Fields("Turma").Value), Rs_A.Fields("Turma").Value, "")).ToString, "'", "''") & "') AND ((D_AnoLectivo.Activo)=1)); "
                            Rs_m.CursorLocation = CursorLocationEnum.adUseClient
                            Rs_m.Open(str_rs, Conn, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                            ' Curricular year 1 becomes "10", which the cycle table maps to "S".
                            str_ano_turma = (CInt(Rs_A.Fields("Ano").Value) + 9).ToString
                            ' The professional catalog supplies no establishment here, so the sede
                            ' school's Id_Escola is used.
                            str_id_estabelecimento = Id_Escola
                            str_turma_turma = IIf((Rs_A.Fields("Turma").Value).ToString = "" Or IsDBNull(Rs_A.Fields("turma").Value), "S\ Turma", Rs_A.Fields("Turma").Value).ToString
                            str_totalidades = Rs_m.RecordCount
                            Rs_m.Close()
                            n = n + 1
                            Progresso = (n / Rs_A.RecordCount) * 100
                            Select Case CInt(str_ano_turma)
                                Case 1, 2, 3, 4
                                    ciclo = "1"
                                Case 5, 6
                                    ciclo = "2"
                                Case 7, 8, 9
                                    ciclo = "3"
                                Case 10, 11, 12
                                    ciclo = "S"
                                Case 91
                                    ciclo = "Sem Ciclo"
                                Case 0
                                    ciclo = "Pré"
                            End Select
                            ' The flags are never assigned on this path, so they stay False.
                            Dim subturmas As New subclTurmas(str_ano_turma, str_turma_turma, ciclo, str_totalidades, str_id_estabelecimento, consultaWeb1, consultaWeb2, consultaWeb3)
                            lista_Turmas.Add(subturmas)
                            Rs_A.MoveNext()
                        Loop
                    End If
                    Rs_A.Close()
                End If

            End If
            ' An empty error string in the result marks success.
            Dim str_erro As String = ""
            ' The code, name and e-mail are copied into Escola only on success. A result built in the
            ' Catch keeps the empty strings from the constructor.
            Escola.Codigo_Escola = codigo_escola
            Escola.Nome_escola = nome_escola
            Escola.Mail_Escola = mail_escola
            Dim objTurmas As New clTurmas(str_erro, Escola, lista_Turmas)
            Return objTurmas
        Catch ex As Exception
            ' The message and stack trace are logged through Gera_Xml2 and returned inside the
            ' result with the same text, so the caller receives no exception.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Dim str_erro As String = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace
            ' lista_Turmas holds the rows added before the failure, so an error result can still
            ' carry a partial list.
            Dim objTurmas As New clTurmas(str_erro, Escola, lista_Turmas)
            Return objTurmas
        Finally
            ' Only Conn is closed here. In the P branch it may be the MiretecProfissional
            ' connection instead of the Miretec one, depending on how far the call got.
            If Conn.State = ObjectStateEnum.adStateOpen Then Conn.Close()
        End Try
    End Function



End Class
