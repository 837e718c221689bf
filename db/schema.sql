-- The tables and columns that ValreTec reads, one schema for each SQL Server catalog.
-- Flags that the code compares with =1 or reads through ToString are integers; bit columns that
-- it reads as Boolean are boolean.

CREATE SCHEMA miretec;
CREATE SCHEMA miretec_apendice;
CREATE SCHEMA miretecprofissional;
CREATE SCHEMA miretecident;

SET search_path = miretec;

CREATE TABLE configServidor (anolectivo smallint NOT NULL);
CREATE TABLE Escola (Escola varchar(100) NOT NULL, ID_Tipo smallint NOT NULL, Cod_Cliente varchar(10) NOT NULL,
    CodigoNovo varchar(10) NOT NULL, email varchar(100));
CREATE TABLE Tipo (id_tipo smallint PRIMARY KEY, designaçao varchar(100));
CREATE TABLE VersaoServidor (Ver varchar(10) NOT NULL);
CREATE TABLE Licenças (Versao varchar(10) NOT NULL, "1005" varchar(50));

CREATE TABLE Estabelecimentos (ID_Estabelecimento integer PRIMARY KEY, ID_Escola integer NOT NULL,
    Estab_Ensino varchar(100) NOT NULL, Sede integer NOT NULL DEFAULT 0);
CREATE TABLE Cursos (Id_Curso_T integer PRIMARY KEY, TipoCurso varchar(10));
CREATE TABLE Turmas (ID_Turma integer PRIMARY KEY, AnoLectivo integer NOT NULL, Ano integer NOT NULL, Turma varchar(20),
    ID_Estabelecimento integer, id_curso integer, ConsultaWeb1 boolean NOT NULL, ConsultaWeb2 boolean NOT NULL,
    ConsultaWeb3 boolean NOT NULL);
CREATE TABLE Arquivo (ID_Arquivo integer PRIMARY KEY, Descr varchar(50));
CREATE TABLE Servico_Social (ID_SISTEMA_SOCIAL integer PRIMARY KEY, SISTEMA varchar(50));
CREATE TABLE Ident (NUMERO integer PRIMARY KEY, NOME varchar(100), SEXO varchar(1), NFiscal varchar(9), NASCIMENTO timestamp,
    BI bigint, DATA_BI timestamp, BI_Validade timestamp, RESIDENCIA varchar(100), ID_Codigo_Postal integer,
    TELEFONE1 varchar(20), TELEFONE2 varchar(20), TELEFONE3 varchar(20), Telemovel varchar(20), EMAIL varchar(100),
    Telemovel_Pai varchar(20), Telemovel_Mae varchar(20), PAI varchar(100), MAE varchar(100), NFISCALPAI varchar(9),
    NFISCALMAE varchar(9), ID_Naturalidade integer, ID_Nacionalidade integer, ID_Arquivo integer, ID_Servico_Social integer,
    Data_Alt timestamp, Hora_Alt varchar(8), N_BENEF varchar(20), Codigo_Nivel_Pai integer, Codigo_Nivel_Mae integer,
    Codigo_Socio_Pai integer, Codigo_Socio_Mae integer, ID_NaturalidadePais integer, Codigo_Prof_Pai integer,
    Codigo_Prof_Mae integer, NElementosAgregado integer, ID_Nacionalidade_Pai integer, ID_Nacionalidade_Mae integer,
    ID_Freguesia_Residencia integer, ID_SituacaoEmp_Pai integer, ID_SituacaoEmp_Mae integer, ID_Naturalidade_Mae integer,
    ID_Naturalidade_Pai integer, Passaporte varchar(20), Cedula varchar(20));
