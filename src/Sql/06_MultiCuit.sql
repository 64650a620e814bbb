-- Versión 6: varios CUIT emisores con sus nombres de fantasía; emisor habitual del cliente y emisor de cada comprobante.
USE [FacturadorArca];
GO
IF OBJECT_ID(N'dbo.Emisores') IS NULL
    CREATE TABLE Emisores (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        Cuit BIGINT NOT NULL,
        RazonSocial NVARCHAR(200) NOT NULL,
        Domicilio NVARCHAR(300) NULL,
        CondicionIva NVARCHAR(20) NULL,
        IngresosBrutos NVARCHAR(50) NULL,
        InicioActividades NVARCHAR(50) NULL,
        LogoPath NVARCHAR(500) NULL,
        CertificadoPath NVARCHAR(500) NULL,
        CertificadoPassword NVARCHAR(MAX) NULL,
        PuntoVenta INT NOT NULL,
        Principal BIT NOT NULL,
        Activo BIT NOT NULL
    );
GO
IF OBJECT_ID(N'dbo.NombresFantasia') IS NULL
    CREATE TABLE NombresFantasia (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        EmisorId INT NOT NULL,
        Nombre NVARCHAR(200) NOT NULL,
        LogoPath NVARCHAR(500) NULL,
        EmailRespuesta NVARCHAR(200) NULL,
        Activo BIT NOT NULL
    );
GO
IF COL_LENGTH(N'dbo.Clientes', N'EmisorId') IS NULL ALTER TABLE Clientes ADD EmisorId INT NULL;
IF COL_LENGTH(N'dbo.Clientes', N'FantasiaId') IS NULL ALTER TABLE Clientes ADD FantasiaId INT NULL;
GO
IF COL_LENGTH(N'dbo.Facturas', N'EmisorId') IS NULL ALTER TABLE Facturas ADD EmisorId INT NULL;
IF COL_LENGTH(N'dbo.Facturas', N'FantasiaId') IS NULL ALTER TABLE Facturas ADD FantasiaId INT NULL;
IF COL_LENGTH(N'dbo.Facturas', N'CuitEmisor') IS NULL ALTER TABLE Facturas ADD CuitEmisor BIGINT NULL;
GO
