-- Versión 1: crea la base y sus tablas iniciales (configuración, condiciones de IVA, clientes, conceptos y comprobantes).
IF DB_ID(N'FacturadorArca') IS NULL CREATE DATABASE [FacturadorArca];
GO
USE [FacturadorArca];
GO
IF OBJECT_ID(N'dbo.Configuracion') IS NULL
    CREATE TABLE Configuracion (
        Clave NVARCHAR(100) NOT NULL PRIMARY KEY,
        Valor NVARCHAR(MAX) NULL
    );
GO
IF OBJECT_ID(N'dbo.CondicionesIva') IS NULL
    CREATE TABLE CondicionesIva (
        Id INT NOT NULL PRIMARY KEY,
        Descripcion NVARCHAR(100) NOT NULL
    );
GO
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 1) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (1, N'IVA Responsable Inscripto');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 4) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (4, N'IVA Sujeto Exento');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 5) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (5, N'Consumidor Final');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 6) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (6, N'Responsable Monotributo');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 7) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (7, N'Sujeto No Categorizado');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 8) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (8, N'Proveedor del Exterior');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 9) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (9, N'Cliente del Exterior');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 10) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (10, N'IVA Liberado - Ley 19.640');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 13) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (13, N'Monotributista Social');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 15) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (15, N'IVA No Alcanzado');
IF NOT EXISTS (SELECT 1 FROM CondicionesIva WHERE Id = 16) INSERT INTO CondicionesIva (Id, Descripcion) VALUES (16, N'Monotributo Trabajador Independiente Promovido');
GO
IF OBJECT_ID(N'dbo.Clientes') IS NULL
    CREATE TABLE Clientes (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        RazonSocial NVARCHAR(200) NOT NULL,
        TipoDoc INT NOT NULL,
        NroDoc BIGINT NOT NULL,
        CondicionIva INT NOT NULL,
        Domicilio NVARCHAR(200) NULL,
        Localidad NVARCHAR(100) NULL,
        Email NVARCHAR(300) NULL,
        Observaciones NVARCHAR(MAX) NULL,
        Activo BIT NOT NULL DEFAULT 1
    );
GO
IF OBJECT_ID(N'dbo.ClienteItems') IS NULL
    CREATE TABLE ClienteItems (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        ClienteId INT NOT NULL,
        Descripcion NVARCHAR(500) NOT NULL,
        Cantidad DECIMAL(18,4) NOT NULL,
        PrecioUnitario DECIMAL(18,2) NOT NULL,
        AlicuotaIva DECIMAL(5,2) NOT NULL,
        Mensual BIT NOT NULL,
        Activo BIT NOT NULL DEFAULT 1,
        Orden INT NOT NULL DEFAULT 0
    );
GO
IF OBJECT_ID(N'dbo.Facturas') IS NULL
    CREATE TABLE Facturas (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        ClienteId INT NOT NULL,
        Periodo NVARCHAR(6) NULL,
        Fecha DATE NOT NULL,
        TipoCbte INT NOT NULL,
        PtoVta INT NOT NULL,
        Numero BIGINT NOT NULL,
        DocTipo INT NOT NULL,
        DocNro BIGINT NOT NULL,
        CondicionIvaReceptor INT NOT NULL,
        RazonSocial NVARCHAR(200) NOT NULL,
        Domicilio NVARCHAR(400) NULL,
        Email NVARCHAR(300) NULL,
        Concepto INT NOT NULL,
        Neto DECIMAL(18,2) NOT NULL,
        Iva DECIMAL(18,2) NOT NULL,
        Total DECIMAL(18,2) NOT NULL,
        CAE NVARCHAR(20) NULL,
        CAEVto DATE NULL,
        Estado NVARCHAR(20) NOT NULL,
        Mensaje NVARCHAR(MAX) NULL,
        RutaPdf NVARCHAR(500) NULL,
        EmailEnviado DATETIME NULL,
        FechaCreacion DATETIME NOT NULL DEFAULT (GETDATE())
    );
GO
IF OBJECT_ID(N'dbo.FacturaDetalle') IS NULL
    CREATE TABLE FacturaDetalle (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        FacturaId INT NOT NULL,
        Descripcion NVARCHAR(500) NOT NULL,
        Cantidad DECIMAL(18,4) NOT NULL,
        PrecioUnitario DECIMAL(18,4) NOT NULL,
        AlicuotaIva DECIMAL(5,2) NOT NULL,
        Subtotal DECIMAL(18,2) NOT NULL,
        ItemOrigenId INT NULL,
        Mensual BIT NOT NULL
    );
GO
