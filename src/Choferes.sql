CREATE TABLE Choferes (
    CodChofer BIGINT NOT NULL PRIMARY KEY,
    CodUsuario BIGINT,
    CodEmpresa BIGINT,
    NumChofer NVARCHAR(20),
    DesChofer NVARCHAR(100),
    FecGra DATETIME,
    NumCedula NVARCHAR(20),
    CONSTRAINT UQ_Choferes_Num UNIQUE (CodEmpresa, NumChofer)
);
