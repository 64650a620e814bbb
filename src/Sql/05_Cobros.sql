-- Versión 5: cobranzas (cuentas donde se cobra y cobros registrados contra las facturas).
USE [FacturadorArca];
GO
IF OBJECT_ID(N'dbo.CuentasCobro') IS NULL
    CREATE TABLE CuentasCobro (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        Nombre NVARCHAR(100) NOT NULL,
        Detalle NVARCHAR(300) NULL,
        Activa BIT NOT NULL
    );
GO
IF OBJECT_ID(N'dbo.Cobros') IS NULL
    CREATE TABLE Cobros (
        Id INT IDENTITY(1,1) PRIMARY KEY,
        FacturaId INT NOT NULL,
        Fecha DATE NOT NULL,
        Importe DECIMAL(18,2) NOT NULL,
        FormaPago NVARCHAR(20) NOT NULL,
        CuentaId INT NULL,
        NumeroOperacion NVARCHAR(100) NULL,
        Banco NVARCHAR(100) NULL,
        Cuotas INT NULL,
        Observaciones NVARCHAR(MAX) NULL,
        ReciboNumero INT NOT NULL,
        ReciboEnviado DATETIME NULL,
        Anulado BIT NOT NULL DEFAULT 0
    );
GO
