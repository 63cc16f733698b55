-- Tables that CRFncAccessoDados reads (PostgreSQL).
DROP TABLE IF EXISTS PARAMETRO_GLOBAL, PARAMETRO_EMPRESA, PARAMETRO_FILIAL, SIS_OPCAO_MODULO, TABELA_FAIXA,
    TIPO_PESSOA, RGL_HORARIO_VALE, RGL_HORARIO, EMPRESA_DESCRITOR, HIST_AFASTAMENTO, TIPO_AFASTAMENTO, FILIAL,
    SINDICATO, TIPOFOLHA_RUBRICA, MOVIMENTO, FICHAFINANC_HEADER, SIS_USUARIO_PERFIL, EMPRESA;

CREATE TABLE PARAMETRO_GLOBAL (parGloNroSequencial smallint, parGloConteudoParam varchar(255));
CREATE TABLE PARAMETRO_EMPRESA (parEmpCodEmpresa varchar(10), parEmpNroSequencial smallint,
    parEmpConteudoParam varchar(255));
CREATE TABLE PARAMETRO_FILIAL (parFilCodEmpresa varchar(10), parFilNroFilial smallint, parFilNroSequencial smallint,
    parFilConteudoParam varchar(255));
CREATE TABLE SIS_OPCAO_MODULO (cfgNroModulo smallint, cfgNroOpcao smallint, cfgTipo smallint,
    cfgValorString varchar(255), cfgValorInt integer, cfgValorDec numeric(15,2), cfgValorData date);
CREATE TABLE TABELA_FAIXA (tbfCodEmpresa varchar(10), tbfCodTabela varchar(10), tbfDtInicVigencia date,
    tbfNroFaixa smallint, tbfValorLimiteSup numeric(15,2), tbfFatorMultiplic numeric(15,4),
    tbfFatorDivisao numeric(15,4), tbfValorSoma numeric(15,2), tbfValorDeduzir numeric(15,2), tbfTeto numeric(15,2));
CREATE TABLE TIPO_PESSOA (tppCodTipoPessoa varchar(10), tppCodAgrupMatr varchar(10));
CREATE TABLE RGL_HORARIO_VALE (CodEmpresa varchar(10), CodGrupo varchar(10), NroMes smallint, Valor1 smallint);
CREATE TABLE RGL_HORARIO (CodEmpresa varchar(10), CodGrupo varchar(10), CodHorario varchar(10));
CREATE TABLE EMPRESA_DESCRITOR (dcrCodEmpresa varchar(10), dcrCodEmpHorar varchar(10));
CREATE TABLE HIST_AFASTAMENTO (hafCodPessoa integer, hafTipoAfastamento varchar(2), hafDataInicioAfast date,
    hafDataRetorno date);
CREATE TABLE TIPO_AFASTAMENTO (tafTipoAfastamento varchar(2), tafAfetaFerias smallint);
CREATE TABLE FILIAL (filCodEmpresa varchar(10), filNroFilial smallint, filEndEstado varchar(2));
CREATE TABLE SINDICATO (sinCodSindicato varchar(10), sinEndEstado varchar(2));
CREATE TABLE TIPOFOLHA_RUBRICA (ttrCodEmpresa varchar(10), ttrCodigoRubrica smallint, ttrTipoFolha varchar(10));
CREATE TABLE MOVIMENTO (movCodPessoa integer, movDataCompetencia date, movDtInicVigencial date,
    movTipoFolhaSecund varchar(10), movDtLancamento date, movCodRubrica smallint, movReferencia numeric(15,2),
    movValor numeric(15,2));
CREATE TABLE FICHAFINANC_HEADER (fihCodPessoa integer, fihDataCompet date, fihDtInicVigencia date,
    fihTipoFolhasecund varchar(10), fihHorasDia numeric(5,2));
CREATE TABLE SIS_USUARIO_PERFIL (CodUsuario varchar(20), CodPerfil varchar(20));
CREATE TABLE EMPRESA (empCodEmpresa varchar(10));
