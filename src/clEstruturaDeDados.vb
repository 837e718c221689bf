' The data classes that trunca042007 hands back, one for each interface in Interfaces.vb.
' Each constructor takes its values in the order that the calls pass them.
Public Module clEstruturaDeDados

    ''' <summary>
    ''' Concrete IEscola with ordinary read/write auto-properties, so unlike every other class in
    ''' this module its values can be changed after construction, either through the class or
    ''' through IEscola.
    ''' </summary>
    Public Class clEscola
        Implements IEscola

        Public Property Codigo_Escola As String Implements IEscola.Codigo_Escola
        Public Property Nome_escola As String Implements IEscola.Nome_escola
        Public Property Mail_Escola As String Implements IEscola.Mail_Escola

        ''' <summary>
        ''' Each parameter has the same name as a property, and VB names ignore case, so inside the
        ''' body the bare name means the parameter. The Me. prefix is what stores each value into
        ''' the property instead of assigning the parameter to itself, and every constructor below
        ''' relies on the same pattern.
        ''' </summary>
        Public Sub New(ByVal Codigo_Escola As String, ByVal Nome_escola As String, ByVal Mail_Escola As String)
            Me.Codigo_Escola = Codigo_Escola
            Me.Nome_escola = Nome_escola
            Me.Mail_Escola = Mail_Escola
        End Sub
    End Class

    ''' <summary>
    ''' Result that holds one row. Its properties are ReadOnly auto-properties, which VB lets only
    ''' the constructor or an initializer assign, so once New has run the references cannot be
    ''' replaced.
    ''' </summary>
    Public Class clAluno
        Implements IAluno

        ''' <summary>
        ''' MSG is the first constructor argument of every wrapper class in this module and is
        ''' stored unchanged; the code here gives it no meaning beyond being a String.
        ''' </summary>
        Public ReadOnly Property MSG As String Implements IAluno.MSG
        ''' <summary>
        ''' Typed as IEscola, so any implementation can be stored here; when it is a clEscola, its
        ''' fields stay writable even though this reference cannot change.
        ''' </summary>
        Public ReadOnly Property Escola As IEscola Implements IAluno.Escola
        Public ReadOnly Property Aluno As subclAluno Implements IAluno.Aluno

        ''' <summary>
        ''' No argument is checked: Nothing for Escola or Aluno is stored as it is and only surfaces
        ''' when a consumer dereferences it, and Mostrar prints such a property as "Escola =
        ''' (nada)".
        ''' </summary>
        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal Aluno As subclAluno)
            Me.MSG = MSG
            Me.Escola = Escola
            Me.Aluno = Aluno
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for many rows. List is a reference type, so the object given to New is the one
    ''' stored; later Add or Remove calls by its builder, or by a consumer reading ListaAlunos,
    ''' change what every holder sees, because ReadOnly protects only the reference.
    ''' </summary>
    Public Class clAlunos
        Implements IAlunos

        Public ReadOnly Property MSG As String Implements IAlunos.MSG
        Public ReadOnly Property Escola As IEscola Implements IAlunos.Escola
        Public ReadOnly Property ListaAlunos As List(Of subclAluno) Implements IAlunos.ListaAlunos

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaAlunos As List(Of subclAluno))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaAlunos = ListaAlunos
        End Sub
    End Class

    ''' <summary>
    ''' Keyed by Numero rather than by an IEscola. The constructor stores the number and the list
    ''' side by side without checking them against the Numero values inside the rows.
    ''' </summary>
    Public Class clAlunosAnosLectivos
        Implements IAlunosAnosLectivos

        Public ReadOnly Property MSG As String Implements IAlunosAnosLectivos.MSG
        Public ReadOnly Property Numero As Long Implements IAlunosAnosLectivos.Numero
        Public ReadOnly Property ListaAnosLectivos As List(Of subclAlunosAnosLectivos) Implements IAlunosAnosLectivos.ListaAnosLectivos

        Public Sub New(ByVal MSG As String, ByVal Numero As Long, ByVal ListaAnosLectivos As List(Of subclAlunosAnosLectivos))
            Me.MSG = MSG
            Me.Numero = Numero
            Me.ListaAnosLectivos = ListaAnosLectivos
        End Sub
    End Class

    ''' <summary>
    ''' Same MSG, IEscola and list layout as clAlunos, here for subclEstabelecimentos rows.
    ''' </summary>
    Public Class clEstabelecimentos
        Implements IEstabelecimentos

        Public ReadOnly Property MSG As String Implements IEstabelecimentos.MSG
        Public ReadOnly Property Escola As IEscola Implements IEstabelecimentos.Escola
        Public ReadOnly Property ListaEstabelecimentos As List(Of subclEstabelecimentos) Implements IEstabelecimentos.ListaEstabelecimentos

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaEstabelecimentos As List(Of subclEstabelecimentos))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaEstabelecimentos = ListaEstabelecimentos
        End Sub
    End Class

    ''' <summary>
    ''' Implements IFaltasAluno, so callers that receive it through the interface see only MSG,
    ''' Numero and ListaFaltas, which are the same members the class exposes.
    ''' </summary>
    Public Class clFaltas
        Implements IFaltasAluno

        Public ReadOnly Property MSG As String Implements IFaltasAluno.MSG
        Public ReadOnly Property Numero As Long Implements IFaltasAluno.Numero
        Public ReadOnly Property ListaFaltas As List(Of subclFalta) Implements IFaltasAluno.ListaFaltas

        ''' <summary>
        ''' Follows the order used by every wrapper here: MSG first, then the key, then the list.
        ''' Numero is a Long, so an Integer argument widens to it without a cast.
        ''' </summary>
        Public Sub New(ByVal MSG As String, ByVal Numero As Long, ByVal ListaFaltas As List(Of subclFalta))
            Me.MSG = MSG
            Me.Numero = Numero
            Me.ListaFaltas = ListaFaltas
        End Sub
    End Class

    ''' <summary>
    ''' The only wrapper that carries a table of tpAlineas next to its rows, with NAlineas stored as
    ''' a separate count.
    ''' </summary>
    Public Class clNotasFaltasD
        Implements INotasFaltasD

        Public ReadOnly Property MSG As String Implements INotasFaltasD.MSG
        Public ReadOnly Property Escola As IEscola Implements INotasFaltasD.Escola
        Public ReadOnly Property NAlineas As Integer Implements INotasFaltasD.NAlineas
        ''' <summary>
        ''' Arrays are reference types, so the caller's array is the one stored. Because tpAlineas
        ''' elements are structures with public fields, code holding the array can overwrite
        ''' Alineas(i) or assign Alineas(i).Descr directly, and that changes the stored table.
        ''' </summary>
        Public ReadOnly Property Alineas As tpAlineas() Implements INotasFaltasD.Alineas
        Public ReadOnly Property ListaNotasFaltasD As List(Of subclNotasFaltasD) Implements INotasFaltasD.ListaNotasFaltasD

        ''' <summary>
        ''' NAlineas is stored as given and never compared with Alineas.Length, and Alineas may be
        ''' Nothing; for a 3-element array, Alineas.Length is 3 whatever NAlineas holds.
        ''' </summary>
        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal NAlineas As Integer, ByVal Alineas As tpAlineas(), ByVal ListaNotasFaltasD As List(Of subclNotasFaltasD))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.NAlineas = NAlineas
            Me.Alineas = Alineas
            Me.ListaNotasFaltasD = ListaNotasFaltasD
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for subclNotasFaltasN rows, using the same MSG, IEscola and list argument order as
    ''' the others.
    ''' </summary>
    Public Class clNotasFaltasN
        Implements INotasFaltasN

        Public ReadOnly Property MSG As String Implements INotasFaltasN.MSG
        Public ReadOnly Property Escola As IEscola Implements INotasFaltasN.Escola
        Public ReadOnly Property ListaNotasFaltasN As List(Of subclNotasFaltasN) Implements INotasFaltasN.ListaNotasFaltasN

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaNotasFaltasN As List(Of subclNotasFaltasN))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaNotasFaltasN = ListaNotasFaltasN
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for subclNotasFaltasP rows. Each row holds its own NotasModulos list, so the result
    ''' is two levels deep, and Mostrar prints the module properties four spaces in, under
    ''' "ListaNotasFaltasP:" and then "  NotasModulos:".
    ''' </summary>
    Public Class clNotasFaltasP
        Implements INotasFaltasP

        Public ReadOnly Property MSG As String Implements INotasFaltasP.MSG
        Public ReadOnly Property Escola As IEscola Implements INotasFaltasP.Escola
        Public ReadOnly Property ListaNotasFaltasP As List(Of subclNotasFaltasP) Implements INotasFaltasP.ListaNotasFaltasP

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaNotasFaltasP As List(Of subclNotasFaltasP))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaNotasFaltasP = ListaNotasFaltasP
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for subclNotasFaltasV rows, whose nested lists hold subclModulosNotasFaltasV.
    ''' </summary>
    Public Class clNotasFaltasV
        Implements INotasFaltasV

        Public ReadOnly Property MSG As String Implements INotasFaltasV.MSG
        Public ReadOnly Property Escola As IEscola Implements INotasFaltasV.Escola
        Public ReadOnly Property ListaNotasFaltasV As List(Of subclNotasFaltasV) Implements INotasFaltasV.ListaNotasFaltasV

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaNotasFaltasV As List(Of subclNotasFaltasV))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaNotasFaltasV = ListaNotasFaltasV
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper for subclTurmas rows in the same MSG, IEscola and list layout; as with the others,
    ''' ReadOnly fixes the list reference but not its contents.
    ''' </summary>
    Public Class clTurmas
        Implements ITurmas

        Public ReadOnly Property MSG As String Implements ITurmas.MSG
        Public ReadOnly Property Escola As IEscola Implements ITurmas.Escola
        Public ReadOnly Property ListaTurmas As List(Of subclTurmas) Implements ITurmas.ListaTurmas

        Public Sub New(ByVal MSG As String, ByVal Escola As IEscola, ByVal ListaTurmas As List(Of subclTurmas))
            Me.MSG = MSG
            Me.Escola = Escola
            Me.ListaTurmas = ListaTurmas
        End Sub
    End Class

    ''' <summary>
    ''' Holds 36 values of String, Long, Date and Boolean types and no collections, so nothing
    ''' inside it can change once it is constructed.
    ''' </summary>
    Public Class subclAluno
        Implements subIAluno

        Public ReadOnly Property Ano As String Implements subIAluno.Ano
        Public ReadOnly Property Turma As String Implements subIAluno.Turma
        Public ReadOnly Property ID_Estabelecimento As Long Implements subIAluno.ID_Estabelecimento
        Public ReadOnly Property Estab_Ensino_Agrup As String Implements subIAluno.Estab_Ensino_Agrup
        Public ReadOnly Property NUMERO As Long Implements subIAluno.NUMERO
        Public ReadOnly Property NOME As String Implements subIAluno.NOME
        Public ReadOnly Property NASCIMENTO As Date Implements subIAluno.NASCIMENTO
        Public ReadOnly Property BI As Long Implements subIAluno.BI
        Public ReadOnly Property NFISCAL As String Implements subIAluno.NFISCAL
        Public ReadOnly Property Data_BI As Date Implements subIAluno.Data_BI
        Public ReadOnly Property Residencia As String Implements subIAluno.Residencia
        Public ReadOnly Property ID_Codigo_Postal As Long Implements subIAluno.ID_Codigo_Postal
        Public ReadOnly Property Localidade As String Implements subIAluno.Localidade
        Public ReadOnly Property TELEFONE1 As String Implements subIAluno.TELEFONE1
        Public ReadOnly Property TELEFONE2 As String Implements subIAluno.TELEFONE2
        Public ReadOnly Property TELEFONE3 As String Implements subIAluno.TELEFONE3
        Public ReadOnly Property Telemovel As String Implements subIAluno.Telemovel
        Public ReadOnly Property EMAIL As String Implements subIAluno.EMAIL
        Public ReadOnly Property SEXO As String Implements subIAluno.SEXO
        Public ReadOnly Property Regime As String Implements subIAluno.Regime
        Public ReadOnly Property ID_Naturalidade As Long Implements subIAluno.ID_Naturalidade
        Public ReadOnly Property ID_Nacionalidade As Long Implements subIAluno.ID_Nacionalidade
        Public ReadOnly Property EncEdu As String Implements subIAluno.EncEdu
        Public ReadOnly Property NomeEnc As String Implements subIAluno.NomeEnc
        Public ReadOnly Property TelefoneEnc As String Implements subIAluno.TelefoneEnc
        Public ReadOnly Property PAI As String Implements subIAluno.PAI
        Public ReadOnly Property MAE As String Implements subIAluno.MAE
        Public ReadOnly Property NFISCALPAI As String Implements subIAluno.NFISCALPAI
        Public ReadOnly Property NFISCALMAE As String Implements subIAluno.NFISCALMAE
        Public ReadOnly Property Escalao_Ase As String Implements subIAluno.Escalao_Ase
        Public ReadOnly Property Id_AusentarLivre As Boolean Implements subIAluno.Id_AusentarLivre
        Public ReadOnly Property Id_AusentarAlmoco As Boolean Implements subIAluno.Id_AusentarAlmoco
        Public ReadOnly Property Id_AusentarUltimo As Boolean Implements subIAluno.Id_AusentarUltimo
        Public ReadOnly Property ResidenciaEnc As String Implements subIAluno.ResidenciaEnc
        Public ReadOnly Property ID_Codigo_Postal_Enc As Long Implements subIAluno.ID_Codigo_Postal_Enc
        Public ReadOnly Property LocalidadeEnc As String Implements subIAluno.LocalidadeEnc

        ''' <summary>
        ''' The 36 parameters are positional and many of them are adjacent Strings, so two swapped
        ''' arguments of the same type compile and silently land in each other's properties. Named
        ''' arguments such as NOME:=valor make the mapping independent of position. The order
        ''' follows the property list except near the end.
        ''' </summary>
        Public Sub New(ByVal Ano As String, ByVal Turma As String, ByVal ID_Estabelecimento As Long, ByVal Estab_Ensino_Agrup As String, ByVal NUMERO As Long, ByVal NOME As String,
                       ByVal NASCIMENTO As Date, ByVal BI As Long, ByVal NFISCAL As String, ByVal Data_BI As Date, ByVal Residencia As String, ByVal ID_Codigo_Postal As Long,
                       ByVal Localidade As String, ByVal TELEFONE1 As String, ByVal TELEFONE2 As String, ByVal TELEFONE3 As String, ByVal Telemovel As String, ByVal EMAIL As String,
                       ByVal SEXO As String, ByVal Regime As String, ByVal ID_Naturalidade As Long, ByVal ID_Nacionalidade As Long, ByVal EncEdu As String, ByVal NomeEnc As String,
                       ByVal TelefoneEnc As String, ByVal PAI As String, ByVal MAE As String, ByVal NFISCALPAI As String, ByVal NFISCALMAE As String, ByVal Escalao_Ase As String,
                       ByVal Id_AusentarLivre As Boolean, ByVal Id_AusentarAlmoco As Boolean, ByVal Id_AusentarUltimo As Boolean, ByVal ID_Codigo_Postal_Enc As Long,
                       ByVal ResidenciaEnc As String, ByVal LocalidadeEnc As String)
            Me.Ano = Ano
            Me.Turma = Turma
            Me.ID_Estabelecimento = ID_Estabelecimento
            Me.Estab_Ensino_Agrup = Estab_Ensino_Agrup
            Me.NUMERO = NUMERO
            Me.NOME = NOME
            Me.NASCIMENTO = NASCIMENTO
            ' BI is a Long, so it holds a number rather than digits as typed, while NFISCAL is a
            ' String kept exactly as it was passed.
            Me.BI = BI
            Me.NFISCAL = NFISCAL
            Me.Data_BI = Data_BI
            Me.Residencia = Residencia
            Me.ID_Codigo_Postal = ID_Codigo_Postal
            Me.Localidade = Localidade
            Me.TELEFONE1 = TELEFONE1
            Me.TELEFONE2 = TELEFONE2
            Me.TELEFONE3 = TELEFONE3
            Me.Telemovel = Telemovel
            Me.EMAIL = EMAIL
            Me.SEXO = SEXO
            Me.Regime = Regime
            Me.ID_Naturalidade = ID_Naturalidade
            Me.ID_Nacionalidade = ID_Nacionalidade
            Me.EncEdu = EncEdu
            Me.NomeEnc = NomeEnc
            Me.TelefoneEnc = TelefoneEnc
            Me.PAI = PAI
            Me.MAE = MAE
            Me.NFISCALPAI = NFISCALPAI
            Me.NFISCALMAE = NFISCALMAE
            Me.Escalao_Ase = Escalao_Ase
            ' The three Id_Ausentar flags are Booleans; passing Nothing for any of them stores
            ' False.
            Me.Id_AusentarLivre = Id_AusentarLivre
            Me.Id_AusentarAlmoco = Id_AusentarAlmoco
            Me.Id_AusentarUltimo = Id_AusentarUltimo
            ' Parameter 34 is ID_Codigo_Postal_Enc and parameter 35 is ResidenciaEnc, the reverse
            ' of the property declarations, so a caller copying the property order has to swap
            ' these two.
            Me.ID_Codigo_Postal_Enc = ID_Codigo_Postal_Enc
            Me.ResidenciaEnc = ResidenciaEnc
            Me.LocalidadeEnc = LocalidadeEnc
        End Sub
    End Class

    ''' <summary>
    ''' Row type for clAlunosAnosLectivos.ListaAnosLectivos; its constructor takes the values in
    ''' property order, with Numero first.
    ''' </summary>
    Public Class subclAlunosAnosLectivos
        Implements SubIAlunosAnosLectivos

        Public ReadOnly Property Numero As Long Implements SubIAlunosAnosLectivos.Numero
        Public ReadOnly Property AnoLectivo As Integer Implements SubIAlunosAnosLectivos.AnoLectivo
        Public ReadOnly Property Designacao As String Implements SubIAlunosAnosLectivos.Designacao
        Public ReadOnly Property Regime As String Implements SubIAlunosAnosLectivos.Regime
        Public ReadOnly Property Activo As Boolean Implements SubIAlunosAnosLectivos.Activo

        Public Sub New(ByVal Numero As Long, ByVal AnoLectivo As Integer, ByVal Designacao As String, ByVal Regime As String, ByVal Activo As Boolean)
            Me.Numero = Numero
            Me.AnoLectivo = AnoLectivo
            Me.Designacao = Designacao
            Me.Regime = Regime
            Me.Activo = Activo
        End Sub
    End Class

    ''' <summary>
    ''' Row for clEstabelecimentos. It takes the text first and the Long ID second, and an ID passed
    ''' as an Integer widens to Long without a cast.
    ''' </summary>
    Public Class subclEstabelecimentos
        Implements subIEstabelecimentos

        Public ReadOnly Property Estabelecimento As String Implements subIEstabelecimentos.Estabelecimento
        Public ReadOnly Property ID_Estabelecimento As Long Implements subIEstabelecimentos.ID_Estabelecimento

        Public Sub New(ByVal Estabelecimento As String, ByVal ID_Estabelecimento As Long)
            Me.Estabelecimento = Estabelecimento
            Me.ID_Estabelecimento = ID_Estabelecimento
        End Sub
    End Class

    ''' <summary>
    ''' Row for clFaltas.ListaFaltas, with its constructor in property order. Tempo and Periodo are
    ''' adjacent Integers, so swapping them compiles without warning: New(n, d, r, f, 3, 2, dt)
    ''' gives Tempo 3 and Periodo 2.
    ''' </summary>
    Public Class subclFalta
        Implements subIFalta

        Public ReadOnly Property NUMERO As Long Implements subIFalta.NUMERO
        Public ReadOnly Property Disciplina As String Implements subIFalta.Disciplina
        Public ReadOnly Property DisciplinaReduzido As String Implements subIFalta.DisciplinaReduzido
        Public ReadOnly Property Falta As String Implements subIFalta.Falta
        Public ReadOnly Property Tempo As Integer Implements subIFalta.Tempo
        Public ReadOnly Property Periodo As Integer Implements subIFalta.Periodo
        Public ReadOnly Property Data As Date Implements subIFalta.Data

        Public Sub New(ByVal NUMERO As Long, ByVal Disciplina As String, ByVal DisciplinaReduzido As String, ByVal Falta As String, ByVal Tempo As Integer, ByVal Periodo As Integer, ByVal Data As Date)
            Me.NUMERO = NUMERO
            Me.Disciplina = Disciplina
            Me.DisciplinaReduzido = DisciplinaReduzido
            Me.Falta = Falta
            Me.Tempo = Tempo
            Me.Periodo = Periodo
            Me.Data = Data
        End Sub
    End Class

    ''' <summary>
    ''' Module row that sits inside subclNotasFaltasP.NotasModulos.
    ''' </summary>
    Public Class subclModulosNotas
        Implements subIModulosNotas

        Public ReadOnly Property Numero As Long Implements subIModulosNotas.Numero
        Public ReadOnly Property NumeroModulo As Integer Implements subIModulosNotas.NumeroModulo
        Public ReadOnly Property Modulo As String Implements subIModulosNotas.Modulo
        Public ReadOnly Property NotaModulo As Integer Implements subIModulosNotas.NotaModulo
        Public ReadOnly Property DataNota As Date Implements subIModulosNotas.DataNota

        ''' <summary>
        ''' The constructor order differs from the property order: DataNota comes second and
        ''' NumeroModulo last. NotaModulo and NumeroModulo are both Integers, so New(5, d, "x", 14,
        ''' 3) gives NotaModulo 14 and NumeroModulo 3, and passing those two reversed compiles and
        ''' silently swaps them.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal DataNota As Date, ByVal Modulo As String, ByVal NotaModulo As Integer, ByVal NumeroModulo As Integer)
            Me.Numero = Numero
            Me.DataNota = DataNota
            Me.Modulo = Modulo
            Me.NotaModulo = NotaModulo
            Me.NumeroModulo = NumeroModulo
        End Sub
    End Class

    ''' <summary>
    ''' Module row that sits inside subclNotasFaltasV.NotasModulosFaltas; here NotaModulo is a
    ''' String, not an Integer as in subclModulosNotas.
    ''' </summary>
    Public Class subclModulosNotasFaltasV
        Implements subIModulosNotasFaltasV

        Public ReadOnly Property Numero As Long Implements subIModulosNotasFaltasV.Numero
        Public ReadOnly Property NumeroModulo As Integer Implements subIModulosNotasFaltasV.NumeroModulo
        Public ReadOnly Property Tempos As Integer Implements subIModulosNotasFaltasV.Tempos
        Public ReadOnly Property FaltasI As Integer Implements subIModulosNotasFaltasV.FaltasI
        Public ReadOnly Property FaltasJ As Integer Implements subIModulosNotasFaltasV.FaltasJ
        Public ReadOnly Property NotaModulo As String Implements subIModulosNotasFaltasV.NotaModulo
        Public ReadOnly Property DataNota As Date Implements subIModulosNotasFaltasV.DataNota

        ''' <summary>
        ''' The order differs from the property list: DataNota comes second, then the adjacent
        ''' Integers Tempos, FaltasI and FaltasJ, then NotaModulo and NumeroModulo. New(5, d, 30, 2,
        ''' 1, "12", 4) gives Tempos 30, FaltasI 2, FaltasJ 1, NotaModulo "12" and NumeroModulo 4,
        ''' and the compiler does not notice any reordering of the three Integers.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal DataNota As Date, ByVal Tempos As Integer, ByVal FaltasI As Integer, ByVal FaltasJ As Integer, ByVal NotaModulo As String, ByVal NumeroModulo As Integer)
            Me.Numero = Numero
            Me.DataNota = DataNota
            Me.Tempos = Tempos
            Me.FaltasI = FaltasI
            Me.FaltasJ = FaltasJ
            Me.NotaModulo = NotaModulo
            Me.NumeroModulo = NumeroModulo
        End Sub
    End Class

    ''' <summary>
    ''' Row for clNotasFaltasD.ListaNotasFaltasD. Every value is a String, Long, Integer, Date or
    ''' Boolean, so the row holds no collections and cannot change after New.
    ''' </summary>
    Public Class subclNotasFaltasD
        Implements subINotasFaltasD

        Public ReadOnly Property Numero As Long Implements subINotasFaltasD.Numero
        Public ReadOnly Property Ano As String Implements subINotasFaltasD.Ano
        Public ReadOnly Property Turma As String Implements subINotasFaltasD.Turma
        Public ReadOnly Property Ordem As Integer Implements subINotasFaltasD.Ordem
        Public ReadOnly Property Disciplina As String Implements subINotasFaltasD.Disciplina
        Public ReadOnly Property P1 As String Implements subINotasFaltasD.P1
        Public ReadOnly Property P2 As String Implements subINotasFaltasD.P2
        Public ReadOnly Property P3 As String Implements subINotasFaltasD.P3
        Public ReadOnly Property AI1 As String Implements subINotasFaltasD.AI1
        Public ReadOnly Property AI2 As String Implements subINotasFaltasD.AI2
        Public ReadOnly Property AI3 As String Implements subINotasFaltasD.AI3
        Public ReadOnly Property PG As String Implements subINotasFaltasD.PG
        Public ReadOnly Property CI As String Implements subINotasFaltasD.CI
        Public ReadOnly Property AE As String Implements subINotasFaltasD.AE
        Public ReadOnly Property FI As String Implements subINotasFaltasD.FI
        Public ReadOnly Property FJ As String Implements subINotasFaltasD.FJ
        Public ReadOnly Property F1 As String Implements subINotasFaltasD.F1
        Public ReadOnly Property F2 As String Implements subINotasFaltasD.F2
        Public ReadOnly Property CFD As String Implements subINotasFaltasD.CFD
        Public ReadOnly Property CIF As String Implements subINotasFaltasD.CIF
        Public ReadOnly Property Situacao As String Implements subINotasFaltasD.Situacao
        Public ReadOnly Property Data_Situacao As Date Implements subINotasFaltasD.Data_Situacao
        Public ReadOnly Property ConsultaWeb1 As Boolean Implements subINotasFaltasD.ConsultaWeb1
        Public ReadOnly Property ConsultaWeb2 As Boolean Implements subINotasFaltasD.ConsultaWeb2
        Public ReadOnly Property ConsultaWeb3 As Boolean Implements subINotasFaltasD.ConsultaWeb3

        ''' <summary>
        ''' Takes Ordem and Disciplina before Ano and Turma, unlike the property order. From
        ''' Disciplina to Situacao there are 19 String parameters in a row, so any two given in the
        ''' wrong order land in each other's properties with no compile error; Data_Situacao and the
        ''' three Booleans follow them.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal Ordem As Integer, ByVal Disciplina As String, ByVal Ano As String, ByVal Turma As String,
                       ByVal P1 As String, ByVal P2 As String, ByVal P3 As String, ByVal AI1 As String, ByVal AI2 As String, ByVal AI3 As String,
                       ByVal PG As String, ByVal CI As String, ByVal AE As String, ByVal FI As String, ByVal FJ As String, ByVal F1 As String, ByVal F2 As String,
                       ByVal CFD As String, ByVal CIF As String, ByVal Situacao As String, ByVal Data_Situacao As Date,
                       ByVal ConsultaWeb1 As Boolean, ByVal ConsultaWeb2 As Boolean, ByVal ConsultaWeb3 As Boolean)
            Me.Numero = Numero
            Me.Ordem = Ordem
            Me.Disciplina = Disciplina
            Me.Ano = Ano
            Me.Turma = Turma
            Me.P1 = P1
            Me.P2 = P2
            Me.P3 = P3
            Me.AI1 = AI1
            Me.AI2 = AI2
            Me.AI3 = AI3
            Me.PG = PG
            Me.CI = CI
            Me.AE = AE
            Me.FI = FI
            Me.FJ = FJ
            Me.F1 = F1
            Me.F2 = F2
            Me.CFD = CFD
            Me.CIF = CIF
            Me.Situacao = Situacao
            Me.Data_Situacao = Data_Situacao
            Me.ConsultaWeb1 = ConsultaWeb1
            Me.ConsultaWeb2 = ConsultaWeb2
            Me.ConsultaWeb3 = ConsultaWeb3
        End Sub
    End Class

    ''' <summary>
    ''' Row for clNotasFaltasN.ListaNotasFaltasN; its constructor takes the values in exactly the
    ''' property order.
    ''' </summary>
    Public Class subclNotasFaltasN
        Implements subINotasFaltasN

        Public ReadOnly Property Numero As Long Implements subINotasFaltasN.Numero
        Public ReadOnly Property Turma As String Implements subINotasFaltasN.Turma
        Public ReadOnly Property Ordem As Integer Implements subINotasFaltasN.Ordem
        Public ReadOnly Property Disciplina As String Implements subINotasFaltasN.Disciplina
        Public ReadOnly Property Unidade As Integer Implements subINotasFaltasN.Unidade
        Public ReadOnly Property Nota_Sit As String Implements subINotasFaltasN.Nota_Sit
        Public ReadOnly Property Data_Situacao As Date Implements subINotasFaltasN.Data_Situacao
        Public ReadOnly Property FaltasInj As Integer Implements subINotasFaltasN.FaltasInj
        Public ReadOnly Property FaltasJus As Integer Implements subINotasFaltasN.FaltasJus
        Public ReadOnly Property ConsultaWeb1 As Boolean Implements subINotasFaltasN.ConsultaWeb1
        Public ReadOnly Property ConsultaWeb2 As Boolean Implements subINotasFaltasN.ConsultaWeb2
        Public ReadOnly Property ConsultaWeb3 As Boolean Implements subINotasFaltasN.ConsultaWeb3

        ''' <summary>
        ''' FaltasInj and FaltasJus are adjacent Integers, so swapping them compiles; Turma and
        ''' Disciplina are Strings separated by the Integer Ordem.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal Turma As String, ByVal Ordem As Integer, ByVal Disciplina As String, ByVal Unidade As Integer, ByVal Nota_Sit As String,
                       ByVal Data_Situacao As Date, ByVal FaltasInj As Integer, ByVal FaltasJus As Integer,
                       ByVal ConsultaWeb1 As Boolean, ByVal ConsultaWeb2 As Boolean, ByVal ConsultaWeb3 As Boolean)
            Me.Numero = Numero
            Me.Turma = Turma
            Me.Ordem = Ordem
            Me.Disciplina = Disciplina
            Me.Unidade = Unidade
            Me.Nota_Sit = Nota_Sit
            Me.Data_Situacao = Data_Situacao
            Me.FaltasInj = FaltasInj
            Me.FaltasJus = FaltasJus
            Me.ConsultaWeb1 = ConsultaWeb1
            Me.ConsultaWeb2 = ConsultaWeb2
            Me.ConsultaWeb3 = ConsultaWeb3
        End Sub
    End Class

    ''' <summary>
    ''' Row for clNotasFaltasP that owns a nested list of module rows. The list is stored by
    ''' reference, so its contents can still grow or shrink after New even though the property is
    ''' ReadOnly.
    ''' </summary>
    Public Class subclNotasFaltasP
        Implements subINotasFaltasP

        Public ReadOnly Property Numero As Long Implements subINotasFaltasP.Numero
        Public ReadOnly Property Ano As Integer Implements subINotasFaltasP.Ano
        Public ReadOnly Property Turma As String Implements subINotasFaltasP.Turma
        Public ReadOnly Property Ordem As Integer Implements subINotasFaltasP.Ordem
        Public ReadOnly Property Disciplina As String Implements subINotasFaltasP.Disciplina
        Public ReadOnly Property SitMatricula As String Implements subINotasFaltasP.SitMatricula
        Public ReadOnly Property CargaHoraria As Integer Implements subINotasFaltasP.CargaHoraria
        Public ReadOnly Property ClassificacaoFinal As Integer Implements subINotasFaltasP.ClassificacaoFinal
        Public ReadOnly Property FaltasInj As Integer Implements subINotasFaltasP.FaltasInj
        Public ReadOnly Property FaltasJus As Integer Implements subINotasFaltasP.FaltasJus
        Public ReadOnly Property NotasModulos As List(Of subclModulosNotas) Implements subINotasFaltasP.NotasModulos

        ''' <summary>
        ''' The order matches the properties. CargaHoraria, ClassificacaoFinal, FaltasInj and
        ''' FaltasJus are four adjacent Integers: New(n, 10, t, 1, disc, s, 60, 14, 2, 0, lista)
        ''' gives CargaHoraria 60, ClassificacaoFinal 14, FaltasInj 2 and FaltasJus 0, and any
        ''' mix-up among the four compiles.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal Ano As Integer, ByVal Turma As String, ByVal Ordem As Integer, ByVal Disciplina As String, ByVal SitMatricula As String,
                       ByVal CargaHoraria As Integer, ByVal ClassificacaoFinal As Integer, ByVal FaltasInj As Integer, ByVal FaltasJus As Integer,
                       ByVal NotasModulos As List(Of subclModulosNotas))
            Me.Numero = Numero
            Me.Ano = Ano
            Me.Turma = Turma
            Me.Ordem = Ordem
            Me.Disciplina = Disciplina
            Me.SitMatricula = SitMatricula
            Me.CargaHoraria = CargaHoraria
            Me.ClassificacaoFinal = ClassificacaoFinal
            Me.FaltasInj = FaltasInj
            Me.FaltasJus = FaltasJus
            ' NotasModulos may be Nothing or empty: Mostrar prints "NotasModulos = (nada)" for the
            ' first case and only the "NotasModulos:" heading for the second.
            Me.NotasModulos = NotasModulos
        End Sub
    End Class

    ''' <summary>
    ''' Row for clNotasFaltasV. It is like subclNotasFaltasP but has no CargaHoraria, FaltasInj or
    ''' FaltasJus; its nested rows carry Tempos, FaltasI and FaltasJ instead.
    ''' </summary>
    Public Class subclNotasFaltasV
        Implements subINotasFaltasV

        Public ReadOnly Property Numero As Long Implements subINotasFaltasV.Numero
        Public ReadOnly Property Ano As Integer Implements subINotasFaltasV.Ano
        Public ReadOnly Property Turma As String Implements subINotasFaltasV.Turma
        Public ReadOnly Property Ordem As Integer Implements subINotasFaltasV.Ordem
        Public ReadOnly Property Disciplina As String Implements subINotasFaltasV.Disciplina
        Public ReadOnly Property SitMatricula As String Implements subINotasFaltasV.SitMatricula
        Public ReadOnly Property ClassificacaoFinal As Integer Implements subINotasFaltasV.ClassificacaoFinal
        Public ReadOnly Property NotasModulosFaltas As List(Of subclModulosNotasFaltasV) Implements subINotasFaltasV.NotasModulosFaltas

        ''' <summary>
        ''' The order matches the properties. ClassificacaoFinal is the only Integer after Ordem,
        ''' and the list is stored by reference, as in subclNotasFaltasP.
        ''' </summary>
        Public Sub New(ByVal Numero As Long, ByVal Ano As Integer, ByVal Turma As String, ByVal Ordem As Integer, ByVal Disciplina As String, ByVal SitMatricula As String,
                       ByVal ClassificacaoFinal As Integer, ByVal NotasModulosFaltas As List(Of subclModulosNotasFaltasV))
            Me.Numero = Numero
            Me.Ano = Ano
            Me.Turma = Turma
            Me.Ordem = Ordem
            Me.Disciplina = Disciplina
            Me.SitMatricula = SitMatricula
            Me.ClassificacaoFinal = ClassificacaoFinal
            Me.NotasModulosFaltas = NotasModulosFaltas
        End Sub
    End Class

    ''' <summary>
    ''' Row type for IRegBiografico.ListaRegBiografico. Compared with subclNotasFaltasD it has PE
    ''' and lacks AI1 to AI3, CIF and the ConsultaWeb flags.
    ''' </summary>
    Public Class subclRegBiografico
        Implements subIRegBiografico

        Public ReadOnly Property Numero As Long Implements subIRegBiografico.Numero
        Public ReadOnly Property Ano As String Implements subIRegBiografico.Ano
        Public ReadOnly Property Turma As String Implements subIRegBiografico.Turma
        Public ReadOnly Property Ordem As Integer Implements subIRegBiografico.Ordem
        Public ReadOnly Property Disciplina As String Implements subIRegBiografico.Disciplina
        Public ReadOnly Property P1 As String Implements subIRegBiografico.P1
        Public ReadOnly Property P2 As String Implements subIRegBiografico.P2
        Public ReadOnly Property P3 As String Implements subIRegBiografico.P3
        Public ReadOnly Property PG As String Implements subIRegBiografico.PG
        Public ReadOnly Property PE As String Implements subIRegBiografico.PE
        Public ReadOnly Property CI As String Implements subIRegBiografico.CI
        Public ReadOnly Property AE As String Implements subIRegBiografico.AE
        Public ReadOnly Property FI As String Implements subIRegBiografico.FI
        Public ReadOnly Property FJ As String Implements subIRegBiografico.FJ
        Public ReadOnly Property F1 As String Implements subIRegBiografico.F1
        Public ReadOnly Property F2 As String Implements subIRegBiografico.F2
        Public ReadOnly Property CFD As String Implements subIRegBiografico.CFD
        Public ReadOnly Property Situacao As String Implements subIRegBiografico.Situacao
        Public ReadOnly Property Data_Situacao As Date Implements subIRegBiografico.Data_Situacao
    End Class

    ''' <summary>
    ''' Row for clTurmas.ListaTurmas; NAlunos is an Integer stored as given.
    ''' </summary>
    Public Class subclTurmas
        Implements subITurmas

        Public ReadOnly Property Ano_Ciclo As String Implements subITurmas.Ano_Ciclo
        Public ReadOnly Property Turma As String Implements subITurmas.Turma
        Public ReadOnly Property Ciclo As String Implements subITurmas.Ciclo
        Public ReadOnly Property NAlunos As Integer Implements subITurmas.NAlunos
        Public ReadOnly Property ConsultaWeb1 As Boolean Implements subITurmas.ConsultaWeb1
        Public ReadOnly Property ConsultaWeb2 As Boolean Implements subITurmas.ConsultaWeb2
        Public ReadOnly Property ConsultaWeb3 As Boolean Implements subITurmas.ConsultaWeb3
        Public ReadOnly Property ID_Estabelecimento As Long Implements subITurmas.ID_Estabelecimento

        ''' <summary>
        ''' ID_Estabelecimento is the fifth parameter, placed before the three Booleans, although it
        ''' is declared last. An Integer passed in its place widens to Long silently: New("a", "t",
        ''' "c", 25, 7, True, False, False) stores NAlunos 25 and ID_Estabelecimento 7, and swapping
        ''' 25 and 7 still compiles.
        ''' </summary>
        Public Sub New(ByVal Ano_Ciclo As String, ByVal Turma As String, ByVal Ciclo As String, ByVal NAlunos As Integer, ByVal ID_Estabelecimento As Long,
                       ByVal ConsultaWeb1 As Boolean, ByVal ConsultaWeb2 As Boolean, ByVal ConsultaWeb3 As Boolean)
            Me.Ano_Ciclo = Ano_Ciclo
            Me.Turma = Turma
            Me.Ciclo = Ciclo
            Me.NAlunos = NAlunos
            Me.ID_Estabelecimento = ID_Estabelecimento
            Me.ConsultaWeb1 = ConsultaWeb1
            Me.ConsultaWeb2 = ConsultaWeb2
            Me.ConsultaWeb3 = ConsultaWeb3
        End Sub
    End Class

End Module
