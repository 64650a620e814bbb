-- Versión 7: WhatsApp (número del cliente y fecha de envío de cada comprobante).
USE [FacturadorArca];
GO
IF COL_LENGTH(N'dbo.Clientes', N'Whatsapp') IS NULL ALTER TABLE Clientes ADD Whatsapp NVARCHAR(50) NULL;
GO
IF COL_LENGTH(N'dbo.Facturas', N'WhatsappEnviado') IS NULL ALTER TABLE Facturas ADD WhatsappEnviado DATETIME NULL;
GO
