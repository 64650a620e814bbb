-- Versión 2: períodos de facturación (frecuencia y próximo período del cliente, período de servicio y vencimiento de la factura).
USE [FacturadorArca];
GO
IF COL_LENGTH(N'dbo.Clientes', N'Frecuencia') IS NULL ALTER TABLE Clientes ADD Frecuencia INT NOT NULL DEFAULT 1;
IF COL_LENGTH(N'dbo.Clientes', N'ProximoDesde') IS NULL ALTER TABLE Clientes ADD ProximoDesde DATE NULL;
IF COL_LENGTH(N'dbo.Clientes', N'ProximoHasta') IS NULL ALTER TABLE Clientes ADD ProximoHasta DATE NULL;
GO
IF COL_LENGTH(N'dbo.Facturas', N'FchServDesde') IS NULL ALTER TABLE Facturas ADD FchServDesde DATE NULL;
IF COL_LENGTH(N'dbo.Facturas', N'FchServHasta') IS NULL ALTER TABLE Facturas ADD FchServHasta DATE NULL;
IF COL_LENGTH(N'dbo.Facturas', N'FchVtoPago') IS NULL ALTER TABLE Facturas ADD FchVtoPago DATE NULL;
GO
