' Reads student module grades and school establishment data from a SQL Server database through ADO
' recordsets. The two private list builders work on a connection the caller has already opened.
' Each first reads the current school year from configServidor, then queries one student's module
' records for one subject in that year and skips rows that have no date. On any exception they log
' the message and stack trace through Gera_Xml2 with caminho and return an empty list.
' ListaEstabelecimentos opens its own connection, built from the server and credentials resolved
' via caminho. As it runs it also writes the class fields codigo_escola, nome_escola, mail_escola
' and tipo_escola.
Partial Public Class trunca042007


    ''' <summary>
    ''' Builds one subclModulosNotas per dated row of the Nocturno table for the given student
    ''' number and subject, in ascending Unidade order. The connection stays open for the caller to
    ''' close.
    ''' </summary>
    Private Function ListaNotasModulosWinga(ByVal Numero As Long, ByVal Id_Discip As String, ByVal CNN2 As ADODB.Connection, ByVal caminho As String) As List(Of subclModulosNotas)
        Dim Lista As New List(Of subclModulosNotas)
        Dim rs As New ADODB.Recordset
        Dim SQLmodulos As String
        Dim DataNota As Date
        Dim Nota As String
        Dim NotaModulo As Integer
        Dim NumeroModulo As Integer
        Dim Anolectivo As Int16
        Dim Objeto_NotasModulos As subclModulosNotas
        Dim Numero_Long As Long


        Try
            ' Only the first row of configServidor is read. If the table is empty, reading the
            ' field throws, and the method logs the error and returns an empty list.
            rs.Open("select * from configServidor;", CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
            Anolectivo = rs.Fields("anolectivo").Value
            rs.Close()

            ' The right outer join keeps Nocturno rows even without a matching CURRICULOSNOC row.
            ' The filter is applied to Nocturno's own ID_Discip column, so a missing curriculum
            ' match does not drop a row.
            SQLmodulos = "SELECT Nocturno.Numero, CURRICULOSNOC.ID_Discip, Nocturno.ID_Situacao as NotaModulo, Nocturno.Unidade as NumeroModulo, Nocturno.DataSituacao as DataNota "
            SQLmodulos = SQLmodulos & "FROM Disciplinas INNER JOIN CURRICULOSNOC ON Disciplinas.ID_Discip = CURRICULOSNOC.ID_Discip "
            SQLmodulos = SQLmodulos & "RIGHT OUTER JOIN Nocturno ON CURRICULOSNOC.ID_Curriculo = Nocturno.ID_Curriculo "
            SQLmodulos = SQLmodulos & "WHERE(Nocturno.Numero) = " & Numero & " And (Nocturno.AnoLectivo = " & Anolectivo & ")"
            SQLmodulos = SQLmodulos & "AND ((NOT Nocturno.ID_Situacao IS NULL) or (Nocturno.ID_Situacao<>'')) "
            ' Doubling single quotes keeps Id_Discip inside the SQL string literal. Numero and
            ' Anolectivo are numeric types, so they are concatenated unquoted.
            SQLmodulos = SQLmodulos & "AND  isnumeric(Nocturno.ID_Situacao)=1 AND Nocturno.ID_Discip='" & Replace(Id_Discip, "'", "''") & "' "
            SQLmodulos = SQLmodulos & "order by Unidade;"
            rs.Open(SQLmodulos, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)


            Do While rs.EOF <> True

                ' A null DataNota becomes an empty string through ToString, so rows without a date
                ' are never turned into list entries.
                If rs.Fields("DataNota").Value.ToString <> "" Then
                    Numero_Long = rs.Fields("Numero").Value
                    DataNota = rs.Fields("DataNota").Value
                    ' For this source the text grade is always empty; the numeric grade is carried
                    ' in NotaModulo instead.
                    Nota = ""
                    If Not String.IsNullOrEmpty(rs.Fields("NotaModulo").Value.ToString) Then
                        NotaModulo = rs.Fields("NotaModulo").Value
                    End If

                    NumeroModulo = rs.Fields("NumeroModulo").Value

                    Objeto_NotasModulos = New subclModulosNotas(Numero_Long, DataNota, Nota, NotaModulo, NumeroModulo)
                    Lista.Add(Objeto_NotasModulos)
                End If
                rs.MoveNext()
            Loop
            rs.Close()

            Return Lista
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Dim ListaVazia As New List(Of subclModulosNotas)
            Return ListaVazia
        End Try


    End Function
    ''' <summary>
    ''' Same flow as ListaNotasModulosWinga, but it reads Matric_Modulos joined through the
    ''' curriculum and module tables, ordered by Modulo. For every kept row it also adds two absence
    ''' counts and the module's TemposFormacao as its duration.
    ''' </summary>
    Private Function ListaNotasModulosVocacional(ByVal Numero As Long, ByVal Id_Discip As String, ByVal CNN2 As ADODB.Connection, ByVal caminho As String) As List(Of subclModulosNotasFaltasV)
        Dim Lista As New List(Of subclModulosNotasFaltasV)
        Dim DataNota As Date
        Dim NumeroModulo As Integer
        Dim faltasI As Integer
        Dim faltasJ As Integer
        Dim Nota As String = ""
        Dim Numero_Long As Long
        Dim Duracao As Integer
        Dim Anolectivo As Int16
        Dim rs As New ADODB.Recordset

        Try
            rs.Open("select * from configServidor;", CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
            Anolectivo = rs.Fields("anolectivo").Value
            rs.Close()

            Dim SQLmodulos As String = "SELECT Matric_Modulos.AnoLectivo, Matric_Modulos.Numero, "
            SQLmodulos = SQLmodulos & "Matric_Modulos.ID_Curriculo, Matric_Modulos.Avaliacao, "
            SQLmodulos = SQLmodulos & "Matric_Modulos.DataAvaliacao, Disciplinas_Modulos.Modulo, "
            SQLmodulos = SQLmodulos & "Disciplinas_Modulos.Designacao, Disciplinas.Abrev1 as Disciplina, Curriculos_Modulos.TemposFormacao, Curriculos_Modulos.Id_Modulo "
            SQLmodulos = SQLmodulos & "FROM Matric_Modulos INNER JOIN "
            SQLmodulos = SQLmodulos & "Curriculos_Modulos ON Matric_Modulos.ID_Curriculo_Modulo = Curriculos_Modulos.ID_Curriculo_Modulo "
            SQLmodulos = SQLmodulos & "INNER Join Disciplinas_Modulos ON Curriculos_Modulos.ID_Modulo = Disciplinas_Modulos.ID_Modulo "
            SQLmodulos = SQLmodulos & "INNER JOIN Disciplinas ON Disciplinas_Modulos.ID_Discip = Disciplinas.ID_Discip "
            ' All joins here are inner, so a module record without its curriculum, module or
            ' subject rows is left out of the result.
            SQLmodulos = SQLmodulos & "WHERE (Matric_Modulos.Numero = " & Numero & ") "
            SQLmodulos = SQLmodulos & "AND (Matric_Modulos.AnoLectivo = " & Anolectivo & ") "
            SQLmodulos = SQLmodulos & "and Disciplinas_Modulos.ID_Discip = '" & Replace(Id_Discip, "'", "''") & "' "
            SQLmodulos = SQLmodulos & "order by Modulo;"
            rs.Open(SQLmodulos, CNN2, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            Do While rs.EOF <> True

                If rs.Fields("DataAvaliacao").Value.ToString <> "" Then
                    Numero_Long = rs.Fields("Numero").Value
                    DataNota = rs.Fields("DataAvaliacao").Value
                    ' Each kept row triggers two more CalculaFaltasVocacional queries on the same
                    ' connection, one with "I" and one with "J". The main recordset stays open
                    ' while they run.
                    faltasI = CalculaFaltasVocacional(CLng(rs.Fields("Numero").Value), Id_Discip, CInt(rs.Fields("Id_Modulo").Value), Anolectivo, "I", CNN2)
                    faltasJ = CalculaFaltasVocacional(CLng(rs.Fields("Numero").Value), Id_Discip, CInt(rs.Fields("Id_Modulo").Value), Anolectivo, "J", CNN2)

                    ' Avaliacao is kept as text rather than converted to a number. A null value
                    ' becomes an empty string.
                    If String.IsNullOrEmpty(rs.Fields("Avaliacao").Value.ToString) Then
                        Nota = ""
                    Else
                        Nota = rs.Fields("Avaliacao").Value.ToString
                    End If
                    Duracao = rs.Fields("TemposFormacao").Value
                    NumeroModulo = rs.Fields("Modulo").Value

                    Dim objeto_notasModulos As New subclModulosNotasFaltasV(Numero_Long, DataNota, Duracao, faltasI, faltasJ, Nota, NumeroModulo)
                    Lista.Add(objeto_notasModulos)
                End If
                rs.MoveNext()
            Loop
            rs.Close()

            Return Lista
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Dim ListaVazia As New List(Of subclModulosNotasFaltasV)
            Return ListaVazia
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct establishments plus a clEscola holding the school's code, name and
    ''' e-mail. If an error occurs, the same container type carries the error message in its first
    ''' argument.
    ''' </summary>
    Public Function ListaEstabelecimentos(ByVal caminho As String) As clEstabelecimentos
        Dim CNN As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim records2 As New ADODB.Recordset
        Dim Estab_Ensino As String
        Dim ID_Escola As Long
        Dim ListaEsc As List(Of subclEstabelecimentos)
        Dim Anolectivo As Int16
        Dim recordsLinhas As New ADODB.Recordset
        Dim Escola As New clEscola("", "", "")

        ListaEsc = New List(Of subclEstabelecimentos)

        Dim servidor1 As String = VerificaServidor(caminho)
        ' The credentials and server come from the configuration located through caminho. If the
        ' user name is missing, VerificaCredencial falls back to the default given here.
        Dim Stringligacao As String = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        Stringligacao = Stringligacao & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        Stringligacao = Stringligacao & "Initial Catalog=Miretec;Data Source=" & servidor1

        Dim SQLCurrSec As String


        Try

            CNN.Open(Stringligacao)
            Dim CodigoEscolaLocal As String = ""
            ' This client-side location is set before the first Open and stays on rs for later
            ' opens. It makes RecordCount a real count at the check below; a server-side dynamic
            ' cursor could report -1 there and skip the loop.
            rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            rs.Open("select * from configServidor;", CNN, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
            Anolectivo = rs.Fields("anolectivo").Value
            rs.Close()

            ' UNION merges both establishment tables and drops exact duplicates, and rows with a
            ' blank name are excluded. For example, (3,"A") in both tables plus (5,"B") in
            ' c1_estabelecimentos yields two entries, ordered 3 then 5.
            SQLCurrSec = "select Distinct ID_Escola, Estab_Ensino from "
            SQLCurrSec = SQLCurrSec & "((SELECT        Estabelecimentos.ID_Escola, Estabelecimentos.Estab_Ensino "
            SQLCurrSec = SQLCurrSec & "FROM            Estabelecimentos where  Estabelecimentos.Estab_Ensino<>'' )  "
            SQLCurrSec = SQLCurrSec & "UNION "
            SQLCurrSec = SQLCurrSec & "(SELECT  c1_estabelecimentos.ID_Escola, c1_estabelecimentos.Estab_Ensino from  c1_estabelecimentos where  c1_Estabelecimentos.Estab_Ensino<>'')) as Lista "
            SQLCurrSec = SQLCurrSec & "order by ID_Escola"


            rs.Open(SQLCurrSec, CNN, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            If rs.RecordCount > 0 Then
                Do While rs.EOF <> True

                    Estab_Ensino = rs.Fields("Estab_Ensino").Value.ToString
                    ID_Escola = rs.Fields("ID_Escola").Value

                    Dim Estabelecimento As New subclEstabelecimentos(Estab_Ensino, ID_Escola)
                    ListaEsc.Add(Estabelecimento)
                    rs.MoveNext()
                Loop
            End If
            rs.Close()
            ' Only the first row of Escola is used. An empty table makes the field reads throw,
            ' which sends control to the Catch block.
            rs.Open("select * from Escola;", CNN, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)

            codigo_escola = rs.Fields("codigonovo").Value
            nome_escola = rs.Fields("escola").Value.ToString

            If rs.Fields("email").Value Is DBNull.Value Then
                mail_escola = ""
            Else
                mail_escola = rs.Fields("email").Value
            End If

            ' tipo_escola is stored only in the class field; it is not copied into the returned
            ' clEscola.
            tipo_escola = rs.Fields("ID_Tipo").Value

            rs.Close()

            Escola.Codigo_Escola = codigo_escola
            Escola.Nome_escola = nome_escola
            Escola.Mail_Escola = mail_escola

            Dim objeto2 As New clEstabelecimentos("", Escola, ListaEsc)
            Return objeto2

        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            Dim mensagem As String = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace
            ' On failure the message is returned along with whatever establishments were already
            ' collected. The school's code, name and e-mail may still be empty.
            Dim objeto3 As New clEstabelecimentos(mensagem, Escola, ListaEsc)
            Return objeto3
        Finally
            ' The check keeps Close from running when CNN.Open itself failed. This method owns the
            ' connection, unlike the list builders above.
            If CNN.State = ADODB.ObjectStateEnum.adStateOpen Then CNN.Close()
        End Try

    End Function

End Class
