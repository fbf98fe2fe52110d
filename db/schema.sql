-- The tables that the transfers and the monitor read and write, owned by user cinema. The same
-- file serves the hub (INET) and each cinema's database: the hub uses RS_SMART_TESSERE,
-- RS_TESSERE, RRS_SMART_TESSERE, RRS_TESSERE and ELENCO_CINEMA; a cinema uses schema CINEMA
-- (RS_SMART_TESSERE with STATO, RS_TESSERE, S_SMART_TESSERE, RS_TEMP_TESSERE, SEQ_VENDITE) and
-- schema TEX. Oracle's DATE is timestamp(0) here.
create schema if not exists cinema;
create schema if not exists tex;

create table if not exists cinema.rs_smart_tessere (
  id_ordine_operazione integer not null,
  idcinema integer not null,
  venduto_annullato varchar(1),
  idvend integer,
  idtex bigint,
  pin bigint,
  tipo_turno varchar(10),
  numero_eventi integer,
  validita timestamp(0),
  codice_abbonamento varchar(30),
  num_prog_abb integer,
  rateo numeric(12,2),
  iva_rateo numeric(12,2),
  rateo_imp_intr numeric(12,2),
  causale_or varchar(10),
  corrispettivotitolo numeric(12,2),
  corrispettivoprevendita numeric(12,2),
  ivatitolo numeric(12,2),
  ivaprevendita numeric(12,2),
  tipo_titolo varchar(10),
  data_emi timestamp(0),
  cf_organizzatore varchar(16),
  tipo_iva varchar(2),
  nomepre varchar(60),
  stato integer
);

create table if not exists cinema.rs_tessere (
  id_ordine_operazione integer not null,
  idcinema integer not null,
  venduto_annullato varchar(1),
  idtex bigint,
  pin bigint,
  val integer
);

create table if not exists cinema.rrs_smart_tessere (
  id_ordine_operazione_ho integer not null,
  id_ordine_operazione integer,
  idcinema integer not null,
  venduto_annullato varchar(1),
  idvend integer,
  idtex bigint,
  pin bigint,
  tipo_turno varchar(10),
  numero_eventi integer,
  validita timestamp(0),
  codice_abbonamento varchar(30),
  num_prog_abb integer,
  rateo numeric(12,2),
  iva_rateo numeric(12,2),
  rateo_imp_intr numeric(12,2),
  causale_or varchar(10),
  corrispettivotitolo numeric(12,2),
  corrispettivoprevendita numeric(12,2),
  ivatitolo numeric(12,2),
  ivaprevendita numeric(12,2),
  tipo_titolo varchar(10),
  data_emi timestamp(0),
  cf_organizzatore varchar(16),
  tipo_iva varchar(2),
  nomepre varchar(60)
);

create table if not exists cinema.rrs_tessere (
  id_ordine_operazione_ho integer not null,
  id_ordine_operazione integer,
  idcinema integer not null,
  venduto_annullato varchar(1),
  idtex bigint,
  pin bigint,
  val integer
);

create table if not exists cinema.elenco_cinema (
  idcinema integer primary key,
  descr varchar(60),
  nome varchar(60),
  tns_name varchar(30),
  enabled integer
);

create table if not exists cinema.s_smart_tessere (
  idvend integer primary key,
  idtex bigint,
  tipo_turno varchar(10),
  numero_eventi integer,
  validita timestamp(0),
  codice_abbonamento varchar(30),
  num_prog_abb integer,
  rateo numeric(12,2),
  iva_rateo numeric(12,2),
  rateo_imp_intr numeric(12,2),
  causale_or varchar(10),
  corrispettivotitolo numeric(12,2),
  corrispettivoprevendita numeric(12,2),
  ivatitolo numeric(12,2),
  ivaprevendita numeric(12,2),
  tipo_titolo varchar(10),
  data_emi timestamp(0),
  cf_organizzatore varchar(16),
  tipo_iva varchar(2),
  nomepre varchar(60)
);

create table if not exists cinema.rs_temp_tessere (
  id_ordine_operazione integer,
  idcinema integer,
  venduto_annullato varchar(1),
  idtex bigint,
  pin bigint,
  val integer
);

create sequence if not exists cinema.seq_vendite;

create table if not exists tex.tessere (
  idtex bigint not null,
  pin bigint not null,
  idconsorzio integer,
  enabled integer,
  scadenza timestamp(0),
  dotazionef varchar(30),
  toting integer,
  rimanenza integer,
  primary key (idtex, pin)
);

create table if not exists tex.vendita_tessere (
  idtex bigint not null,
  pin bigint not null,
  idricarica integer not null,
  data_ora timestamp(0),
  idconsorzio integer,
  venduta integer,
  val_tessera numeric(12,2),
  val_servizi numeric(12,2),
  idoperatore integer,
  nomeoperatore varchar(30),
  rimanenza integer
);

create table if not exists tex.vendite (
  idtex bigint not null,
  pin bigint not null
);
