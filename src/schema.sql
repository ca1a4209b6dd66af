-- MariaDB schema of the databases and tables that NFEImp's statements name (server started with
-- lower_case_table_names=1, since the code writes names in mixed case).
CREATE DATABASE IF NOT EXISTS crp0001;
CREATE DATABASE IF NOT EXISTS nfe;
CREATE DATABASE IF NOT EXISTS DOCE;
CREATE DATABASE IF NOT EXISTS DOCESMART;
CREATE DATABASE IF NOT EXISTS CUPOMSMART;

CREATE TABLE IF NOT EXISTS crp0001.Movimento (
    Controle BIGINT PRIMARY KEY, Nota INT, Filial INT, Data DATETIME, Serie VARCHAR(10));

CREATE TABLE IF NOT EXISTS crp0001.MovimentoNFE (
    Controle BIGINT, ControleOriginal BIGINT, finNFe INT, Status INT, Ambiente INT, ModeloNFe INT,
    FilialNFe INT, DataNFe DATETIME, Numero BIGINT, Versao DOUBLE, NotaNFe INT, Protocolo VARCHAR(20),
    StatusCancelar INT, NFSeCodigoVerificacao VARCHAR(50), Recibo VARCHAR(20), Chave VARCHAR(60),
    DANFE INT, DataAlt DATETIME);

CREATE TABLE IF NOT EXISTS crp0001.MovimentoAux (Controle BIGINT, IgnorarComplItemNaNota INT);

CREATE TABLE IF NOT EXISTS crp0001.Empresa (Codigo INT);

CREATE TABLE IF NOT EXISTS crp0001.Filial (
    Codigo INT PRIMARY KEY, VersaoNFe VARCHAR(10), TipoDocumento INT, TagIPINFe INT, NFCeTokenID VARCHAR(10),
    NFCeToken VARCHAR(50), Certificado VARCHAR(100), CertificadoSenha VARCHAR(50), CertificadoA3 INT,
    CertificadoA3Senha VARCHAR(50), UsarNFe INT, Enquadramento INT, HorarioVerao INT, Pis DOUBLE,
    Cofins DOUBLE, CNAE VARCHAR(10), IM VARCHAR(20), CodigoServico VARCHAR(10), Nome VARCHAR(60),
    RazaoSocial VARCHAR(60), Endereco VARCHAR(60), NumeroEndereco VARCHAR(10), Bairro VARCHAR(60),
    CEP VARCHAR(10), Documento VARCHAR(20), UF CHAR(2), CodigoCidade INT, CodPais INT, Fone VARCHAR(20),
    IE VARCHAR(20), CodigoRegimeTributario INT, NaoCalculaIPI INT, FusoHorario INT, TipoEmpresa INT,
    EnderecoComplemento VARCHAR(60), CBS DOUBLE, LogoBase64 TEXT);

CREATE TABLE IF NOT EXISTS crp0001.Cidade (Codigo INT, CodigoMunicipioFol INT, Nome VARCHAR(60));

CREATE TABLE IF NOT EXISTS crp0001.UFRegiao (Estado CHAR(2), CodigoIBGE INT);

CREATE TABLE IF NOT EXISTS crp0001.EntradaPadrao (Entrada VARCHAR(100), Valor VARCHAR(255));

CREATE TABLE IF NOT EXISTS nfe.NFe (Controle BIGINT, XML MEDIUMTEXT, XMLDistribuicao MEDIUMTEXT, retCancNFe MEDIUMTEXT);

CREATE TABLE IF NOT EXISTS DOCE.PDF (ControleOrigem BIGINT, Arquivo LONGTEXT);

CREATE TABLE IF NOT EXISTS DOCE.GNRE (ControleOrigem BIGINT, Situacao INT, GuiaBase64 LONGTEXT);

CREATE TABLE IF NOT EXISTS DOCESMART.Impressao (ControleNota VARCHAR(20), Conteudo TEXT, Sequencia INT, ConteudoTipo VARCHAR(20));

CREATE TABLE IF NOT EXISTS CUPOMSMART.MovimentoNFE (
    Controle VARCHAR(20), Versao DOUBLE, QRCodeLink VARCHAR(255), FilialNFe INT, SerieNFe INT, NotaNFe INT);
