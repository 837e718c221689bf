''' <summary>
''' Declares the read-only shapes that results take and the row shapes those results carry. A result
''' interface pairs an MSG string with either an IEscola or a Numero, and holds a List(Of ...) of
''' rows; each sub-interface describes a single row. The list and row properties are typed with the
''' concrete subcl... classes from clEstruturaDeDados rather than with the row interfaces, so any
''' implementation has to build those classes. IEscola is the only interface here with setters, and
''' the two structures at the end are mutable value types with public fields.
''' </summary>
Public Interface IAluno
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property Aluno() As subclAluno
End Interface

''' <summary>
''' Same layout as IAluno but with many rows; a consumer that walks properties, as Mostrar in the
''' example does, prints "ListaAlunos = (nada)" when the list is Nothing and only the heading
''' "ListaAlunos:" when it is empty.
''' </summary>
Public Interface IAlunos
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaAlunos() As List(Of subclAluno)
End Interface

''' <summary>
''' Carries a Numero where the others carry an IEscola; each row repeats its own Numero, and nothing
''' in these types ties the two values together.
''' </summary>
Public Interface IAlunosAnosLectivos
    ReadOnly Property MSG() As String
    ReadOnly Property Numero() As Long
    ReadOnly Property ListaAnosLectivos() As List(Of subclAlunosAnosLectivos)
End Interface

''' <summary>
''' The only interface in this file with setters, so the IEscola held by any result can be changed
''' by whoever receives it.
''' </summary>
Public Interface IEscola
    Property Codigo_Escola() As String
    Property Nome_escola() As String
    Property Mail_Escola() As String
End Interface

Public Interface IEstabelecimentos
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaEstabelecimentos() As List(Of subclEstabelecimentos)
End Interface

Public Interface IFaltasAluno
    ReadOnly Property MSG() As String
    ReadOnly Property Numero() As Long
    ReadOnly Property ListaFaltas() As List(Of subclFalta)
End Interface

''' <summary>
''' NAlineas and Alineas are separate members, and the contract does not require NAlineas to equal
''' Alineas.Length.
''' </summary>
Public Interface INotasFaltasD
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property NAlineas() As Integer
    ReadOnly Property Alineas() As tpAlineas()
    ReadOnly Property ListaNotasFaltasD() As List(Of subclNotasFaltasD)
End Interface

Public Interface INotasFaltasN
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaNotasFaltasN() As List(Of subclNotasFaltasN)
End Interface

Public Interface INotasFaltasP
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaNotasFaltasP() As List(Of subclNotasFaltasP)
End Interface

Public Interface INotasFaltasV
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaNotasFaltasV() As List(Of subclNotasFaltasV)
End Interface

''' <summary>
''' Same members as INotasFaltasD apart from the list, whose rows are subclRegBiografico.
''' </summary>
Public Interface IRegBiografico
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property NAlineas() As Integer
    ReadOnly Property Alineas() As tpAlineas()
    ReadOnly Property ListaRegBiografico() As List(Of subclRegBiografico)
End Interface

Public Interface ITurmas
    ReadOnly Property MSG() As String
    ReadOnly Property Escola() As IEscola
    ReadOnly Property ListaTurmas() As List(Of subclTurmas)
End Interface

''' <summary>
''' VB ignores case in identifiers, so the capital S here makes no difference to how the name
''' resolves; it still has to differ in letters from every other declared name.
''' </summary>
Public Interface SubIAlunosAnosLectivos
    ReadOnly Property Numero() As Long
    ReadOnly Property AnoLectivo() As Integer
    ReadOnly Property Designacao() As String
    ReadOnly Property Regime() As String
    ReadOnly Property Activo() As Boolean
End Interface

