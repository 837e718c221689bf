' Lists the school years a student is enrolled in, after checking a licence in the Miretec SQL
' Server database, and holds the string helpers used around that check. VerificaServidor and
' VerificaCredencial read sql.ini in the folder given by caminho to build the connection string.
' Lista_AnosLectivos_RegBio_2_3_S_P_N then opens the connection and calls VerificarLicenca before
' it runs any query. The years come from Matric_Ident and from Nocturno, and each one is copied
' into a session temporary table. Each helper catches its own errors, passes the message and stack
' trace to Gera_Xml2 with caminho, and returns an empty or False result.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports ADOX
Imports adodb
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class trunca042007
#Region "Funções de Tratamento de Strings"

    ''' <summary>
    ''' Encrypts from_text with a stream that is repeatable from Password. Rnd(-1) followed by
    ''' Randomize(seed) resets the VB generator, so the same password always produces the same
    ''' sequence of Rnd values. Characters from space up to Asc("ÿ") are shifted by CLng(225*Rnd())
    ''' modulo 224 inside that range, and all other characters are dropped. For example, "A" (65)
    ''' gives bten 33, and with temp 200 the result is (33+200) Mod 224 = 9, plus 32 = 41, which is
    ''' ")".
    ''' </summary>
    Private Sub Cipher(ByVal Password As String, ByVal from_text As String, ByVal to_text As String, ByVal caminho As String)
        Dim i As Integer
        Dim bten As Integer
        Dim temp As Long
        Dim Tam As Integer
        Try
            temp = NumericPassword(Password, caminho)

            Rnd(-1)
            Randomize(temp)

            Tam = Len(from_text)
            For i = 1 To Tam
                bten = Asc(Mid$(from_text, i, 1))

                If (bten >= Asc(" ")) And (bten <= Asc("ÿ")) Then
                    bten = bten - Asc(" ")
                    temp = CLng(225 * Rnd())

                    bten = ((bten + temp) Mod 224)
                    bten = bten + Asc(" ")
                    to_text = to_text & Chr(bten)
                End If
            Next i
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the first Licenças row whose Versao equals "Major.Minor" (for example
    ''' Major 3 and Minor 2 give '3.2') holds Chave in the column named by TipoPrograma. Trim turns
    ''' the Long into that column name, so 1005 becomes "1005". No rows, a different value, or any
    ''' error gives False.
    ''' </summary>
    Private Function VerificarChave(ByRef cnn1 As adodb.Connection, ByVal Chave As String, ByVal TipoPrograma As Long, ByVal Major As Integer, ByVal Minor As Integer, ByVal caminho As String) As Boolean
        Dim Rst As New adodb.Recordset
        Dim SQL As String
        Try
            SQL = "SELECT * FROM Licenças "
            SQL = SQL & " WHERE (Versao)='" & Major & "." & Minor & "'"

            Rst.Open(SQL, cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            If Rst.RecordCount > 0 AndAlso Rst.Fields(Trim(TipoPrograma)).Value.ToString = Chave Then
                VerificarChave = True
                Rst.Close()
                Exit Function
            End If
            VerificarChave = False
            Rst.Close()
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            VerificarChave = False
        End Try

    End Function

    ''' <summary>
    ''' Derives a numeric key from the character codes of txtRegisto and returns it as a string, or
    ''' "" on error. Temporaria seeds the sum with the current year times (Escola_CodCliente + 123).
    ''' Example without Temporaria: "AB2" sums to 65+66+50 = 181, and TipoPrograma 1005 has
    ''' Right(…,3) = "005", which is 5. Then 181*(1005/3) = 60635, minus 3*(1005/5) = 603, gives
    ''' 60032. The text ends in "2", so CInt(1005/3) = 335 is subtracted, which gives 59697.
    ''' </summary>
    Private Function GerarChave(ByVal txtRegisto As String, ByVal TipoPrograma As Long, ByVal Escola_CodCliente As Integer, ByVal caminho As String, Optional ByVal Temporaria As Boolean = False) As String
        Dim i As Integer
        Try
            Dim chave As Long
            If Temporaria Then
                chave = Year(Now) * (Escola_CodCliente + 123)
            End If

            For i = 1 To Len(txtRegisto)
                chave = chave + Asc(Mid(txtRegisto, i, 1))
            Next

            If Right(txtRegisto, 1) = "2" Then
                GerarChave = Math.Round(Math.Abs((Math.Round(chave * (TipoPrograma / Len(txtRegisto)), 0) - Len(txtRegisto) * (TipoPrograma / CInt(Right(TipoPrograma, 3))))), 0) - CInt(TipoPrograma / 3)
            Else
                GerarChave = Math.Round(Math.Abs((Math.Round(chave * (TipoPrograma / Len(txtRegisto)), 0) - Len(txtRegisto) * (TipoPrograma / CInt(Right(TipoPrograma, 3))))), 0) + CInt(TipoPrograma / 3)
            End If


        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            GerarChave = ""
        End Try

    End Function

    ''' <summary>
    ''' Folds the password into a Long, XORing each character code shifted by two rotating amounts.
    ''' S3 steps by 7 modulo 19 and S4 steps by 13 modulo 23. Example "AB": the first character
    ''' gives 65 Xor 65 = 0. The second gives 66*2^7 = 8448 Xor 66*2^13 = 540672, which is 549120.
    ''' An empty password gives 0.
    ''' </summary>
    Private Function NumericPassword(ByVal Password As String, ByVal caminho As String) As Long
        Dim numval As Long
        Dim i As Integer
        Dim S3 As Long, S4 As Long
        Dim Tam As Integer
        Dim CharVal As Long
        Try
            Tam = Len(Password)
            For i = 1 To Tam
                numval = Asc(Mid(Password, i, 1))
                CharVal = CharVal Xor (numval * (2 ^ S3))
                CharVal = CharVal Xor (numval * (2 ^ S4))
                S3 = (S3 + 7) Mod 19
                S4 = (S4 + 13) Mod 23
            Next
            NumericPassword = CharVal
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
        End Try
    End Function

    ''' <summary>
    ''' Pads Txt to Tam with the first character of caracter, using a space when caracter is empty.
    ''' The code puts the padding on the left for Just 1, on the right for -1, and on both sides for
    ''' 0; any other value gives "". Txt that is longer than Tam is returned unchanged.
    ''' </summary>
    Private Function F_Campo(ByVal Txt As String, ByVal Tam As Integer, ByVal Just As Integer, ByVal caminho As String, Optional ByVal caracter As String = " ") As String
        'just 1-esquerda; 0-centro; -1 direita
        Try
            Dim Str As String
            Dim x As Integer
            Dim Aux As String
            If caracter = "" Then caracter = " "
            If Len(caracter) > 1 Then caracter = Left(caracter, 1)
            ' abcde   10
            Select Case Just

                Case 1
                    Aux = New String(CType((caracter), Char), CInt(IIf(Tam - Len(Txt) < 0, 0, Tam - Len(Txt))))
                    Str = Aux & Txt

                Case -1
                    Aux = New String(CType((caracter), Char), CInt(IIf(Tam - Len(Txt) < 0, 0, Tam - Len(Txt))))
                    Str = Txt & Aux

                Case 0
                    ' The half is assigned to an Integer, so it is rounded to even. "abcde" with
                    ' Tam 10 has a padding of 5, and 2.5 rounds to 2, so the result is 9
                    ' characters long.
                    x = CInt(IIf(Tam - Len(Txt) < 0, 0, Tam - Len(Txt))) / 2
                    Aux = New String(CType((caracter), Char), x)
                    Str = Aux & Txt & Aux
                Case Else
                    Str = ""
            End Select
            F_Campo = Str
        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)
            F_Campo = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the Servidor value from sql.ini only when that file's usawingasql flag is true. A
    ''' missing file or a false flag gives "", which leaves Data Source empty in the caller's
    ''' connection string.
    ''' </summary>
    Private Function VerificaServidor(ByVal caminho As String) As String
        Dim strSQLServer As String
        Dim usawingasql As Boolean
        If Dir(caminho & "\sql.ini", FileAttribute.Archive) <> "" Then
            Dim p_Section_t As String
            Dim p_Key_t As String
            Dim p_Buffer_t As String

            p_Section_t = "Configuracao"
            p_Key_t = "Servidor"
            p_Buffer_t = Space(255)
            Dim L_Ret_t As String
            L_Ret_t = GetPrivateProfileString(p_Section_t, p_Key_t, _
               "", p_Buffer_t, 255, caminho & "\sql.ini").ToString
            ' After Trim, the buffer holds the value followed by the terminator that the call
            ' writes, and Mid drops that last character.
            strSQLServer = Mid(Trim(p_Buffer_t), 1, Len(Trim(p_Buffer_t)) - 1)

            p_Key_t = "usawingasql"
            p_Buffer_t = Space(255)
            L_Ret_t = GetPrivateProfileString(p_Section_t, p_Key_t, _
               "False", p_Buffer_t, 255, caminho & "\sql.ini").ToString
            ' The text is converted implicitly to Boolean, so it must read as True or False. The
            ' key defaults to "False", and any other text raises an exception that this method
            ' does not catch.
            usawingasql = Mid(Trim(p_Buffer_t), 1, Len(Trim(p_Buffer_t)) - 1)
        Else
            Return ""
        End If
        If usawingasql Then

            Return strSQLServer

        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Same read as VerificaServidor, but for the Servidorprofissional key and with no flag check.
    ''' A missing file gives "".
    ''' </summary>
    Private Function VerificaServidorProfissional(ByVal caminho As String) As String
        Dim strSQLServer As String
        If Dir(caminho & "\sql.ini", FileAttribute.Archive) <> "" Then
            Dim p_Section_t As String
            Dim p_Key_t As String
            Dim p_Buffer_t As String

            p_Section_t = "Configuracao"
            p_Key_t = "Servidorprofissional"
            p_Buffer_t = Space(255)
            Dim L_Ret_t As String

            L_Ret_t = GetPrivateProfileString(p_Section_t, p_Key_t, _
               "", p_Buffer_t, 255, caminho & "\sql.ini").ToString
            strSQLServer = Mid(Trim(p_Buffer_t), 1, Len(Trim(p_Buffer_t)) - 1)

            Return strSQLServer

        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Reads p_Key_t of sql.ini's Configuracao section, or gives omissao when the file or the key
    ''' is missing. The connection strings take their login (Utilizador) and Password from here.
    ''' </summary>
    Private Function VerificaCredencial(ByVal caminho As String, ByVal p_Key_t As String, ByVal omissao As String) As String
        Dim p_Buffer_t As String = Space(255)
        GetPrivateProfileString("Configuracao", p_Key_t, omissao, p_Buffer_t, 255, caminho & "\sql.ini")
        Return Mid(Trim(p_Buffer_t), 1, Len(Trim(p_Buffer_t)) - 1)
    End Function



#End Region
#Region "Funções que devolvem uma colecção"

#Region "Modulo Alunos e turmas"

    ''' <summary>
    ''' Builds the list of school years for student Numero. Years from Matric_Ident are tagged with
    ''' regime "R", and years above 0 from Nocturno are tagged "N". A year present in both tables
    ''' therefore appears twice, once for each regime. Activo is set when a year equals
    ''' configServidor.anolectivo. If the licence fails, the method returns a message with Num 0 and
    ''' a list of Nothing. An exception returns the message and stack trace, with the list still
    ''' Nothing unless the failure happened after it was assigned.
    ''' </summary>
    Public Function Lista_AnosLectivos_RegBio_2_3_S_P_N(ByVal Numero As Long, ByVal caminho As String) As clAlunosAnosLectivos
        Dim MSG As String
        Dim SQL As String
        Dim Numdesig As Integer
        'Declara variáveis;
        Dim Desig As String
        Dim Num As Long
        Dim AnoLectivoActivo As Integer
        Dim regime As String
        Dim RecTempAnosLectVer As ADODB.Recordset
        Dim RecTempAnosLect As ADODB.Recordset
        Dim RstObsDisc As ADODB.Recordset
        Dim AnosLect As List(Of subclAlunosAnosLectivos)
        Dim Activo As Boolean
        Dim ListaDisc As List(Of subclAlunosAnosLectivos) = Nothing
        Dim cnn1 As New ADODB.Connection
        RecTempAnosLectVer = New ADODB.Recordset
        RecTempAnosLect = New ADODB.Recordset
        RstObsDisc = New ADODB.Recordset
        AnosLect = New List(Of subclAlunosAnosLectivos)
        Dim Cliente As String
        ' These reads run before the Try, so an exception raised inside VerificaServidor reaches
        ' the caller directly.
        Cliente = "Provider=SQLOLEDB.1;Password=" & VerificaCredencial(caminho, "Password", "") & ";"
        Cliente = Cliente & "Persist Security Info=True;User ID=" & VerificaCredencial(caminho, "Utilizador", "Trunca") & ";"
        Cliente = Cliente & "Initial Catalog=Miretec;Data Source=" & VerificaServidor(caminho)
        Try
            'Abre Escola/Base de Dados Miretec
            cnn1.Open(Cliente)
            ' The licence check uses the same open connection, and programme type 1005 selects the
            ' Licenças column it compares.
            If VerificarLicenca(cnn1, 1005, caminho, False) = False Then
                Gera_Xml2("Licença Inválida ou inexistente!", caminho)

                MSG = "Licença Inválida ou inexistente!"
                Return New clAlunosAnosLectivos(MSG, Num, ListaDisc)

            End If
            RecTempAnosLectVer.Open("select * from configServidor;", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            ' This reads only the first row of configServidor. An empty table fails at this line,
            ' and the Catch below turns that failure into the returned message.
            AnoLectivoActivo = RecTempAnosLectVer.Fields("anolectivo").Value
            RecTempAnosLectVer.Close()

            ' A # table lives only in this connection's session. Because each call opens a new
            ' connection, the create does not clash with an earlier call, and the table is dropped
            ' when the Finally closes cnn1.
            SQL = "create table #AnosLectivos_RegBio("
            SQL = SQL & "AnoLectivo integer not null, "
            SQL = SQL & "Designacao integer not null, "
            SQL = SQL & "Regime integer, "
            SQL = SQL & "Activo bit DEFAULT 0 )"

            cnn1.Execute(SQL)

            SQL = "SELECT distinct Matric_Ident.Numero, Matric_Ident.AnoLectivo "
            SQL = SQL & "From Matric_Ident "
            SQL = SQL & "WHERE (((Matric_Ident.Numero)=" & Numero & "));"

            RecTempAnosLectVer.Open(SQL, cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            RecTempAnosLect.Open("select * from #AnosLectivos_RegBio;", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

            If RecTempAnosLectVer.RecordCount > 0 Then

                Do While Not RecTempAnosLectVer.EOF
                    RecTempAnosLect.AddNew()

                    Numdesig = RecTempAnosLectVer.Fields("AnoLectivo").Value
                    ' The designation is the year and the next one joined by a slash, so year 15
                    ' becomes "15/16".
                    Desig = Trim(RecTempAnosLectVer.Fields("AnoLectivo").Value.ToString & "/" & Val(RecTempAnosLectVer.Fields("AnoLectivo").Value) + 1)
                    regime = "R"
                    Activo = False
                    If CInt(RecTempAnosLectVer.Fields("AnoLectivo").Value) = AnoLectivoActivo Then
                        Activo = True
                    End If
                    ' Only AnoLectivo and Designacao are written to the temporary table; Regime
                    ' stays null and Activo keeps its default of 0. The returned list is built
                    ' from the local values instead.
                    RecTempAnosLect.Fields("AnoLectivo").Value = Numdesig
                    RecTempAnosLect.Fields("Designacao").Value = Numdesig
                    RecTempAnosLect.Update()
                    Dim subalALV As New subclAlunosAnosLectivos(Numero, Numdesig, Desig, regime, Activo)

                    AnosLect.Add(subalALV)
                    RecTempAnosLectVer.MoveNext()
                Loop

            End If

            RecTempAnosLect.Close()
            RecTempAnosLectVer.Close()

            SQL = "SELECT Nocturno.Numero, Nocturno.AnoLectivo "
            SQL = SQL & "From Nocturno "
            SQL = SQL & "GROUP BY Nocturno.Numero, Nocturno.AnoLectivo "
            ' HAVING with Numero filters after grouping and also drops year 0 or below. The
            ' grouping gives one row for each year, just like the DISTINCT in the first query.
            SQL = SQL & "HAVING (((Nocturno.AnoLectivo)>0) AND ((Nocturno.Numero)=" & Numero & "));"


            RecTempAnosLectVer.Open(SQL, cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
            RecTempAnosLect.Open("select * from #AnosLectivos_RegBio;", cnn1, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)


            If RecTempAnosLectVer.RecordCount > 0 Then

                Do While Not RecTempAnosLectVer.EOF
                    RecTempAnosLect.AddNew()

                    Numdesig = RecTempAnosLectVer.Fields("AnoLectivo").Value
                    Desig = Trim(RecTempAnosLectVer.Fields("AnoLectivo").Value.ToString & "/" & Val(RecTempAnosLectVer.Fields("AnoLectivo").Value) + 1)

                    regime = "N"
                    Activo = False
                    If CInt(RecTempAnosLectVer.Fields("AnoLectivo").Value) = AnoLectivoActivo Then Activo = True
                    RecTempAnosLect.Fields("AnoLectivo").Value = Numdesig
                    RecTempAnosLect.Fields("Designacao").Value = Numdesig
                    RecTempAnosLect.Update()
                    Dim subalALN As New subclAlunosAnosLectivos(Numero, Numdesig, Desig, regime, Activo)

                    AnosLect.Add(subalALN)

                    RecTempAnosLectVer.MoveNext()


                Loop

            End If
            RecTempAnosLect.Close()
            RecTempAnosLectVer.Close()

            MSG = ""
            Num = Numero
            ListaDisc = AnosLect
            ' An empty result is not treated as an error: the empty list is returned together with
            ' this message.
            If ListaDisc.Count = 0 Then
                MSG = "Não existem Anos Lectivos"
            End If
            Return New clAlunosAnosLectivos(MSG, Num, ListaDisc)

        Catch ex As Exception
            Gera_Xml2("Mensagem: " & ex.Message & " Linha: " & ex.StackTrace, caminho)

            MSG = "Mensagem: " & ex.Message & " Linha: " & ex.StackTrace
            Return New clAlunosAnosLectivos(MSG, Num, ListaDisc)

        Finally
            ' This runs on every path, including the early licence return, so the connection and
            ' its temporary table never outlive the call.
            If cnn1.State = ObjectStateEnum.adStateOpen Then cnn1.Close()
        End Try
    End Function

#End Region
#End Region
End Class
