-- The small example school that the tests and the README's example read. Loading it again
-- empties every table first. Licenças stays empty: no licence key is stored.

TRUNCATE miretec.configServidor, miretec.Escola, miretec.Tipo, miretec.VersaoServidor, miretec.Licenças,
    miretec.Estabelecimentos, miretec.Cursos, miretec.Turmas, miretec.Arquivo, miretec.Servico_Social, miretec.Ident,
    miretec.Matric_Ident, miretec.Escaloes_Alunos, miretec.c1_Estabelecimentos, miretec.c1_Turmas, miretec.c1_situacao,
    miretec.c1_Pre_Classes, miretec.c1_Pre_Grupos, miretec.c1_Matric_Ident, miretec.Nocturno_Turmas, miretec.Nocturno,
    miretec.NocturnoIdent, miretec.Disciplinas, miretec.faltas, miretec_apendice.T_Codigos_Postais,
    miretecprofissional.D_AnoLectivo, miretecprofissional.M_Turma, miretecprofissional.T_Codigos_Postais,
    miretecprofissional.D_ParentescoMISI, miretecprofissional.D_EncarregadoEducacao, miretecprofissional.M_Matricula,
    miretecprofissional.C_Disciplina, miretecprofissional.C_MatrizCurricular, miretecprofissional.C_DistribuicaoCurricular,
    miretecprofissional.M_OfertaCurricular, miretecprofissional.M_OfertaTurno, miretecprofissional.M_LinhaMatricula,
    miretecprofissional.M_LinhaMatriculaFalta, miretecprofissional.D_TipoFalta, miretecprofissional.M_TempoTipoFalta,
    miretecident.I_IdentAluno;

SET search_path = miretec;

INSERT INTO configServidor VALUES (2025);
INSERT INTO Escola VALUES ('do Vale', 1, '1234', '401234', 'geral@vale.example');
INSERT INTO Tipo VALUES (1, 'Escola Secundária');
INSERT INTO VersaoServidor VALUES ('2007.3'), ('2007.9');

INSERT INTO Estabelecimentos VALUES (1, 401234, 'Escola Secundária do Vale', 1), (2, 401235, 'Escola Básica do Monte', 0),
    (3, 401239, '', 0);
INSERT INTO c1_Estabelecimentos VALUES (10, 401235, 'Escola Básica do Monte'), (11, 401236, 'Jardim de Infância da Ponte'),
    (12, 401238, '');

INSERT INTO Cursos VALUES (1, 'CH'), (2, 'VOC');
-- (ID_Turma, AnoLectivo, Ano, Turma, ID_Estabelecimento, id_curso, ConsultaWeb1..3)
INSERT INTO Turmas VALUES (1, 2025, 10, 'A', 1, 1, true, false, true), (2, 2025, 11, 'B', 1, NULL, false, false, false),
    (3, 2025, 8, 'V', 2, 2, true, true, false), (4, 2024, 10, 'A', 1, 1, true, true, true);
INSERT INTO Arquivo VALUES (1, 'Activo');
INSERT INTO Servico_Social VALUES (1, 'Segurança Social');
INSERT INTO Escaloes_Alunos VALUES (101, 2025, 'A', false), (102, 2025, 'B', true);

