-- Tables the program reads or updates but does not create itself.
-- Apply each part to the catalog named above it (sqlcmd, or stubs/SqlCmd with the SQL stand-in).
-- Every part is guarded, so the whole file can also be applied to any catalog more than once.

-- Central catalog (Config.ConnStringCentral, robo.config.json; default eSocial): one row per client company.
-- SIGLA names the client's own catalog, SIGLA + '_DB'.
IF OBJECT_ID('dbo.ESOCIAL_WORKSPACE','U') IS NULL
CREATE TABLE dbo.ESOCIAL_WORKSPACE (
    CNPJ         VARCHAR(18)  NOT NULL,
    RAZAO_SOCIAL VARCHAR(200) NOT NULL,
    SIGLA        VARCHAR(20)  NOT NULL
);
GO

-- Client catalog (SIGLA + '_DB'): one row per payroll period (competencia) of the company.
-- The eSocial jobs add their own control columns (download, totals) on first use.
IF OBJECT_ID('dbo.ESOCIAL_FolhaSituacao','U') IS NULL
CREATE TABLE dbo.ESOCIAL_FolhaSituacao (
    Id                INT IDENTITY(1,1) PRIMARY KEY,
    CNPJ              VARCHAR(18)  NOT NULL,
    Ano               VARCHAR(4)   NOT NULL,
    Mes               VARCHAR(2)   NOT NULL,
    Situacao          VARCHAR(200) NULL,
    DataCriacao       DATETIME     NULL,
    DataAtualizacao   DATETIME     NULL,
    NumSolicitacao    VARCHAR(50)  NULL,
    DataSolicitacao   DATETIME     NULL,
    DataDownload      DATETIME     NULL,
    CRIADO_FERRAMENTA VARCHAR(1)   NULL
);
GO

-- Catalog of the Pagamentos module (its ConnString): one row per payment line captured from the
-- e-CAC payment list. Dates and amounts are kept as the portal shows them (dd/MM/yyyy, 1.234,56).
IF OBJECT_ID('dbo.ReceitaPagamentos','U') IS NULL
CREATE TABLE dbo.ReceitaPagamentos (
    Id              INT IDENTITY(1,1) PRIMARY KEY,
    CNPJ            VARCHAR(18)  NOT NULL,
    Pagina          INT          NULL,
    Linha           INT          NULL,
    DataArrecadacao VARCHAR(10)  NULL,
    CodigoReceita   VARCHAR(10)  NULL,
    NumeroDocumento VARCHAR(20)  NULL,
    PeriodoApuracao VARCHAR(10)  NULL,
    ValorTotal      VARCHAR(30)  NULL,
    CaminhoArquivo  VARCHAR(400) NULL
);
GO

-- Central catalog of the login (Config.ConnStringCentral, robo.config.json; eSocial by default): the companies each
-- user may open in the main menu (EmpresasAutorizadas), one row per e-mail and company.
IF OBJECT_ID('dbo.Ax_Acesso','U') IS NULL
CREATE TABLE dbo.Ax_Acesso (
    EMAIL        VARCHAR(150) NOT NULL,
    CNPJ         VARCHAR(18)  NOT NULL,
    RAZAO_SOCIAL VARCHAR(200) NOT NULL
);
GO