''' <summary>
''' The Date members cannot be Nothing: when a builder passes Nothing for one of them, a consumer
''' reads #1/1/0001#.
''' </summary>
Public Interface subIAluno

    ReadOnly Property Ano() As String
    ReadOnly Property Turma() As String
    ReadOnly Property ID_Estabelecimento() As Long
    ReadOnly Property Estab_Ensino_Agrup() As String
    ReadOnly Property NUMERO() As Long
    ReadOnly Property NOME() As String
    ReadOnly Property NASCIMENTO() As Date
    ReadOnly Property BI() As Long
    ReadOnly Property NFISCAL() As String
    ReadOnly Property Data_BI() As Date
    ReadOnly Property Residencia() As String
    ReadOnly Property ID_Codigo_Postal() As Long
    ReadOnly Property Localidade() As String
    ReadOnly Property TELEFONE1() As String
    ReadOnly Property TELEFONE2() As String
    ReadOnly Property TELEFONE3() As String
    ReadOnly Property Telemovel() As String
    ReadOnly Property EMAIL() As String
    ReadOnly Property SEXO() As String
    ReadOnly Property Regime() As String
    ReadOnly Property ID_Naturalidade() As Long
    ReadOnly Property ID_Nacionalidade() As Long
    ReadOnly Property EncEdu() As String
    ReadOnly Property NomeEnc() As String
    ReadOnly Property TelefoneEnc() As String
    ReadOnly Property PAI() As String
    ReadOnly Property MAE() As String
    ReadOnly Property NFISCALPAI() As String
    ReadOnly Property NFISCALMAE() As String
    ReadOnly Property Escalao_Ase() As String

    'Inref
    ReadOnly Property Id_AusentarLivre() As Boolean
    ReadOnly Property Id_AusentarAlmoco() As Boolean
    ReadOnly Property Id_AusentarUltimo() As Boolean
    ''' <summary>
    ''' The declaration order puts ResidenciaEnc before ID_Codigo_Postal_Enc, but the subclAluno
    ''' constructor takes these two the other way round.
    ''' </summary>
    ReadOnly Property ResidenciaEnc() As String
    ReadOnly Property ID_Codigo_Postal_Enc() As Long
    ReadOnly Property LocalidadeEnc() As String
End Interface


Public Interface subIEstabelecimentos

    ReadOnly Property Estabelecimento() As String
    ReadOnly Property ID_Estabelecimento() As Long
End Interface

''' <summary>
''' Tempo and Periodo are Integers and Data is a Date, so none of them can be Nothing; passing
''' Nothing gives 0 or #1/1/0001#.
''' </summary>
Public Interface subIFalta
    ReadOnly Property NUMERO() As Long
    ReadOnly Property Disciplina() As String
    ReadOnly Property DisciplinaReduzido() As String
    ReadOnly Property Falta() As String
    ReadOnly Property Tempo() As Integer
    ReadOnly Property Periodo() As Integer
    ReadOnly Property Data() As Date
End Interface

Public Interface subIModulosFaltas
    ReadOnly Property Numero() As Long
    ReadOnly Property NumeroModulo() As Integer
    ReadOnly Property Modulo() As String
    ReadOnly Property FaltaModuloI() As Integer
    ReadOnly Property FaltaModuloJ() As Integer
End Interface

''' <summary>
''' NotaModulo is an Integer here but a String in subIModulosNotasFaltasV, so the two kinds of
''' module row cannot share one list without converting it.
''' </summary>
Public Interface subIModulosNotas
    ReadOnly Property Numero() As Long
    ReadOnly Property NumeroModulo() As Integer
    ReadOnly Property Modulo() As String
    ReadOnly Property NotaModulo() As Integer
    ReadOnly Property DataNota() As Date
End Interface

Public Interface subIModulosNotasFaltasV
    ReadOnly Property Numero() As Long
    ReadOnly Property NumeroModulo() As Integer
    ReadOnly Property Tempos() As Integer
    ReadOnly Property FaltasI() As Integer
    ReadOnly Property FaltasJ() As Integer
    ReadOnly Property NotaModulo() As String
    ReadOnly Property DataNota() As Date
End Interface

''' <summary>
''' Every member from P1 to Situacao is a String, so consumers receive text and have to parse it
''' before doing any arithmetic with it.
''' </summary>
Public Interface subINotasFaltasD
    ReadOnly Property Numero() As Long
    ReadOnly Property Ano() As String
    ReadOnly Property Turma() As String
    ReadOnly Property Ordem() As Integer
    ReadOnly Property Disciplina() As String
    ReadOnly Property P1() As String
    ReadOnly Property P2() As String
    ReadOnly Property P3() As String
    ReadOnly Property AI1() As String
    ReadOnly Property AI2() As String
    ReadOnly Property AI3() As String
    ReadOnly Property PG() As String
    ReadOnly Property CI() As String
    ReadOnly Property AE() As String
    ReadOnly Property FI() As String
    ReadOnly Property FJ() As String
    ReadOnly Property F1() As String
    ReadOnly Property F2() As String
    ReadOnly Property CFD() As String
    ReadOnly Property CIF() As String
    ReadOnly Property Situacao() As String
    ReadOnly Property Data_Situacao() As Date
    ReadOnly Property ConsultaWeb1() As Boolean
    ReadOnly Property ConsultaWeb2() As Boolean
    ReadOnly Property ConsultaWeb3() As Boolean
End Interface

