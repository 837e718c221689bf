' Gathers school and student data from a SQL Server database through ADO and turns it into XML.
' The class-count method opens its own connection from the credentials and server found for
' caminho. It reads the current school year and loads the school's code, name, email and type into
' class-level fields, which Gera_Xml takes as its header values. The exam helpers read the call
' marks and grades of one enrolment row, and the absence procedure leaves per-subject, per-term
' totals in session temporary tables on the caller's connection. Every method sends exceptions to
' Gera_Xml2, which rewrites Registo.xml in the application folder with that single message.
Imports ADODB 'Biblioteca de objectos do ActiveX Data Objects
Imports ADOX 'Biblioteca de objectos do Objectos para extensões do ADO
Imports System.Security.Cryptography
Imports System.IO.Ports
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices


Partial Public Class trunca042007


    ''' <summary>
    ''' Returns the number of classes in the current school year as text. Regime R counts Turmas,
    ''' and P or N (in any letter case, through UCase) count Nocturno_Turmas. Any other regime
    ''' returns an empty string, and any failure returns "999999", so callers can tell those cases
    ''' apart from a real count or from "0". The school fields are filled as a side effect before
    ''' the regime is checked.
    ''' </summary>
    Private Function NumeroTurmas_2_3_S_P_N(ByVal Regime As String, ByVal caminho As String) As String
        Dim cnn2 As ADODB.Connection : cnn2 = New ADODB.Connection
        Dim rsT_Conn As ADODB.Recordset : rsT_Conn = New ADODB.Recordset
        Dim Rs_Ciclo As ADODB.Recordset : Rs_Ciclo = New ADODB.Recordset
        Dim rsRegime As ADODB.Recordset : rsRegime = New ADODB.Recordset
        Dim strConnString As String
        Dim strsql, ret As String
        Dim ano_lectivo As Int16

        strConnString = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        strConnString = strConnString & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "utilizador_app") & ";"
        strConnString = strConnString & "Initial Catalog=Miretec;Data Source=" & VerificaServidor(caminho)
        Try
            cnn2.Open(strConnString)
            ret = ""
            'abre dados do servidor
            rsT_Conn.Open("select * from configServidor;", cnn2, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            ' Only the first row of configServidor is read. Its school year filters the class
            ' queries below.
            ano_lectivo = CType(rsT_Conn.Fields("anolectivo").Value, Int16)
            rsT_Conn.Close()
            rsT_Conn.Open("select * from Escola;", cnn2, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            codigo_escola = CType(rsT_Conn.Fields("codigonovo").Value, String)
            nome_escola = rsT_Conn.Fields("escola").Value.ToString
            ' A NULL email is stored as an empty string, so the field always holds text for the
            ' XML header.
            If rsT_Conn.Fields("email").Value Is DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = CType(rsT_Conn.Fields("email").Value, String)
            End If
            tipo_escola = CType(rsT_Conn.Fields("ID_Tipo").Value, Int16)
            rsT_Conn.Close()
            rsT_Conn.Open("select * from Tipo where id_tipo= " & CStr(tipo_escola) & ";", cnn2, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            ' The name becomes the type's designation, a space, then the school name read above.
            nome_escola = rsT_Conn.Fields("designaçao").Value.ToString & " " & nome_escola
            rsT_Conn.Close()
            If UCase(Regime) = "R" Then
                strsql = "SELECT * from Turmas where AnoLectivo=" & CStr(ano_lectivo) & " Order by Ano,Turma;"
                'ABRE CONEXAO
                rsT_Conn.Open(strsql, cnn2, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                ' Any count that is not positive, including an unsupported count of -1, is
                ' reported as "0".
                If rsT_Conn.RecordCount > 0 Then
                    ret = CStr(rsT_Conn.RecordCount)
                Else
                    ret = CStr(0)
                End If
                rsT_Conn.Close()
            ElseIf UCase(Regime) = "P" Or UCase(Regime) = "N" Then
                strsql = "SELECT * from Nocturno_Turmas where AnoLectivo=" & CStr(ano_lectivo) & " Order by Ciclo,Turma;"
                'ABRE CONEXAO
                rsT_Conn.Open(strsql, cnn2, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                If rsT_Conn.RecordCount > 0 Then
                    ret = CStr(rsT_Conn.RecordCount)
                Else
                    ret = CStr(0)
                End If
                rsT_Conn.Close()
            Else
                ret = ""
            End If
            cnn2.Close()
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            ret = "999999"
        Finally
            ' This closes the connection when an exception left it open, because the Catch branch
            ' does not close it.
            If cnn2.State = ObjectStateEnum.adStateOpen Then cnn2.Close()
        End Try
        NumeroTurmas_2_3_S_P_N = ret
    End Function

    ''' <summary>
    ''' Returns the best exam grade as text, or an empty string when no call is marked or the grade
    ''' is blank. Exame1 is used when Chamada11 or Chamada12 is "X". The stored value is divided by
    ''' 10 before Arredonda, so a stored 140 becomes 14.
    ''' </summary>
    Private Function BuscaInscrExame_Nota(ByRef rsInscr As ADODB.Recordset, ByVal caminho As String) As String
        Dim lngTamanho As Int16
        Dim valorF As String

        valorF = ""
        Try
            ' Select Case True runs only the first case that is true, so Chamada11 takes
            ' precedence over Chamada12.
            Select Case True
                Case CType(rsInscr.Fields("Chamada11").Value, String) = "X"
                    If Trim(rsInscr.Fields("Exame1").Value) <> "" Then
                        valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame1").Value, Single) / 10))
                        lngTamanho = 11
                    End If
                Case CType(rsInscr.Fields("Chamada12").Value, String) = "X"
                    If Trim(rsInscr.Fields("Exame1").Value) <> "" Then
                        valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame1").Value, Single) / 10))
                        lngTamanho = 12
                    End If
            End Select
            ' The second-phase grade is considered whatever happened in the first phase.
            Select Case True
                Case CType(rsInscr.Fields("Chamada21").Value, String) = "X"
                    If Trim(rsInscr.Fields("Exame2").Value) <> "" Then
                        If valorF = "" Then
                            valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10))
                            lngTamanho = 21
                        Else
                            ' Exame2 replaces the first-phase grade only when it is strictly
                            ' greater, so on a tie the first-phase grade is kept.
                            If Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10) > CType(valorF, Int16) Then
                                valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10))
                                lngTamanho = 21
                            End If
                        End If
                    End If
            End Select

            BuscaInscrExame_Nota = valorF
        Catch ex As Exception
            ' A failed conversion of any field is logged and also yields an empty string.
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            BuscaInscrExame_Nota = ""
        End Try
    End Function


    ''' <summary>
    ''' Returns which exam call applies to the requested phase. Phase 1 gives 11 or 12, with
    ''' Chamada11 checked first, and phase 2 gives 21. The result is 0 when nothing is marked, when
    ''' the exam field is blank, or when Fase is neither 1 nor 2.
    ''' </summary>
    Private Function BuscaInscrExame_Fase(ByRef rsInscr As ADODB.Recordset, ByRef Fase As Int16, ByVal caminho As String) As Int16
        Dim lngTamanho As Int16 = Nothing
        Dim valorF As String

        valorF = ""
        Try
            If Fase = 1 Then
                Select Case True
                    Case CType(rsInscr.Fields("Chamada11").Value, String) = "X"
                        If Trim(rsInscr.Fields("Exame1").Value) <> "" Then
                            valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame1").Value, Single) / 10))
                            lngTamanho = 11
                        End If
                    Case CType(rsInscr.Fields("Chamada12").Value, String) = "X"
                        If Trim(rsInscr.Fields("Exame1").Value) <> "" Then
                            valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame1").Value, Single) / 10))
                            lngTamanho = 12
                        End If
                End Select
            End If
            If Fase = 2 Then
                Select Case True
                    Case CType(rsInscr.Fields("Chamada21").Value, String) = "X"
                        If Trim(rsInscr.Fields("Exame2").Value) <> "" Then
                            ' With Fase = 2 the phase-1 block has not run, so valorF is still
                            ' empty here and this first branch sets 21.
                            If valorF = "" Then
                                valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10))
                                lngTamanho = 21
                            Else
                                If Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10) > CType(valorF, Int16) Then
                                    valorF = Trim(Arredonda(CType(rsInscr.Fields("Exame2").Value, Single) / 10))
                                    lngTamanho = 21
                                End If
                            End If
                        End If
                End Select
            End If
            BuscaInscrExame_Fase = lngTamanho
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            ' Nothing converts to 0 for Int16, so a failure looks the same to the caller as "no
            ' call marked".
            BuscaInscrExame_Fase = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Serialises a recordset under a Miretec root. The Escola element holds the code, name and
    ''' email. Each record then adds one element named by tabela, with one child per field named
    ''' after that field. The result is written to lista_alunos.xml in the user's local application
    ''' data folder, replacing any earlier file. Returns the document's XML, or the error message
    ''' and stack trace on failure. The caller's recordset is left at EOF.
    ''' </summary>
    Private Function Gera_Xml(ByRef codigo_escola As String, ByRef nome_escola As String, ByRef mail_escola As String, ByRef objRs As ADODB.Recordset, ByRef tabela As String) As String
        Dim caminho As String
        Dim xmlDoc As System.Xml.XmlDocument
        Dim xmlEle As System.Xml.XmlElement
        Dim xmlEle1 As XmlElement
        Dim xmlTabela As XmlElement
        Dim xmlCampo As XmlElement
        Dim contador As Integer
        Dim elementos As ADODB.Field

        Dim cnn1 As ADODB.Connection
        xmlDoc = New System.Xml.XmlDocument
        cnn1 = New ADODB.Connection
        caminho = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        Try
            cnn1.CursorLocation = CursorLocationEnum.adUseClient

            Dim xmlInstrucao As System.Xml.XmlProcessingInstruction = xmlDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='iso-8859-1'")
            ' The document is still empty, so Item(0) is Nothing and the instruction becomes the
            ' first node.
            xmlDoc.InsertBefore(xmlInstrucao, xmlDoc.ChildNodes.Item(0))

            Dim xmlRaiz As System.Xml.XmlNode = xmlDoc.CreateElement("Miretec")
            xmlDoc.AppendChild(xmlRaiz)

            xmlEle = xmlDoc.CreateElement("Escola")
            xmlRaiz.AppendChild(xmlEle)
            xmlEle1 = xmlDoc.CreateElement("codigo_estabelecimento")
            xmlEle.AppendChild(xmlEle1)
            xmlEle1 = xmlDoc.CreateElement("nome_escola")
            xmlEle.AppendChild(xmlEle1)
            xmlEle1 = xmlDoc.CreateElement("email_escola")
            xmlEle.AppendChild(xmlEle1)

            ' Children are filled by position 0, 1 and 2, in the order they were created above, so
            ' reordering those creations would swap the values.
            xmlEle.ChildNodes.Item(0).InnerText = codigo_escola
            xmlEle.ChildNodes.Item(1).InnerText = nome_escola
            xmlEle.ChildNodes.Item(2).InnerText = mail_escola


            ' For an empty recordset only the Escola header is saved.
            If objRs.RecordCount > 0 Then
                ' This rewinds the recordset so that rows the caller already moved past are still
                ' exported.
                objRs.MoveFirst()
                While Not objRs.EOF
                    xmlTabela = xmlDoc.CreateElement(tabela)
                    xmlEle.AppendChild(xmlTabela)
                    objRs.Fields.Refresh()
                    contador = 0
                    For Each elementos In objRs.Fields
                        If contador >= 0 Then
                            xmlCampo = xmlDoc.CreateElement(elementos.Name)
                            xmlTabela.AppendChild(xmlCampo)
                            ' Each field adds exactly one child, so contador is the index of the
                            ' child just appended. DBNull.ToString gives an empty string, so NULL
                            ' columns become empty elements.
                            xmlTabela.ChildNodes.Item(contador).InnerText = elementos.Value.ToString
                        End If
                        contador = contador + 1
                    Next
                    objRs.MoveNext()

                End While

            End If
            xmlDoc.Save(caminho + "\lista_alunos.xml")

            Gera_Xml = xmlDoc.InnerXml

        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Gera_Xml = ex.Message & " Linha: " & ex.StackTrace
        End Try

    End Function

    ''' <summary>
    ''' Writes one Registo element holding the message, " - Data/Hora - " and the current time. The
    ''' file is recreated on each call, so only the latest message is kept.
    ''' </summary>
    Private Function Gera_Xml2(ByRef metodo As String, ByRef caminho As String) As Boolean

        Try
            Dim registo As XmlTextWriter
            registo = New XmlTextWriter(My.Application.Info.DirectoryPath & "\Registo.xml", Nothing)
            registo.WriteStartDocument()
            registo.WriteStartElement("Registo")
            registo.WriteElementString("Mensagem", metodo & " - Data/Hora - " & Now)
            registo.WriteEndElement()
            registo.Close()
        Catch ex As Exception
            Dim valor As String
            Dim registo As XmlTextWriter
            ' If the first write fails, this deletes any existing registo.xml and tries once more.
            ' An exception during this retry reaches the caller.
            valor = Dir(My.Application.Info.DirectoryPath & "\registo.xml", FileAttribute.Archive)
            If Not String.IsNullOrEmpty(valor) Then
                Kill(My.Application.Info.DirectoryPath & "\registo.xml")
            End If
            registo = New XmlTextWriter(My.Application.Info.DirectoryPath & "\Registo.xml", Nothing)
            registo.WriteStartDocument()
            registo.WriteStartElement("Registo")
            registo.WriteElementString("Mensagem", metodo & " - Data/Hora - " & Now)
            registo.WriteEndElement()
            registo.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Totals one student's absences for a school year on the caller's open connection. It creates
    ''' session temporary tables, and SQL Server drops them when that connection closes. The caller
    ''' must pass a connection where these tables do not yet exist, otherwise the first CREATE
    ''' fails, is logged, and nothing else runs. The result is left in #TotaisFaltas for later
    ''' queries on the same connection.
    ''' </summary>
    Private Sub total_faltas_aluno(ByRef Aluno As Int64, ByRef ano_lectivo As Integer, ByRef cnn1 As ADODB.Connection, ByRef caminho As String)

        Dim objRs As ADODB.Recordset = New ADODB.Recordset
        Dim objRs1 As ADODB.Recordset = New ADODB.Recordset
        Dim sql, sql1 As String

        Try

            sql = "create table #Matric_Ident("
            sql = sql & "AnoLectivo integer not null,"
            sql = sql & "Numero integer not null)"
            cnn1.Execute(sql, , )

            sql = "create table #Faltas_temp("
            sql = sql & "Ano_Lectivo integer not null,"
            sql = sql & "N_Aluno integer not null,"
            sql = sql & "id_disciplina varchar(50) not null,"
            sql = sql & "id_Faltas integer not null,"
            sql = sql & "Falta varchar(3),"
            sql = sql & "Hora varchar(3),"
            sql = sql & "Periodo integer,"
            sql = sql & "Data datetime,"
            sql = sql & "Dia datetime "
            sql = sql & ")"
            cnn1.Execute(sql, , )

            sql = "create table #TotaisFaltas("
            sql = sql & "Ano_Lectivo integer not null,"
            sql = sql & "Periodo integer, "
            sql = sql & "N_Aluno integer not null,"
            sql = sql & "id_disciplina varchar(50) not null,"
            sql = sql & "Falta_I integer,"
            sql = sql & "Falta_J integer,"
            sql = sql & ")"
            cnn1.Execute(sql, , )


            sql = "create table #Faltas_Cruzada("
            sql = sql & "N_ALUNO integer, "
            sql = sql & "id_disciplina varchar(50), "
            sql = sql & "Ano_lectivo integer, "
            sql = sql & "Periodo integer, "
            sql = sql & "I integer, "
            sql = sql & "J integer,"
            sql = sql & "M integer,"
            sql = sql & "D integer)"
            cnn1.Execute(sql, , )

            objRs1.CursorLocation = CursorLocationEnum.adUseClient
            objRs.CursorLocation = CursorLocationEnum.adUseClient
            ' GROUP BY with this HAVING yields at most one row: the year and number, if the
            ' student has any enrolment row that year.
            sql = "SELECT Matric_Ident.AnoLectivo, Matric_Ident.Numero "
            sql = sql & "From Matric_Ident "
            sql = sql & "GROUP BY Matric_Ident.AnoLectivo, Matric_Ident.Numero "
            sql = sql & "HAVING (((Matric_Ident.AnoLectivo)=" & Trim(CStr(ano_lectivo)) & ") AND ((Matric_Ident.Numero)=" & Trim(CStr(Aluno)) & "));"

            ' #Matric_Ident is opened directly as a table with a client cursor, so rows can be
            ' added through the recordset.
            objRs1.Open("#Matric_Ident", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)
            objRs.Open(sql, cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            If objRs.RecordCount > 0 Then
                While Not objRs.EOF
                    objRs1.AddNew()
                    objRs1.Fields("AnoLectivo").Value = objRs.Fields("AnoLectivo").Value
                    objRs1.Fields("Numero").Value = objRs.Fields("Numero").Value
                    objRs1.Update()
                    objRs.MoveNext()
                End While
            End If
            objRs1.Close()
            objRs.Close()

            objRs1.CursorLocation = CursorLocationEnum.adUseClient
            sql = "SELECT * From Faltas "
            sql = sql & "WHERE (ANO_LECTIVO =" & CStr(ano_lectivo) & " AND N_Aluno=" & CStr(Aluno) & ");"
            ' The loop below tests EOF without checking RecordCount, so a student with no absences
            ' adds no rows.
            objRs.Open(sql, cnn1, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdText)
            objRs1.Open("#Faltas_temp", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdTable)
            While Not objRs.EOF
                objRs1.AddNew()
                objRs1.Fields("ANO_LECTIVO").Value = objRs.Fields("ANO_LECTIVO").Value
                objRs1.Fields("N_Aluno").Value = objRs.Fields("N_Aluno").Value
                objRs1.Fields("id_disciplina").Value = objRs.Fields("id_disciplina").Value
                objRs1.Fields("id_Faltas").Value = objRs.Fields("id_faltas").Value
                objRs1.Fields("Falta").Value = objRs.Fields("Falta").Value
                objRs1.Fields("Hora").Value = objRs.Fields("hora").Value
                objRs1.Fields("Periodo").Value = objRs.Fields("Periodo").Value
                objRs1.Fields("Data").Value = objRs.Fields("Data").Value
                objRs1.Fields("Dia").Value = objRs.Fields("Dia").Value
                objRs.MoveNext()
            End While
            ' This sends the added rows to #Faltas_temp before the aggregate query reads them.
            objRs1.UpdateBatch(AffectEnum.adAffectAll)
            objRs1.Close()
            objRs.Close()

            sql = "SELECT  N_ALUNO, id_disciplina, Ano_lectivo, Periodo, "
            sql = sql & "count(CASE WHEN #Faltas_temp.Falta = 'I' THEN 'I' END) AS 'I', "
            sql = sql & "count(CASE WHEN #Faltas_temp.Falta = 'J' THEN 'J' END) AS 'J', "
            sql = sql & "count(CASE WHEN #Faltas_temp.Falta = 'M' THEN 'M' END) AS 'M', "
            sql = sql & "count(CASE WHEN #Faltas_temp.Falta = 'D' THEN 'D' END) AS 'D' "
            sql = sql & "FROM #Matric_Ident INNER JOIN #Faltas_temp ON #Matric_Ident.Numero = #Faltas_temp.N_ALUNO  "
            sql = sql & "Where (((#Faltas_temp.Ano_lectivo) = " & CStr(ano_lectivo) & ") AND ((#Matric_Ident.Numero) = " & CStr(Aluno) & ")) "
            sql = sql & "GROUP BY #Faltas_temp.N_ALUNO, #Faltas_temp.id_disciplina, #Faltas_temp.ANO_LECTIVO, #Faltas_temp.periodo;"

            sql1 = "INSERT INTO #Faltas_Cruzada (N_ALUNO, id_disciplina, Ano_lectivo, Periodo, I, J, M, D) "
            sql1 = sql1 & sql
            cnn1.Execute(sql1, , 0)

            sql = "INSERT INTO #TotaisFaltas (N_ALUNO, id_disciplina, ANO_LECTIVO, PERIODO, falta_I, falta_J) "
            sql = sql & "SELECT N_ALUNO, id_disciplina, Ano_lectivo, Periodo, (IsNull([i],0)+IsNull([d],0)) AS I_D, j "
            sql = sql & "FROM #Faltas_cruzada;"
            cnn1.Execute(sql, , 0)

        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
        Finally
            ' These close recordsets that an exception left open. The temporary tables stay on
            ' cnn1 either way.
            If objRs1.State = ObjectStateEnum.adStateOpen Then objRs1.Close()
            If objRs.State = ObjectStateEnum.adStateOpen Then objRs.Close()
        End Try
    End Sub

End Class