INSERT INTO Ident (NUMERO, NOME, SEXO, NFiscal, NASCIMENTO, BI, BI_Validade, RESIDENCIA, ID_Codigo_Postal, TELEFONE1,
        Telemovel, EMAIL, Telemovel_Mae, PAI, MAE, ID_Naturalidade, ID_Arquivo, ID_Servico_Social) VALUES
    (101, 'Ana Sousa', 'F', '211111111', '2009-03-14', 12345678, '2030-01-31', 'Rua do Rio, 1', 1, '253000001',
        '910000001', 'ana@vale.example', '910000011', 'Rui Sousa', 'Marta Sousa', 7, 1, 1),
    (102, 'Bruno Dias', 'M', '222222222', '2009-06-02', NULL, NULL, 'Rua Nova, 2', 0, NULL, NULL, NULL, NULL, NULL, NULL,
        NULL, NULL, NULL),
    (103, 'Carla Reis', 'F', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (104, 'Duarte Lima', 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (105, 'Eva Costa', 'F', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (201, 'Filipe Melo', 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (202, 'Gil Pinto', 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (301, 'Helena Neves', 'F', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (302, 'Ivo Matos', 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (401, 'Joana Lopes', 'F', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

-- (Numero, AnoLectivo, ID_Turma, id_Curso, Acumulativa, ID_Situacao, EncEdu, NomeEnc, TelefoneEnc, ResidenciaEnc,
--  ID_Codigo_Postal, Id_Ausentar, Id_AusentarAlmoco, Id_AusentarUltimo)
INSERT INTO Matric_Ident (Numero, AnoLectivo, ID_Turma, id_Curso, Acumulativa, ID_Situacao, EncEdu, NomeEnc, TelefoneEnc,
        ResidenciaEnc, ID_Codigo_Postal, Id_Ausentar, Id_AusentarAlmoco, Id_AusentarUltimo) VALUES
    (101, 2025, 1, 1, 0, 'M', 'M', 'Marta Sousa', '253000009', NULL, NULL, 1, 0, NULL),
    (102, 2025, 1, 1, 0, 'TR', 'O', 'Tio Dias', '253000002', 'Rua Velha, 3', 1, NULL, NULL, NULL),
    (103, 2025, 2, NULL, 0, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (104, 2025, 3, 2, 0, 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (105, 2025, 1, 1, 1, 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
    (101, 2024, 4, 1, 0, 'M', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

INSERT INTO c1_Turmas VALUES (20, 2025, 5, 'A', 10);
INSERT INTO c1_situacao VALUES (1, 'Matriculado');
INSERT INTO c1_Pre_Classes VALUES (1, 'Sala 1', 2025, 11);
INSERT INTO c1_Pre_Grupos VALUES (1, 'Grupo A', 1);
INSERT INTO c1_Matric_Ident (Numero, AnoLectivo, id_turma, id_Estab_Ensino_Ano, id_situacao, ID_Grupo) VALUES
    (201, 2025, 20, 10, 1, NULL), (202, 2025, NULL, 11, 1, 1);

-- (ID_Turma, Turma, AnoLectivo, AnoLectivoOferta, ConsultaWeb1..3)
INSERT INTO Nocturno_Turmas VALUES (50, 'N1', 2025, 2025, false, true, false), (60, 'P1', 2025, 2024, true, false, true);
-- Several rows a pupil, one for each unit.
INSERT INTO Nocturno VALUES (301, 2025, 50, '9', 'N1', 'NOCTURNO'), (301, 2025, 50, '9', 'N1', 'NOCTURNO'),
    (302, 2025, 50, '9', 'N1', 'NOCTURNO'), (401, 2025, 60, '11', 'P1', 'ENSPROF'), (401, 2024, 60, '10', 'P1', 'ENSPROF');
INSERT INTO NocturnoIdent (Numero, AnoLectivo1, AnoLectivo2) VALUES (301, 2025, NULL), (302, 2025, NULL), (401, 2024, 2025);

INSERT INTO Disciplinas VALUES ('MAT', 'Matemática', 'Mat'), ('PORT', 'Português', 'Port');
INSERT INTO faltas VALUES (101, 2025, 'PORT', 'J', '3', 2, '2026-01-12'), (101, 2025, 'MAT', 'I', '2', 1, '2025-10-06'),
    (101, 2024, 'MAT', 'I', '1', 1, '2024-10-07'), (102, 2025, 'MAT', 'I', '1', 1, '2025-10-06');

SET search_path = miretec_apendice;

INSERT INTO T_Codigos_Postais VALUES (1, '4700', '045', 'Braga');

SET search_path = miretecprofissional;

INSERT INTO D_AnoLectivo VALUES
    (2025, 1, '2025-09-15', '2025-12-16', '2026-01-05', '2026-03-27', '2026-04-13', '2026-06-30'),
    (2024, 0, '2024-09-15', '2024-12-16', '2025-01-05', '2025-03-27', '2025-04-13', '2025-06-30');
INSERT INTO M_Turma VALUES (1, 2025, 'TP2'), (2, 2024, 'TP1');
INSERT INTO T_Codigos_Postais VALUES (5, 'Guimarães');
INSERT INTO D_ParentescoMISI VALUES (1, 'Mãe');
INSERT INTO D_EncarregadoEducacao VALUES (1, 1, 'Rosa Alves', 'Rua da Feira, 5', '253000005', 5);
-- FK_Aluno is the pupil's PK_IdentAluno, which differs from the process number 501.
INSERT INTO M_Matricula VALUES (1, 1, 1, 'B'), (2, 1, 1, 'B');
INSERT INTO C_Disciplina VALUES (1, 'FQ', 'Física e Química');
INSERT INTO C_MatrizCurricular VALUES (1, 1);
INSERT INTO C_DistribuicaoCurricular VALUES (1, 1, 2), (2, 1, 1);
INSERT INTO M_OfertaCurricular VALUES (1, 1, 1), (2, 2, 2);
INSERT INTO M_OfertaTurno VALUES (1, 1), (2, 2);
INSERT INTO M_LinhaMatricula VALUES (1, 1, 1), (2, 2, 2);
INSERT INTO M_LinhaMatriculaFalta VALUES (1, 1, '2026-02-10'), (2, 2, '2024-11-04');
INSERT INTO D_TipoFalta VALUES (1, 'I');
INSERT INTO M_TempoTipoFalta VALUES (1, 1, 2), (2, 1, 1);

SET search_path = miretecident;

INSERT INTO I_IdentAluno (PK_IdentAluno, NumeroProcesso, NOME, SEXO, NASCIMENTO, BI, DATA_BI, ID_Codigo_Postal) VALUES
    (1, 501, 'Luís Faria', 'M', '2008-05-20', 87654321, '2029-05-20', 5);
