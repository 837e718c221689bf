' These routines support a school records class, and they share one ADODB connection, cnn1. One
' routine totals a night-course student's absences per subject and period using session temp
' tables. Others check for database objects through the ADOX catalog, maintain a 1-based list of
' alínea codes with descriptions, pick the exam call with the best grade, and compute a final
' grade using a shared half-up rounding helper. The last one builds a version string from the
' Escola and VersaoServidor tables and checks license keys against it. Every routine catches its
' own exceptions, sends the message and stack trace to Gera_Xml2 at the path in caminho, and
' returns a neutral value instead of rethrowing.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports ADOX
Imports System.xml

Partial Public Class trunca042007

    ''' <summary>
    ''' Works entirely in # temp tables, which live for the session of cnn1, so later queries must
    ''' use that same connection. The method expects none of these tables to exist yet on cnn1, and
    ''' it does not drop them, so the caller can read #TotaisFaltas afterwards. The steps run in
    ''' order: load the night-course marker, copy the student's absences, count them by code, then
    ''' fold the counts into totals.
    ''' </summary>
    Private Sub total_faltas_alunoNocturno(ByRef Aluno As Long, ByRef ano_lectivo As Integer, ByRef cnn1 As ADODB.Connection, ByRef caminho As String)
        Dim RsNocturno As ADODB.Recordset = New ADODB.Recordset
        Dim RsNocturnoInsert As ADODB.Recordset = New ADODB.Recordset
        Dim SQL As String
        Dim SqlInsert As String
        Try
            ' #Nocturno acts as a filter, because the INNER JOIN further down only yields rows
            ' when this student and year were copied into it.
            SQL = "create table #Nocturno("
            SQL = SQL & "AnoLectivo integer not null,"
            SQL = SQL & "Numero integer not null)"

            cnn1.Execute(SQL)

            SQL = "create table #Faltas_temp("
            SQL = SQL & "Ano_Lectivo integer not null,"
            SQL = SQL & "N_Aluno integer not null,"
            SQL = SQL & "id_disciplina varchar(50) not null,"
            SQL = SQL & "id_Faltas integer not null,"
            SQL = SQL & "Falta varchar(3),"
            SQL = SQL & "Hora varchar(3),"
            SQL = SQL & "Periodo integer,"
            SQL = SQL & "Data datetime,"
            SQL = SQL & "Dia datetime "
            SQL = SQL & ")"
            cnn1.Execute(SQL)

            SQL = "create table #TotaisFaltas("
            SQL = SQL & "Ano_Lectivo integer not null,"
            SQL = SQL & "Periodo integer, "
            SQL = SQL & "N_Aluno integer not null,"
            SQL = SQL & "id_disciplina varchar(50) not null,"
            SQL = SQL & "Falta_I integer,"
            SQL = SQL & "Falta_J integer,"
            SQL = SQL & ")"
            cnn1.Execute(SQL)

            SQL = "create table #Faltas_Cruzada("
            SQL = SQL & "N_ALUNO integer, "
            SQL = SQL & "id_disciplina varchar(50), "
            SQL = SQL & "Ano_lectivo integer, "
            SQL = SQL & "Periodo integer, "
            SQL = SQL & "I integer, "
            SQL = SQL & "J integer,"
            SQL = SQL & "M integer,"
            SQL = SQL & "D integer)"
            cnn1.Execute(SQL)

            RsNocturnoInsert.CursorLocation = CursorLocationEnum.adUseClient
            RsNocturno.CursorLocation = CursorLocationEnum.adUseClient

            ' The GROUP BY with HAVING collapses duplicate Nocturno rows, so #Nocturno receives at
            ' most one row per year and number.
            SQL = "SELECT Nocturno.AnoLectivo, Nocturno.Numero "
            SQL = SQL & "From Nocturno "
            SQL = SQL & "GROUP BY Nocturno.AnoLectivo, Nocturno.Numero "
            SQL = SQL & "HAVING (((Nocturno.AnoLectivo)=" & Trim(ano_lectivo) & ") AND ((Nocturno.Numero)=" & Trim(Aluno) & "));"

            RsNocturnoInsert.Open("#Nocturno", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)

            RsNocturno.Open(SQL, cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            ' RecordCount is meaningful here because the cursor is client-side. If the count is
            ' zero, #Nocturno stays empty and both result tables end up with no rows.
            If RsNocturno.RecordCount > 0 Then
                Do While Not RsNocturno.EOF
                    RsNocturnoInsert.AddNew()
                    RsNocturnoInsert.Fields("AnoLectivo").Value = RsNocturno.Fields("AnoLectivo").Value
                    RsNocturnoInsert.Fields("Numero").Value = RsNocturno.Fields("Numero").Value
                    RsNocturnoInsert.Update()
                    RsNocturno.MoveNext()
                Loop
            End If

            RsNocturnoInsert.Close()
            RsNocturno.Close()

            RsNocturnoInsert.CursorLocation = CursorLocationEnum.adUseClient

            ' Copies every Faltas row for this student and year into #Faltas_temp, so the
            ' aggregate below reads only the temp copy.
            SQL = "SELECT * From Faltas "
            SQL = SQL & "WHERE (ANO_LECTIVO =" & ano_lectivo & " AND N_Aluno=" & Aluno & ");"

            ' A forward-only, read-only cursor is enough, because the source rows are read once in
            ' order.
            RsNocturno.Open(SQL, cnn1, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdText)

            RsNocturnoInsert.Open("#Faltas_temp", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)

            ' Rows are added without a per-row Update, and UpdateBatch after the loop sends the
            ' pending changes to #Faltas_temp.
            Do While Not RsNocturno.EOF
                RsNocturnoInsert.AddNew()
                RsNocturnoInsert.Fields("ANO_LECTIVO").Value = RsNocturno.Fields("ANO_LECTIVO").Value
                RsNocturnoInsert.Fields("N_Aluno").Value = RsNocturno.Fields("N_Aluno").Value
                RsNocturnoInsert.Fields("id_disciplina").Value = RsNocturno.Fields("id_disciplina").Value
                RsNocturnoInsert.Fields("id_Faltas").Value = RsNocturno.Fields("id_faltas").Value
                RsNocturnoInsert.Fields("Falta").Value = RsNocturno.Fields("Falta").Value
                RsNocturnoInsert.Fields("Hora").Value = RsNocturno.Fields("hora").Value
                RsNocturnoInsert.Fields("Periodo").Value = RsNocturno.Fields("Periodo").Value
                RsNocturnoInsert.Fields("Data").Value = RsNocturno.Fields("Data").Value
                RsNocturnoInsert.Fields("Dia").Value = RsNocturno.Fields("Dia").Value
                RsNocturno.MoveNext()
            Loop

            RsNocturnoInsert.UpdateBatch(AffectEnum.adAffectAll)
            RsNocturnoInsert.Close()
            RsNocturno.Close()

            ' COUNT ignores NULLs, and a CASE with no ELSE yields NULL when the code differs, so
            ' each column counts only its own code. For example, rows I, I, J, D for one subject
            ' and period give I=2, J=1, M=0, D=1.
            SQL = "SELECT  N_ALUNO, id_disciplina, Ano_lectivo, Periodo, "
            SQL = SQL & "count(CASE WHEN #Faltas_temp.Falta = 'I' THEN 'I' END) AS 'I', "
            SQL = SQL & "count(CASE WHEN #Faltas_temp.Falta = 'J' THEN 'J' END) AS 'J', "
            SQL = SQL & "count(CASE WHEN #Faltas_temp.Falta = 'M' THEN 'M' END) AS 'M', "
            SQL = SQL & "count(CASE WHEN #Faltas_temp.Falta = 'D' THEN 'D' END) AS 'D' "
            SQL = SQL & "FROM #Nocturno INNER JOIN #Faltas_temp ON #Nocturno.Numero = #Faltas_temp.N_ALUNO  "
            SQL = SQL & "Where (((#Faltas_temp.Ano_lectivo) = " & ano_lectivo & ") AND ((#Nocturno.Numero) = " & Aluno & ")) "
            SQL = SQL & "GROUP BY #Faltas_temp.N_ALUNO, #Faltas_temp.id_disciplina, #Faltas_temp.ANO_LECTIVO, #Faltas_temp.periodo;"

            ' Prefixing the SELECT with INSERT INTO makes the whole aggregation run as a single
            ' server statement, with no recordset round trip.
            SqlInsert = "INSERT INTO #Faltas_Cruzada (N_ALUNO, id_disciplina, Ano_lectivo, Periodo, I, J, M, D) "
            SqlInsert = SqlInsert & SQL

            cnn1.Execute(SqlInsert, , 0)

            SQL = "INSERT INTO #TotaisFaltas (N_ALUNO, id_disciplina, ANO_LECTIVO, PERIODO, falta_I, falta_J) "
            SQL = SQL & "SELECT N_ALUNO, id_disciplina, Ano_lectivo, Periodo, (IsNull([i],0)+IsNull([d],0)) AS I_D, j "
            SQL = SQL & "FROM #Faltas_cruzada;"
            cnn1.Execute(SQL, , 0)
        Catch ex As Exception
            ' Failures are only logged, so the caller cannot tell that the totals are missing.
            ' Temp tables created before the failure stay on the connection.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
        Finally
            ' Closes recordsets that an exception left open. On the normal path both are already
            ' closed, so these checks do nothing.
            If RsNocturnoInsert.State = ObjectStateEnum.adStateOpen Then RsNocturnoInsert.Close()
            If RsNocturno.State = ObjectStateEnum.adStateOpen Then RsNocturno.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Tipo "P" searches procedures, "V" searches views, and any other value searches tables. Names
    ''' are compared trimmed and without regard to case, so " dbo_x" matches "DBO_X". Returns False
    ''' when nothing matches or the catalog cannot be read.
    ''' </summary>
    Private Function ConsExistIn(ByRef ConsName As String, ByRef Tipo As String, ByRef cnn1 As ADODB.Connection, ByVal caminho As String) As Boolean
        '=========================================================================================================================================================
        'Procedimento        : ConsExistIn
        '---------------------------------------------------------------------------------------------------------------------------------------------------------
        'Objectivo           : Esta funcao verifica se determinada procedure,view,table existe na BD
        '=========================================================================================================================================================
        Dim cat As New ADOX.Catalog
        Dim Tipobj As ADOX.Procedure
        Dim TipoVista As ADOX.View
        Dim TipoTabela As ADOX.Table
        Dim ExisteCons As Boolean = False

        Try
            ' The collections are refreshed so that objects created earlier on this connection are
            ' included in the search.
            cat.ActiveConnection = cnn1
            cat.Tables.Refresh()
            cat.Views.Refresh()
            cat.Procedures.Refresh()

            If Tipo = "P" Then
                ' The loop keeps going after a match; the flag only ever moves from False to True.
                For Each Tipobj In cat.Procedures
                    If Trim(UCase(Tipobj.Name)) = Trim(UCase(ConsName)) Then
                        ExisteCons = True
                    End If
                Next
            ElseIf Tipo = "V" Then
                For Each TipoVista In cat.Views
                    If Trim(UCase(TipoVista.Name)) = Trim(UCase(ConsName)) Then
                        ExisteCons = True
                    End If
                Next
            Else
                For Each TipoTabela In cat.Tables
                    If Trim(UCase(TipoTabela.Name)) = Trim(UCase(ConsName)) Then
                        ExisteCons = True
                    End If
                Next
            End If
            ConsExistIn = ExisteCons
            cat = Nothing
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            ConsExistIn = False
        End Try
    End Function
    ''' <summary>
    ''' The alineas array is 1-based, index 0 is unused, and Nalineas holds the count of filled
    ''' slots. Returns True only when Texto was new and got appended. For a code already present, or
    ''' on an error, it returns the Boolean default of False.
    ''' </summary>
    Private Function VerificaAlinea(ByRef Texto As String, ByRef alineas() As tpAlineas, ByRef Nalineas As Integer, ByRef Tipo As Short, ByRef cnn1 As ADODB.Connection, ByRef caminho As String, Optional ByRef Pagina As Short = 1, Optional ByRef Descricao As String = "", Optional ByRef Ciclo As String = "") As Boolean
        Dim I As Integer
        Dim Existe As Boolean
        Dim Rs As ADODB.Recordset
        Dim Cmd As ADODB.Command
        Dim SQL As String

        Try
            ' A case-insensitive linear scan of slots 1 to Nalineas; Existe is cleared when any
            ' slot matches Texto.
            I = 1
            Existe = True

            Do While I <= Nalineas
                If UCase(alineas(I).Alinea) = UCase(Texto) Then
                    Existe = False
                End If
                I = I + 1
            Loop

            If Existe = True Then

                ' ReDim Preserve keeps the existing entries and grows the upper bound by one, to
                ' hold the new slot Nalineas + 1.
                ReDim Preserve alineas(Nalineas + 1)
                ' Codes of Tipo 1 or 2 are stored in upper case, and every other Tipo in lower
                ' case.
                alineas(Nalineas + 1).Alinea = IIf(Tipo >= 1 And Tipo <= 2, UCase(Texto), LCase(Texto))
                Select Case Tipo
                    Case 1, 2
                        ' This match is exact and case-sensitive, so "am" skips the fixed list and
                        ' falls through to the lookup below.
                        Select Case Texto
                            Case "AM"
                                alineas(Nalineas + 1).Descr = "Anulou Matrícula"
                            Case "EF"
                                alineas(Nalineas + 1).Descr = "Excluído por Faltas"
                            Case "ED"
                                alineas(Nalineas + 1).Descr = "Exclusão Disciplinar"
                            Case "TR"
                                alineas(Nalineas + 1).Descr = "Transferência"
                            Case "AS"
                                alineas(Nalineas + 1).Descr = "Assistente"
                            Case Else
                                ' A description passed in by the caller takes priority over the
                                ' Tipo_AvalPeriodo lookup.
                                If Descricao <> "" Then
                                    alineas(Nalineas + 1).Descr = Descricao
                                Else
                                    Rs = New ADODB.Recordset
                                    Cmd = New ADODB.Command
                                    SQL = "SELECT * FROM Tipo_AvalPeriodo WHERE Ciclo=? AND SIGLAS=?"
                                    Cmd.ActiveConnection = cnn1
                                    Cmd.CommandText = SQL
                                    ' The parameter size is the length plus one, so an empty Ciclo
                                    ' still gets size 1. Prefixing "" turns a Nothing string into
                                    ' an empty one.
                                    Cmd.Parameters.Append(Cmd.CreateParameter("Ciclo", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(Ciclo) + 1, "" & Ciclo))
                                    Cmd.Parameters.Append(Cmd.CreateParameter("Siglas", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(Texto) + 1, "" & Texto))
                                    Rs.CursorLocation = CursorLocationEnum.adUseClient
                                    Rs.Open(Cmd, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                                    ' Only the first matching row is used. When no row matches,
                                    ' Descr is left unset.
                                    If Not Rs.EOF Then
                                        alineas(Nalineas + 1).Descr = Rs.Fields("Descr").Value.ToString
                                    End If
                                    Rs.Close()
                                End If
                        End Select


                    Case Else
                        ' Every Tipo other than 1 or 2 takes its description from the Alineas
                        ' table through BuscaAlinea.
                        alineas(Nalineas + 1).Descr = BuscaAlinea(cnn1, Texto, caminho)
                End Select
                alineas(Nalineas + 1).Tipo = Tipo
                alineas(Nalineas + 1).Pag = Pagina
                ' Nalineas is raised only after the new slot is fully filled. Because it is ByRef,
                ' the caller's count changes too.
                Nalineas = Nalineas + 1
                VerificaAlinea = True
                Exit Function
            End If
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            VerificaAlinea = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the Alinea column of the first row whose ID_Alinea equals the given code. Returns an
    ''' empty string when there is no match or on an error.
    ''' </summary>
    Private Function BuscaAlinea(ByRef cnn1 As ADODB.Connection, ByRef Alinea As String, ByVal caminho As String) As String
        Dim SQL As String
        Dim RsLocal As New ADODB.Recordset
        Dim Cmd As New ADODB.Command

        Try
            SQL = "SELECT * FROM Alineas"
            SQL = SQL & " WHERE (((Alineas.ID_Alinea)=?));"

            Cmd.ActiveConnection = cnn1
            Cmd.CommandText = SQL
            Cmd.Parameters.Append(Cmd.CreateParameter("Alinea", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(Alinea) + 1, "" & Alinea))

            RsLocal.CursorLocation = CursorLocationEnum.adUseClient
            RsLocal.Open(Cmd, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' The client-side cursor makes RecordCount exact, so zero reliably means there is no
            ' match.
            If RsLocal.RecordCount > 0 Then
                BuscaAlinea = RsLocal.Fields("Alinea").Value.ToString
            Else
                BuscaAlinea = ""
            End If
            RsLocal.Close()
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            BuscaAlinea = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the call code 11, 12 or 21 whose grade wins, or 0 when no marked call has a grade.
    ''' Stored grades are divided by 10 and then rounded, so 145 becomes 14.5 and then 15.
    ''' </summary>
    Private Function BuscaInscrExame(ByRef rsInscr As ADODB.Recordset, ByVal caminho As String) As Short
        Dim Nota_Exame As String = ""
        Dim Chamada As Short

        Try

            ' Select Case True runs only the first true case, so when both Chamada11 and Chamada12
            ' are "X", only call 11 is taken. Both first-phase calls read Exame1.
            Select Case True
                Case (rsInscr.Fields("Chamada11").Value.ToString = "X")
                    If Trim(rsInscr.Fields("Exame1").Value.ToString) <> "" Then
                        Nota_Exame = Trim(Arredonda(CSng(rsInscr.Fields("Exame1").Value) / 10).ToString)
                        Chamada = 11
                    End If

                Case (rsInscr.Fields("Chamada12").Value.ToString = "X")
                    If Trim(rsInscr.Fields("Exame1").Value.ToString) <> "" Then
                        Nota_Exame = Trim(Arredonda(CSng(rsInscr.Fields("Exame1").Value) / 10).ToString)
                        Chamada = 12
                    End If
            End Select

            Select Case True
                ' Call 21 wins when no first-phase grade was set, or when its grade is strictly
                ' higher. For example, Exame1 120 gives 12 and Exame2 135 gives 14, so the result
                ' is 21. On a tie the earlier call is kept.
                Case (rsInscr.Fields("Chamada21").Value.ToString = "X")
                    If Trim(rsInscr.Fields("Exame2").Value.ToString) <> "" Then
                        If Nota_Exame = "" Then
                            Nota_Exame = Trim(Arredonda(CSng(rsInscr.Fields("Exame2").Value) / 10).ToString)
                            Chamada = 21
                        Else
                            If Arredonda(CSng(rsInscr.Fields("Exame2").Value) / 10) > CShort(Nota_Exame) Then
                                Nota_Exame = Trim(Arredonda(CSng(rsInscr.Fields("Exame2").Value) / 10).ToString)
                                Chamada = 21
                            End If
                        End If
                    End If
            End Select

            BuscaInscrExame = Chamada
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            BuscaInscrExame = 0
        End Try
    End Function
    ''' <summary>
    ''' Math.Round on a Decimal rounds halves to even by default. Nudging exact .5 values upward
    ''' makes halves round up instead, so 12.5 gives 13 rather than 12. Int floors, so -2.5 also
    ''' counts as a half and gives -2. Results beyond the Short range throw.
    ''' </summary>
    Private Function Arredonda(ByVal Valor As Single) As Short
        Dim NovoValor As Short

        NovoValor = System.Convert.ToInt16(Math.Round(CDec(IIf(Valor - Int(Valor) = 0.5, Valor + 0.0000000000001, Valor))))
        Arredonda = NovoValor
    End Function
    ''' <summary>
    ''' An exam grade of "--" means the CIF grade is used as it is. Otherwise the result is 70% CIF
    ''' plus 30% exam, rounded half up: CIF 14 and exam 11 give 9.8 + 3.3 = 13.1, which becomes 13.
    ''' Any non-numeric input that reaches a branch yields 0.
    ''' </summary>
    Private Function CalculaCFD(ByRef Nota_CIF As String, ByRef Nota_Exame As String) As Short
        Dim CFD As Short = 0
        If Nota_Exame = "--" Then
            If IsNumeric(Nota_CIF) = True Then
                CFD = CShort(Nota_CIF)
            End If
        ElseIf IsNumeric(Nota_CIF) = True And IsNumeric(Nota_Exame) = True Then
            CFD = Arredonda(CShort(Nota_CIF) * 0.7 + CShort(Nota_Exame) * 0.3)
        End If
        CalculaCFD = CFD
    End Function
    Private adoCat As New ADOX.Catalog
    Private Progresso As Integer = 0
    ''' <summary>
    ''' Builds a version string from the first Escola row and the highest VersaoServidor entry. When
    ''' TipoPrograma is nonzero, it accepts if either the key from GerarChave with False or the key
    ''' with True passes VerificarChave. TipoPrograma 0 never checks any key and always returns
    ''' False, as does any exception.
    ''' </summary>
    Private Function VerificarLicenca(ByRef cnn1 As ADODB.Connection, ByVal TipoPrograma As Long, ByVal caminho As String, Optional ByVal Imprime As Boolean = True) As Boolean
        Dim Codigo As String
        Dim Chave As String
        Dim chave_nO_Encryptada As String
        Dim I As Integer
        Dim Cliente As String
        Dim IDTipo As Long
        Dim Escola As String
        Dim versao As String
        Dim CodigoNovo As String
        Dim TipoLicenca As Integer = 2
        Dim ano As Integer
        Dim mes As Integer
        Dim rsConsulta As New ADODB.Recordset

        Try
            ' The option 2 is adCmdTable, so the whole Escola table is opened and only its current
            ' first row is read.
            rsConsulta.Open("Escola", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, 2)
            IDTipo = rsConsulta.Fields.Item("ID_Tipo").Value
            Escola = rsConsulta.Fields.Item("Escola").Value
            Cliente = rsConsulta.Fields.Item("Cod_Cliente").Value
            CodigoNovo = rsConsulta.Fields.Item("CodigoNovo").Value
            rsConsulta.Close()
            ' The option 1 is adCmdText. The year comes from characters 1 to 4 of the maximum
            ' version, and the month only from character 6. So "2007.3" gives 2007 and 3, while
            ' "2007.12" gives month 1.
            rsConsulta.Open("SELECT Max(VersaoServidor.Ver) AS MaxDeVer FROM VersaoServidor;", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, 1)
            ano = CInt(Mid(rsConsulta.Fields.Item("MaxDeVer").Value, 1, 4))
            mes = CInt(Mid(rsConsulta.Fields.Item("MaxDeVer").Value, 6, 1))
            rsConsulta.Close()
            versao = CLng(IDTipo) & Escola & CInt(ano) & "." & CInt(mes)
            versao = UCase(versao)
            ' From 2006 on, the string joins CodigoNovo, Cliente, IDTipo, Escola and year.month
            ' with "#". Earlier years join IDTipo, Escola and year.month with no separator. Either
            ' way it is upper-cased, so IDTipo 3, Escola "abc" and 2005.4 give "3ABC2005.4".
            If ano >= 2006 Then
                versao = CodigoNovo & "#" & Cliente & "#" & CLng(IDTipo) & "#" & Escola & "#" & CInt(ano) & "." & CInt(mes)
                versao = UCase(versao)
            Else
                versao = CLng(IDTipo) & Escola & CInt(ano) & "." & CInt(mes)
                versao = UCase(versao)
            End If
            If TipoPrograma <> 0 Then
                ' CInt(Cliente) needs a numeric client code; otherwise the exception path returns
                ' False.
                Chave = GerarChave(versao, TipoPrograma, CInt(Cliente), caminho, False)
                chave_nO_Encryptada = GerarChave(versao, TipoPrograma, CInt(Cliente), caminho, True)
                ' The VB And evaluates both checks, and the block is entered only when neither key
                ' verifies.
                If VerificarChave(cnn1, Chave, TipoPrograma, ano, mes, caminho) = False And VerificarChave(cnn1, chave_nO_Encryptada, TipoPrograma, ano, mes, caminho) = False Then
                    Codigo = ""
                    chave_nO_Encryptada = ""
                    ' Cipher writes its output into Codigo. Each character's code is then turned
                    ' into hex and passed to F_Campo with width 2 and fill "0", and the hex text
                    ' is cut into 20-character lines ending in CR LF, so 40 hex characters make
                    ' two lines.
                    Call Cipher("<CHAVE_CIFRA>", versao, Codigo, caminho)
                    For I = 1 To Len(Codigo$)
                        chave_nO_Encryptada = chave_nO_Encryptada & F_Campo(Hex(Asc(Mid(Codigo$, I, 1))), 2, 1, caminho, "0")
                    Next I
                    Codigo = ""
                    For I = 0 To CInt(Len(chave_nO_Encryptada) / 20) - 1
                        Codigo = Codigo & Mid(chave_nO_Encryptada, I * 20 + 1, 20) & Chr(13) & Chr(10)
                    Next I
                    TipoLicenca = 1
                    VerificarLicenca = False
                    Exit Function
                End If
            Else
                Codigo = ""
                chave_nO_Encryptada = ""
                ' Builds the same 20-character hex lines as the failure branch above, and then
                ' returns False.
                Call Cipher("<CHAVE_CIFRA>", versao, Codigo, caminho)
                For I = 1 To Len(Codigo$)
                    chave_nO_Encryptada = chave_nO_Encryptada & F_Campo(Hex(Asc(Mid(Codigo$, I, 1))), 2, 1, caminho, "0")
                Next I
                Codigo = ""
                For I = 0 To CInt(Len(chave_nO_Encryptada) / 20) - 1
                    Codigo = Codigo & Mid(chave_nO_Encryptada, I * 20 + 1, 20) & Chr(13) & Chr(10)
                Next I
                VerificarLicenca = False
                TipoLicenca = 99
                Exit Function
            End If
            ' This point is reached only when TipoPrograma is nonzero and at least one of the two
            ' keys verified.
            VerificarLicenca = True
            TipoLicenca = 0
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            VerificarLicenca = False
        End Try
    End Function


End Class
