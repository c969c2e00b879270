-- The school's databases, as schemas of one PostgreSQL database (PostgreSQL stands in for the
-- school's SQL Server). Each connection reaches its database through its search path:
-- inovar,dbo for a database of the regular shape, profissional,dbo for the vocational shape.

create schema dbo;
create schema inovar;
create schema profissional;

-- dbo: the shared student database (SIGE, Alunos), its lookup tables and the characterisation.

create table dbo.I_IdentAluno (
    PK_IdentAluno integer primary key,
    NumeroProcesso integer,
    SEXO text,
    ID_Nacionalidade integer,
    NASCIMENTO timestamp,
    EscalaoAse text,
    AlunoComEnsinoArticulado boolean,
    TemComputador boolean,
    TemInternet boolean,
    AlunoComNEE boolean,
    ID_Nacionalidade_Pai integer,
    Codigo_Nivel_Pai integer,
    ID_SituacaoEmp_Pai integer,
    DataNascimento_Pai timestamp,
    ID_Nacionalidade_Mae integer,
    Codigo_Nivel_Mae integer,
    ID_SituacaoEmp_Mae integer,
    DataNascimento_Mae timestamp
);

create table dbo.D_EncarregadoEducacao (
    PK_EncarregadoEducacao integer primary key,
    Tipo integer,
    FK_Nacionalidade integer,
    FK_FormacaoProfissional integer,
    FK_SituacaoEmprego integer,
    DataNascimento timestamp
);

create table dbo.D_PercursoEscolarAluno (
    FK_Aluno integer,
    FK_AnoEscolar integer,
    AnoLectivo integer
);

create table dbo.Nacionalidade_Misi (Pk_NacionalidadeMISI integer primary key, Designacao text);
create table dbo.FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI integer primary key, Designacao text);
create table dbo.SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI integer primary key, Designacao text);
create table dbo.Parentesco_Misi (Id integer primary key, Designacao text);
create table dbo.NomeAnoEscolar (Pk_NomeAnoEscolar integer primary key, Nome text);

-- The questions of each school year's questionnaires; Intervalo is a JSON object, interval key to
-- label, in order.
create table dbo.Caracterizacao_Pergunta (
    AnoLectivo integer,
    FK_Questionario text,
    Codigo text,
    Ordem integer,
    Propriadade text,
    Legenda text,
    Ativo boolean,
    CreatedByUser boolean,
    TipoResposta text,
    Intervalo text
);

-- The students' answers: one row per question answered; Valor is a JSON list where several
-- options were chosen.
create table dbo.Caracterizacao_Resposta (
    FK_Aluno integer,
    AnoLectivo integer,
    TipoDeEnsino text,
    FK_Questionario text,
    Chave text,
    Valor text
);

-- inovar: the regular schools' database.

create table inovar.M_Turma (
    PK_Turma integer primary key,
    AnoLectivo integer,
    Fk_Ano integer,
    FK_Nivel integer
);

create table inovar.M_Matricula (
    PK_Matricula integer primary key,
    FK_Aluno integer,
    FK_Turma integer,
    FK_SituacaoDaMatricula integer,
    FK_EncarregadoEducacao integer
);

create table inovar.C_Disciplina (PK_Disciplina integer primary key, NomeExtenso text);
create table inovar.C_MatrizCurricular (PK_MatrizCurricular integer primary key, FK_Disciplina integer);
create table inovar.M_OfertaCurricular (PK_OfertaCurricular integer primary key, FK_MatrizCurricular integer);
create table inovar.M_OfertaTurno (PK_OfertaTurno integer primary key, FK_OfertaCurricular integer);
create table inovar.M_LinhaMatricula (FK_Matricula integer, FK_OfertaTurno integer);

-- Final grades, from 1 to 5.
create table inovar.M_NotaFinal (
    FK_Aluno integer,
    AnoLectivo integer,
    FK_Disciplina integer,
    Nota integer
);

-- profissional: the vocational schools' database.

create table profissional.M_Turma (
    PK_Turma integer primary key,
    AnoLectivo integer,
    Fk_Ano integer
);

create table profissional.M_Matricula (
    PK_Matricula integer primary key,
    FK_Aluno integer,
    FK_SituacaoMatricula integer,
    EncarregadoEducacao integer
);

create table profissional.C_Disciplina (PK_Disciplina integer primary key, NomeExtenso text);
create table profissional.C_MatrizCurricular (PK_MatrizCurricular integer primary key, FK_Disciplina integer);
create table profissional.C_DistribuicaoCurricular (PK_DistribuicaoCurricular integer primary key, FK_MatrizCurricular integer);
create table profissional.M_OfertaCurricular (PK_OfertaCurricular integer primary key, FK_Turma integer, FK_DistribuicaoCurricular integer);
create table profissional.M_OfertaTurno (PK_OfertaTurno integer primary key, FK_OfertaCurricular integer);
create table profissional.M_LinhaMatricula (FK_Matricula integer, FK_OfertaTurno integer);