CREATE TABLE Matric_Ident (Numero integer NOT NULL, AnoLectivo integer NOT NULL, ID_Turma integer, id_Curso integer,
    Acumulativa integer NOT NULL DEFAULT 0, ID_Situacao varchar(2), EncEdu varchar(1), NomeEnc varchar(100),
    TelefoneEnc varchar(20), ResidenciaEnc varchar(100), ID_Codigo_Postal integer, Id_Ausentar integer,
    Id_AusentarAlmoco integer, Id_AusentarUltimo integer, Codigo_Nivel_EE integer, Codigo_Socio_EE integer,
    ID_Nacionalidade_EE integer, ID_SituacaoEmp_EE integer, ID_Freguesia_Residencia_EE integer, ID_Naturalidade_EE integer,
    TemComputador boolean, TemInternet boolean, NIF_EE varchar(9));
CREATE TABLE Escaloes_Alunos (Numero integer NOT NULL, AnoLectivo integer NOT NULL, EscalaoASE varchar(1), Apagado boolean);

CREATE TABLE c1_Estabelecimentos (id_Estab_Ensino_Ano integer PRIMARY KEY, ID_Escola integer NOT NULL,
    Estab_Ensino varchar(100) NOT NULL);
CREATE TABLE c1_Turmas (id_turma integer PRIMARY KEY, Ano_Lectivo integer NOT NULL, Ano integer NOT NULL, Turma varchar(20),
    ID_Estab_Ensino_Ano integer);
CREATE TABLE c1_situacao (ID_Situacao integer PRIMARY KEY, Situacao varchar(50));
CREATE TABLE c1_Pre_Classes (ID_Classe integer PRIMARY KEY, Classe varchar(50), AnoLectivo integer NOT NULL,
    ID_Estab_Ensino_Ano integer);
CREATE TABLE c1_Pre_Grupos (ID_Grupo integer PRIMARY KEY, Grupo varchar(50), ID_Classe integer);
CREATE TABLE c1_Matric_Ident (Numero integer NOT NULL, AnoLectivo integer NOT NULL, id_turma integer,
    id_Estab_Ensino_Ano integer, id_situacao integer, ID_Grupo integer, EncEdu varchar(1), NomeEnc varchar(100),
    TelefoneEnc varchar(20), ResidenciaEnc varchar(100), ID_Codigo_Postal integer, TemComputador boolean,
    TemInternet boolean, Escalao_ASE varchar(1), ID_Nacionalidade_EE integer, ID_SituacaoEmp_EE integer,
    ID_Naturalidade_EE integer, NIF_EE varchar(9), Codigo_Nivel_EE integer, Codigo_Socio_EE integer,
    ID_Freguesia_Residencia_EE integer);

CREATE TABLE Nocturno_Turmas (ID_Turma integer PRIMARY KEY, Turma varchar(20), AnoLectivo integer NOT NULL,
    AnoLectivoOferta integer NOT NULL, ConsultaWeb1 boolean NOT NULL, ConsultaWeb2 boolean NOT NULL,
    ConsultaWeb3 boolean NOT NULL);
CREATE TABLE Nocturno (Numero integer NOT NULL, AnoLectivo integer NOT NULL, ID_Turma integer, Ciclo varchar(2),
    Turma varchar(20), Sistema varchar(10));
CREATE TABLE NocturnoIdent (Numero integer PRIMARY KEY, AnoLectivo1 integer, AnoLectivo2 integer, AnoLectivo3 integer,
    EncEdu varchar(1), NomeEnc varchar(100), TelefoneEnc varchar(20), ResidenciaEnc varchar(100), ID_Codigo_Postal integer,
    Codigo_Nivel_EE integer, Codigo_Socio_EE integer, ID_Nacionalidade_EE integer, ID_SituacaoEmp_EE integer,
    ID_Freguesia_Residencia_EE integer, ID_Naturalidade_EE integer, TemComputador boolean, TemInternet boolean,
    NIF_EE varchar(9));

CREATE TABLE Disciplinas (Id_Discip varchar(50) PRIMARY KEY, NomeCompleto varchar(100), Abrev1 varchar(20));
CREATE TABLE faltas (N_ALUNO integer NOT NULL, ANO_LECTIVO integer NOT NULL, Id_Disciplina varchar(50) NOT NULL,
    falta varchar(3), hora varchar(3), PERIODO integer NOT NULL, DATA timestamp);

