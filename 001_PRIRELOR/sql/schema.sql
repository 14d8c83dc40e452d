-- Tables that PRIRELOR reads: IVARecap for the declaration, Config, ConfigBig and ConfigParam for
-- ClsRead.GetDados. Plain SQL that both SQL Server and SQLite take.
CREATE TABLE IVARecap (
    Ano INT NOT NULL,
    Mes VARCHAR(3) NOT NULL,
    Tipo SMALLINT NULL,
    Pais VARCHAR(2) NULL,
    NIF VARCHAR(20) NULL,
    Valor DECIMAL(15, 2) NULL
);
CREATE TABLE Config (
    ID INT NOT NULL PRIMARY KEY,
    Empresa VARCHAR(100) NULL,
    NIF VARCHAR(20) NULL,
    Versao VARCHAR(20) NULL,
    MoradaEmpresa VARCHAR(100) NULL,
    CodPostalEmpresa VARCHAR(60) NULL
);
CREATE TABLE ConfigBig (
    FieldCFG VARCHAR(10) NOT NULL PRIMARY KEY,
    ValueCFG VARCHAR(255) NULL
);
CREATE TABLE ConfigParam (
    FieldCFG VARCHAR(10) NOT NULL PRIMARY KEY,
    ValueCFG VARCHAR(255) NULL
);
