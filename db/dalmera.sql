-- Tabelas que o serviço de retorno bancário lê e grava (PostgreSQL).

CREATE TABLE servicos (
    id serial PRIMARY KEY,
    idservico integer,
    data timestamp,
    executado boolean,
    qtdtotal integer,
    qtdexecutado integer,
    nome varchar(100),
    erro boolean NOT NULL DEFAULT false
);

CREATE TABLE logservicos (
    id serial PRIMARY KEY,
    idservico integer,
    nome varchar(100),
    data timestamp,
    erro text
);

CREATE TABLE configuracoes (
    nome varchar(100) PRIMARY KEY,
    tipo varchar(30),
    valor text
);

CREATE TABLE banco (
    ban_id integer PRIMARY KEY,
    nrbco varchar(3)
);

CREATE TABLE nf (
    numnf numeric(15),
    mesano varchar(7),
    grupo varchar(10),
    zona varchar(10),
    livro varchar(10),
    conta varchar(10),
    cons_id integer,
    unid_id integer,
    ta varchar(10),
    uf varchar(2),
    datavenc date,
    datapag timestamp,
    flgst varchar(1),
    valorliq numeric(12,2),
    banarrec integer,
    banident varchar(30),
    codbarra_imagem text,
    cancelada_numnf numeric(15),
    PRIMARY KEY (numnf, mesano, grupo)
);

CREATE TABLE nfpix (
    numnf numeric(15),
    mesano varchar(7),
    grupo varchar(10),
    nossonumero varchar(40),
    banident varchar(30)
);

CREATE TABLE concorte (
    cons_id integer,
    unid_id integer,
    zona varchar(10),
    livro varchar(10),
    conta varchar(10),
    numnf numeric(15),
    datapag timestamp,
    sit varchar(1)
);

CREATE TABLE convenios (
    id serial PRIMARY KEY,
    zona varchar(10),
    livro varchar(10),
    conta varchar(10),
    cons_id integer,
    unid_id integer,
    numnf numeric(15),
    convenio varchar(10),
    valor numeric(12,2),
    ref varchar(120),
    dt_ini date,
    dt_fim date,
    sit varchar(10),
    dt_cadastro timestamp,
    banarrec integer,
    banident varchar(30),
    usuario_cadastro varchar(30)
);

CREATE TABLE devolucao (
    id serial PRIMARY KEY,
    nf numeric(15),
    mesano varchar(7),
    dataemis timestamp,
    valor numeric(12,2),
    banarrec integer,
    zona varchar(10),
    livro varchar(10),
    conta varchar(10),
    ta varchar(10)
);

CREATE TABLE arrecadacao_automatica (
    id serial PRIMARY KEY,
    numnf numeric(15),
    mesano varchar(7),
    zona varchar(10),
    livro varchar(10),
    conta varchar(10),
    valor numeric(12,2),
    data timestamp,
    tipo varchar(1),
    banarrec integer,
    banident varchar(30),
    uf varchar(2),
    executado_sistema varchar(10),
    id_servico bigint,
    ref varchar(120)
);