''' <summary>
''' This row has no Ano, and its FaltasInj and FaltasJus are Integers.
''' </summary>
Public Interface subINotasFaltasN
    ReadOnly Property Numero() As Long
    ReadOnly Property Turma() As String
    ReadOnly Property Ordem() As Integer
    ReadOnly Property Disciplina() As String
    ReadOnly Property Unidade() As Integer
    ReadOnly Property Nota_Sit() As String
    ReadOnly Property Data_Situacao() As Date
    ReadOnly Property FaltasInj() As Integer
    ReadOnly Property FaltasJus() As Integer
    ReadOnly Property ConsultaWeb1() As Boolean
    ReadOnly Property ConsultaWeb2() As Boolean
    ReadOnly Property ConsultaWeb3() As Boolean
End Interface

''' <summary>
''' Ano is an Integer here and in subINotasFaltasV, but a String in the D, RegBiografico and Aluno
''' rows, so copying it between them needs a conversion.
''' </summary>
Public Interface subINotasFaltasP
    ReadOnly Property Numero() As Long
    ReadOnly Property Ano() As Integer
    ReadOnly Property Turma() As String
    ReadOnly Property Ordem() As Integer
    ReadOnly Property Disciplina() As String
    ReadOnly Property SitMatricula() As String
    ReadOnly Property CargaHoraria() As Integer
    ReadOnly Property ClassificacaoFinal() As Integer
    ReadOnly Property FaltasInj() As Integer
    ReadOnly Property FaltasJus() As Integer
    ''' <summary>
    ''' This is a nested list of concrete subclModulosNotas; a property walker such as Mostrar
    ''' prints it one indentation level deeper under each row.
    ''' </summary>
    ReadOnly Property NotasModulos() As List(Of subclModulosNotas)
End Interface

Public Interface subINotasFaltasV
    ReadOnly Property Numero() As Long
    ReadOnly Property Ano() As Integer
    ReadOnly Property Turma() As String
    ReadOnly Property Ordem() As Integer
    ReadOnly Property Disciplina() As String
    ReadOnly Property SitMatricula() As String
    ReadOnly Property ClassificacaoFinal() As Integer
    ReadOnly Property NotasModulosFaltas() As List(Of subclModulosNotasFaltasV)
End Interface

''' <summary>
''' This shares most members with subINotasFaltasD, but it adds PE and has no AI1 to AI3, CIF or
''' ConsultaWeb flags.
''' </summary>
Public Interface subIRegBiografico
    ReadOnly Property Numero() As Long
    ReadOnly Property Ano() As String
    ReadOnly Property Turma() As String
    ReadOnly Property Ordem() As Integer
    ReadOnly Property Disciplina() As String
    ReadOnly Property P1() As String
    ReadOnly Property P2() As String
    ReadOnly Property P3() As String
    ReadOnly Property PG() As String
    ReadOnly Property PE() As String
    ReadOnly Property CI() As String
    ReadOnly Property AE() As String
    ReadOnly Property FI() As String
    ReadOnly Property FJ() As String
    ReadOnly Property F1() As String
    ReadOnly Property F2() As String
    ReadOnly Property CFD() As String
    ReadOnly Property Situacao() As String
    ReadOnly Property Data_Situacao() As Date
End Interface

''' <summary>
''' ID_Estabelecimento is declared last here but is passed fifth to the subclTurmas constructor.
''' </summary>
Public Interface subITurmas
    ReadOnly Property Ano_Ciclo() As String
    ReadOnly Property Turma() As String
    ReadOnly Property Ciclo() As String
    ReadOnly Property NAlunos() As Integer
    ReadOnly Property ConsultaWeb1() As Boolean
    ReadOnly Property ConsultaWeb2() As Boolean
    ReadOnly Property ConsultaWeb3() As Boolean
    ReadOnly Property ID_Estabelecimento() As Long
End Interface

''' <summary>
''' Because this is a structure, assigning it copies all six fields, and changing the copy leaves
''' the original as it was. Its members are public fields rather than properties, so printing based
''' on GetProperties, such as Mostrar, lists none of them.
''' </summary>
Public Structure Ano_Turma_Regime
    Public Ano As String
    Public Turma As String
    Public Regime As String
    Public Caminho_Winga As String
    Public Numero As Long
    Public Ano_Lectivo As Integer
End Structure

''' <summary>
''' Tipo and Pag are Shorts, limited to -32768..32767. When Mostrar walks an Alineas array, each
''' element is a value type and is printed with ToString, which for a structure with no ToString of
''' its own gives the type name, not the fields.
''' </summary>
Public Structure tpAlineas
    Public Alinea As String
    Public Descr As String
    Public Tipo As Short
    Public Pag As Short
End Structure
