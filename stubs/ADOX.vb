' Stand-in for ADOX, the COM library of ADO Extensions for DDL and Security, which cannot be had
' on Linux. The Catalog lists the tables, views and procedures of the schema that its
' ActiveConnection works in, read from PostgreSQL's information_schema.
Imports System.Collections
Imports System.Collections.Generic

Namespace ADOX

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection
        Public ReadOnly Property Tables As Colecao(Of Table)
        Public ReadOnly Property Views As Colecao(Of View)
        Public ReadOnly Property Procedures As Colecao(Of Procedure)

        Public Sub New()
            Tables = New Colecao(Of Table)(Me, "SELECT table_name FROM information_schema.tables WHERE table_schema = current_schema() AND table_type = 'BASE TABLE'")
            Views = New Colecao(Of View)(Me, "SELECT table_name FROM information_schema.views WHERE table_schema = current_schema()")
            Procedures = New Colecao(Of Procedure)(Me, "SELECT routine_name FROM information_schema.routines WHERE routine_schema = current_schema()")
        End Sub
    End Class

    ''' <summary>
    ''' The list stays empty until Refresh is called, unlike ADOX, whose collections fill themselves
    ''' from the connection when they are first read.
    ''' </summary>
    Public Class Colecao(Of T As {Objecto, New})
        Implements IEnumerable

        Private ReadOnly catalogo As Catalog
        Private ReadOnly consulta As String
        Private ReadOnly itens As New List(Of T)

        Friend Sub New(ByVal catalogo As Catalog, ByVal consulta As String)
            Me.catalogo = catalogo
            Me.consulta = consulta
        End Sub

        Public Sub Refresh()
            Dim rs As New ADODB.Recordset()
            rs.Open(consulta, catalogo.ActiveConnection)
            itens.Clear()
            Do While Not rs.EOF
                itens.Add(New T With {.Name = rs.Fields(0).Value.ToString()})
                rs.MoveNext()
            Loop
            rs.Close()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return itens.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class Objecto
        Public Property Name As String
    End Class

    Public Class Table
        Inherits Objecto
    End Class

    Public Class View
        Inherits Objecto
    End Class

    Public Class Procedure
        Inherits Objecto
    End Class

End Namespace
