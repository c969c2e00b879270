-- A small school for the example: one regular class (1, 7.º ano) and one vocational class
-- (2, 10.º ano) in 2024, their students with parents and guardians, the year's questionnaire
-- with its answers, last year's grades and the students' school paths.

insert into dbo.Nacionalidade_Misi values (1, 'Portuguesa'), (2, 'Brasileira');
insert into dbo.FormacaoAcademica_Misi values (1, 'Ensino básico'), (2, 'Ensino secundário'), (3, 'Licenciatura');
insert into dbo.SituacaoEmprego_Misi values (1, 'Empregado'), (2, 'Desempregado'), (9998, 'Sem informação');
insert into dbo.Parentesco_Misi values (1, 'Mãe'), (2, 'Pai'), (3, 'Avó');
insert into dbo.NomeAnoEscolar values (6, '6.º ano'), (7, '7.º ano'), (9, '9.º ano'), (10, '10.º ano');

insert into dbo.I_IdentAluno values
    (1, 101, 'M', 1, '2011-03-14', 'A', false, true, true, false, 1, 2, 1, '1978-05-02', 1, 3, 1, '1980-09-21'),
    (2, 102, 'F', 2, '2010-11-02', null, true, true, false, false, 2, 1, 2, '1975-01-30', 2, 2, 1, '1983-04-11'),
    (3, 103, 'F', 1, '2011-07-25', 'B', false, false, false, true, 1, 3, 1, '1981-12-12', 1, 3, 2, '1984-02-29'),
    (4, 201, 'M', 1, '2008-02-10', null, false, true, true, false, 1, 1, 1, '1970-06-06', 1, 2, 1, '1972-08-08'),
    (5, 202, 'F', 1, '2008-09-30', 'A', false, true, true, false, 1, 2, 2, '1969-03-03', 1, 1, 1, '1974-10-10');

insert into dbo.D_EncarregadoEducacao values
    (101, 1, 1, 3, 1, '1980-09-21'),
    (102, 1, 2, 2, 1, '1983-04-11'),
    (103, 3, 1, 1, 2, '1955-05-05'),
    (104, 2, 1, 1, 1, '1970-06-06'),
    (105, 1, 1, 1, 1, '1974-10-10');

insert into inovar.M_Turma values (1, 2024, 7, 7);
insert into inovar.M_Matricula values (11, 1, 1, 1, 101), (12, 2, 1, 1, 102), (13, 3, 1, 1, 103);

insert into profissional.M_Turma values (2, 2024, 10);
insert into profissional.M_OfertaCurricular values (21, 2, null);
insert into profissional.M_OfertaTurno values (31, 21);
insert into profissional.M_LinhaMatricula values (14, 31), (15, 31);
insert into profissional.M_Matricula values (14, 4, 1, 104), (15, 5, 1, 105);

insert into inovar.C_Disciplina values (1, 'Matemática'), (2, 'Português');
insert into inovar.M_NotaFinal values (1, 2023, 1, 2), (1, 2023, 2, 3), (2, 2023, 1, 4), (2, 2023, 2, 5), (3, 2023, 1, 2), (3, 2023, 2, 1);

insert into dbo.D_PercursoEscolarAluno values
    (1, 6, 2023), (1, 7, 2024),
    (2, 6, 2022), (2, 6, 2023), (2, 7, 2024),
    (3, 7, 2023), (3, 7, 2024),
    (4, 9, 2023), (4, 10, 2024),
    (5, 10, 2023), (5, 10, 2024);

insert into dbo.Caracterizacao_Pergunta values
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P01', 1, 'Sexo', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P02', 2, 'Idade 15 Set', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P03', 3, 'Nacionalidade', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P04', 4, 'Escalão ASE', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P05', 5, 'Agregado', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P06', 6, 'Transporte', 'Como vens para a escola?', true, true, 'SeleçãoMultipla', null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P07', 7, 'HorasEstudo', 'Horas de estudo por dia', true, true, 'Intervalar', '{"0":"1","1":"2","2":"4"}'),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P08', 8, 'Nº de negativas no ano anterior', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P09', 9, 'Nº de retenções', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P10', 10, 'Nacionalidade Pai', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P11', 11, 'Form. Académica da Mãe', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P12', 12, 'Idade Mãe', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P13', 13, 'Idade', null, true, false, null, null),
    (2024, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'P14', 14, 'Parentesco do Encarregado de Educação', null, true, false, null, null);

-- The one-class service reads a regular class's answers as Academica, the several-classes
-- service as CFAE; the vocational answers are Profissional.
insert into dbo.Caracterizacao_Resposta values
    (1, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Agregado', '["Pais"]'),
    (2, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Agregado', '["Pais","Irmãos"]'),
    (3, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Agregado', '["Avós"]'),
    (1, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Transporte', '["Autocarro"]'),
    (2, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Transporte', '["A pé"]'),
    (3, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Transporte', '["Autocarro","Carro"]'),
    (1, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'HorasEstudo', '1'),
    (2, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'HorasEstudo', '0'),
    (3, 2024, 'Academica', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'HorasEstudo', '1'),
    (4, 2024, 'Profissional', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Agregado', '["Pais"]'),
    (4, 2024, 'Profissional', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Transporte', '["Carro"]'),
    (5, 2024, 'Profissional', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'Transporte', '["Autocarro"]'),
    (4, 2024, 'Profissional', '994DE5B7-023B-4505-A3C0-F2693879F9C9', 'HorasEstudo', '2');
insert into dbo.Caracterizacao_Resposta select FK_Aluno, AnoLectivo, 'CFAE', FK_Questionario, Chave, Valor from dbo.Caracterizacao_Resposta where TipoDeEnsino = 'Academica';
