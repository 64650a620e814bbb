-- Versión 3: notas de crédito (comprobante asociado y observaciones del comprobante).
USE [FacturadorArca];
GO
IF COL_LENGTH(N'dbo.Facturas', N'FacturaAsociadaId') IS NULL ALTER TABLE Facturas ADD FacturaAsociadaId INT NULL;
IF COL_LENGTH(N'dbo.Facturas', N'Observaciones') IS NULL ALTER TABLE Facturas ADD Observaciones NVARCHAR(MAX) NULL;
GO