SET search_path = miretec_apendice;

CREATE TABLE T_Codigos_Postais ("id codigo postal" integer PRIMARY KEY, Codigo varchar(4), CP3 varchar(3),
    Localidade varchar(50));

SET search_path = miretecprofissional;

CREATE TABLE D_AnoLectivo (Ano integer PRIMARY KEY, Activo integer NOT NULL, P1DataInicio timestamp NOT NULL,
    P1DataFim timestamp NOT NULL, P2DataInicio timestamp NOT NULL, P2DataFim timestamp NOT NULL,
    P3DataInicio timestamp NOT NULL, P3DataFim timestamp NOT NULL);
CREATE TABLE M_Turma (PK_Turma integer PRIMARY KEY, AnoLectivo integer NOT NULL, Designacao varchar(20));
CREATE TABLE T_Codigos_Postais (ID integer PRIMARY KEY, Localidade varchar(50));
CREATE TABLE D_ParentescoMISI (ID integer PRIMARY KEY, Parentesco varchar(50));
CREATE TABLE D_EncarregadoEducacao (PK_EncarregadoEducacao integer PRIMARY KEY, Tipo integer, Nome varchar(100),
    Residencia varchar(100), Telefone varchar(20), FK_CodigoPostal integer);
CREATE TABLE M_Matricula (PK_Matricula integer PRIMARY KEY, FK_Aluno integer NOT NULL, EncarregadoEducacao integer,
    EscalaoAse varchar(1));
CREATE TABLE C_Disciplina (PK_Disciplina integer PRIMARY KEY, Sigla varchar(20), NomeExtenso varchar(100));
CREATE TABLE C_MatrizCurricular (PK_MatrizCurricular integer PRIMARY KEY, FK_Disciplina integer NOT NULL);
CREATE TABLE C_DistribuicaoCurricular (PK_DistribuicaoCurricular integer PRIMARY KEY, FK_MatrizCurricular integer,
    Ano integer NOT NULL);
CREATE TABLE M_OfertaCurricular (PK_OfertaCurricular integer PRIMARY KEY, FK_Turma integer NOT NULL,
    FK_DistribuicaoCurricular integer NOT NULL);
CREATE TABLE M_OfertaTurno (PK_OfertaTurno integer PRIMARY KEY, FK_OfertaCurricular integer NOT NULL);
CREATE TABLE M_LinhaMatricula (PK_LinhaMatricula integer PRIMARY KEY, FK_Matricula integer NOT NULL,
    FK_OfertaTurno integer NOT NULL);
CREATE TABLE M_LinhaMatriculaFalta (PK_LinhaMatriculaFalta integer PRIMARY KEY, FK_LinhaMatricula integer NOT NULL,
    DataFalta timestamp);
CREATE TABLE D_TipoFalta (PK_TipoFalta integer PRIMARY KEY, Letra varchar(1));
CREATE TABLE M_TempoTipoFalta (FK_LinhaMatriculaFalta integer NOT NULL, Fk_TipoFalta integer NOT NULL, Tempo integer);

SET search_path = miretecident;

CREATE TABLE I_IdentAluno (PK_IdentAluno integer PRIMARY KEY, NumeroProcesso integer NOT NULL, NOME varchar(100),
    SEXO varchar(1), NFiscal varchar(9), NASCIMENTO timestamp, BI bigint, DATA_BI timestamp, RESIDENCIA varchar(100),
    ID_Codigo_Postal integer, TELEFONE1 varchar(20), TELEFONE2 varchar(20), TELEFONE3 varchar(20), Telemovel varchar(20),
    EMAIL varchar(100), PAI varchar(100), MAE varchar(100), NFISCALPAI varchar(9), NFISCALMAE varchar(9),
    N_BENEF varchar(20), Id_Naturalidade integer, ID_Nacionalidade integer);
