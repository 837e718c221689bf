' Stand-in for ADODB, the COM library of ActiveX Data Objects, which cannot be had on Linux.
' It gives the members that ValreTec calls and hands the work on to PostgreSQL through Npgsql.
' One PostgreSQL database (Base) stands for the SQL Server instance; each catalog is a schema
' in it, picked by Initial Catalog. The T-SQL that the code sends is adapted in Traduzir.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adCmdText = 1
        adCmdTable = 2
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum SearchDirectionEnum
        adSearchForward = 1
    End Enum

    Public Enum AffectEnum
        adAffectAll = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        ' The PostgreSQL database that stands for the whole SQL Server instance.
        Private Const Base As String = "valretec"

        Friend Npg As NpgsqlConnection
        Friend ReadOnly Abertos As New List(Of Recordset)

        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(Npg Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ' Data Source is the host (empty is this machine), Initial Catalog the schema that
        ' unqualified names resolve to; User ID and Password are handed on.
        Public Sub Open(ByVal ConnectionString As String)
            Dim partes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each par As String In ConnectionString.Split(";"c)
                Dim i As Integer = par.IndexOf("="c)
                If i > 0 Then partes(par.Substring(0, i).Trim()) = par.Substring(i + 1).Trim()
            Next
            Dim csb As New NpgsqlConnectionStringBuilder()
            csb.Host = If(Valor(partes, "Data Source") = "", "localhost", Valor(partes, "Data Source"))
            csb.Database = Base
            csb.Username = Valor(partes, "User ID")
            csb.Password = Valor(partes, "Password")
            ' public holds the T-SQL functions of stubs/tsql.sql; pg_temp, where #tables go, comes
            ' last so that #Nocturno does not hide Nocturno.
            csb.SearchPath = Valor(partes, "Initial Catalog").ToLowerInvariant() & ",public,pg_temp"
            Npg = New NpgsqlConnection(csb.ConnectionString)
            Npg.Open()
        End Sub

        Private Shared Function Valor(ByVal partes As Dictionary(Of String, String), ByVal chave As String) As String
            Dim v As String = Nothing
            If partes.TryGetValue(chave, v) Then Return v
            Return ""
        End Function

        Public Sub Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1)
            Using cmd As NpgsqlCommand = Comando(CommandText, Nothing)
                RecordsAffected = cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' Closing the connection also closes the recordsets still open on it.
        Public Sub Close()
            For Each rs As Recordset In Abertos.ToArray()
                rs.Close()
            Next
            Npg.Close()
            Npg = Nothing
        End Sub

        Friend Function Comando(ByVal sql As String, ByVal parametros As Parameters) As NpgsqlCommand
            If Npg Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Dim cmd As New NpgsqlCommand(Traduzir(sql), Npg)
            If parametros IsNot Nothing Then
                For n As Integer = 1 To parametros.Lista.Count
                    cmd.Parameters.AddWithValue("p" & n, If(parametros.Lista(n - 1).Value, DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        ' Adapts the T-SQL outside string literals: [name] to a quoted name, Catalog.dbo.Table to
        ' schema.Table, #name to a temporary table, AS 'alias' to a quoted alias and each ? to a
        ' parameter @p1, @p2, ...
        Friend Shared Function Traduzir(ByVal sql As String) As String
            Dim sb As New StringBuilder()
            Dim n As Integer = 0
            For Each parte As Match In Regex.Matches(sql, "'(?:[^']|'')*'?|[^']+")
                Dim texto As String = parte.Value
                If texto.StartsWith("'") Then
                    If Regex.IsMatch(sb.ToString(), "\bAS\s*$", RegexOptions.IgnoreCase) Then
                        texto = """" & texto.Trim("'"c).Replace("''", "'").ToLowerInvariant() & """"
                    End If
                Else
                    texto = Regex.Replace(texto, "\[([^\]]*)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant() & """")
                    texto = Regex.Replace(texto, "\.dbo\.", ".", RegexOptions.IgnoreCase)
                    texto = Regex.Replace(texto, "#(?=\w)", "pg_temp.")
                    texto = Regex.Replace(texto, "\?", Function(m)
                                                         n += 1
                                                         Return "@p" & n
                                                     End Function)
                End If
                sb.Append(texto)
            Next
            Return sb.ToString()
        End Function
    End Class

    ' Every row is read when it opens, as with a client-side cursor, so RecordCount is exact.
    Public Class Recordset
        Friend Nomes As List(Of String)
        Friend Linhas As List(Of Object())
        Friend Posicao As Integer
        Friend Nova As Object()
        Private _fields As Fields
        Private tabela As String
        Private conexao As Connection

        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property Fields As Fields
            Get
                VerificarAberto()
                Return _fields
            End Get
        End Property

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(_fields Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Private Sub VerificarAberto()
            If _fields Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ' Source is SQL text, a table name with Options 2 (adCmdTable), or a Command.
        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            If _fields IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim sql As String
            Dim parametros As Parameters = Nothing
            tabela = Nothing
            If TypeOf Source Is Command Then
                Dim cmd As Command = DirectCast(Source, Command)
                conexao = cmd.ActiveConnection
                sql = cmd.CommandText
                parametros = cmd.Parameters
            Else
                conexao = DirectCast(ActiveConnection, Connection)
                sql = CStr(Source)
                If Options = CommandTypeEnum.adCmdTable Then
                    tabela = sql
                    sql = "SELECT * FROM " & tabela
                End If
            End If
            Nomes = New List(Of String)
            Linhas = New List(Of Object())
            Using cmd As NpgsqlCommand = conexao.Comando(sql, parametros)
                Using leitor As NpgsqlDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To leitor.FieldCount - 1
                        Nomes.Add(leitor.GetName(i))
                    Next
                    While leitor.Read()
                        Dim linha(leitor.FieldCount - 1) As Object
                        leitor.GetValues(linha)
                        Linhas.Add(linha)
                    End While
                End Using
            End Using
            Posicao = 0
            Nova = Nothing
            _fields = New Fields(Me)
            conexao.Abertos.Add(Me)
        End Sub

        Public Sub Close()
            VerificarAberto()
            conexao.Abertos.Remove(Me)
            _fields = Nothing
            Linhas = Nothing
            Nova = Nothing
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                VerificarAberto()
                Return Linhas.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Posicao >= RecordCount
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Posicao < 0 OrElse RecordCount = 0
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Posicao += 1
        End Sub

        Public Sub MoveFirst()
            Posicao = 0
        End Sub

        Public Sub MoveLast()
            Posicao = RecordCount - 1
        End Sub

        ' Criteria is "name = value" (value quoted or not); the search starts SkipRecords after
        ' the current row and ends at EOF when nothing matches.
        Public Sub Find(ByVal Criteria As String, Optional ByVal SkipRecords As Integer = 0, Optional ByVal SearchDirection As SearchDirectionEnum = SearchDirectionEnum.adSearchForward)
            Dim m As Match = Regex.Match(Criteria, "^\s*\[?([^=\]]+?)\]?\s*=\s*'?(.*?)'?\s*$")
            Dim campo As Field = Fields(m.Groups(1).Value)
            Posicao += SkipRecords
            Do While Not EOF AndAlso Not String.Equals(campo.Value.ToString(), m.Groups(2).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase)
                Posicao += 1
            Loop
        End Sub

        ' AddNew starts a row of the table opened with adCmdTable, filled through Fields, and
        ' Update inserts it. A row still pending when AddNew comes again is inserted first.
        Public Sub AddNew()
            If tabela Is Nothing Then Throw New InvalidOperationException("Current Recordset does not support updating.")
            Update()
            ReDim Nova(Nomes.Count - 1)
        End Sub

        Public Sub Update()
            If Nova Is Nothing Then Return
            Dim colunas As New List(Of String)
            Dim valores As New Parameters()
            For i As Integer = 0 To Nomes.Count - 1
                If Nova(i) IsNot Nothing Then
                    colunas.Add("""" & Nomes(i) & """")
                    valores.Append(New Parameter With {.Value = Nova(i)})
                End If
            Next
            Dim sql As String = "INSERT INTO " & tabela & " (" & String.Join(", ", colunas) & ") VALUES (" & String.Join(", ", colunas.ConvertAll(Function(c) "?")) & ")"
            If colunas.Count = 0 Then sql = "INSERT INTO " & tabela & " DEFAULT VALUES"
            Using cmd As NpgsqlCommand = conexao.Comando(sql, valores)
                cmd.ExecuteNonQuery()
            End Using
            Linhas.Add(Nova)
            Posicao = Linhas.Count - 1
            Nova = Nothing
        End Sub

        Public Sub UpdateBatch(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectAll)
            Update()
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            Me.rs = rs
        End Sub

        ' A String is a name, matched whatever its case (so Fields("1005") is the column "1005");
        ' a number is an index.
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf Index Is String Then
                    i = rs.Nomes.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Else
                    i = CInt(Index)
                End If
                If i < 0 OrElse i >= rs.Nomes.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return New Field(rs, i)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return rs.Nomes.Count
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim lista As New List(Of Field)
            For i As Integer = 0 To Count - 1
                lista.Add(New Field(rs, i))
            Next
            Return lista.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset
        Private ReadOnly indice As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal indice As Integer)
            Me.rs = rs
            Me.indice = indice
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return rs.Nomes(indice)
            End Get
        End Property

        ' SQL NULL is DBNull.Value. While AddNew is pending the value is that of the new row.
        Public Property Value As Object
            Get
                If rs.Nova IsNot Nothing Then Return If(rs.Nova(indice), DBNull.Value)
                If rs.BOF OrElse rs.EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return rs.Linhas(rs.Posicao)(indice)
            End Get
            Set(ByVal valor As Object)
                If rs.Nova Is Nothing Then Throw New InvalidOperationException("Current Recordset does not support updating.")
                rs.Nova(indice) = valor
            End Set
        End Property
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New Parameters()

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Value = Value}
        End Function
    End Class

    ' The parameters are bound to the ? marks of the command text in the order they are appended.
    Public Class Parameters
        Friend ReadOnly Lista As New List(Of Parameter)

        Public Sub Append(ByVal Parameter As Parameter)
            Lista.Add(Parameter)
        End Sub
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

End Namespace
