-- SendMailX schema (SQL Server); also run by stubs/SqlServer on a new test database.
CREATE TABLE Albaran_EnvioMail (IDRegistro INT PRIMARY KEY, Documento INT, Mailto NVARCHAR(255), F_Solicitud DATETIME, EnviarMail INT, EnVentas INT, MailEnviado DATETIME NULL, MailError DATETIME NULL)
GO
CREATE TABLE Albaran_Venta (Albaran_Venta INT PRIMARY KEY, DocGenerador INT NULL)
GO
CREATE TABLE Albaran_Venta_Lineas (Albaran_Venta INT, Articulo NVARCHAR(50), Descripcion NVARCHAR(255), Cantidad FLOAT)
GO
CREATE TABLE Pedido_Venta_Lineas (Pedido_Venta INT, Articulo NVARCHAR(50), Descripcion NVARCHAR(255), Cantidad FLOAT, CantidadServida FLOAT DEFAULT 0)
GO
CREATE TABLE MailPromocion (IDLinea INT PRIMARY KEY, MailPromocion NVARCHAR(4000), F_Desde DATETIME NULL, F_Fin DATETIME NULL)
GO
CREATE PROCEDURE GetLineasEnvioMailPedido @Documento INT AS
SELECT Articulo, Descripcion, Cantidad FROM Albaran_Venta_Lineas WHERE Albaran_Venta = @Documento
GO
CREATE PROCEDURE GetLineasEnvioMailPedidoPendiente @Documento INT AS
SELECT Articulo, Descripcion, Cantidad, CantidadServida, Cantidad - CantidadServida AS Pendiente FROM Pedido_Venta_Lineas WHERE Pedido_Venta = @Documento AND Cantidad > CantidadServida
GO
CREATE PROCEDURE SetEnvioMailVentaProcesado @Documento INT AS
UPDATE Albaran_EnvioMail SET MailEnviado = CURRENT_TIMESTAMP WHERE Documento = @Documento AND MailEnviado IS NULL
GO
-- A failed send leaves MailEnviado null: EnviarMail = 0 keeps it out of the program's query.
CREATE PROCEDURE SetEnvioMailVentaProcesadoError @Documento INT AS
UPDATE Albaran_EnvioMail SET EnviarMail = 0, MailError = CURRENT_TIMESTAMP WHERE Documento = @Documento AND MailEnviado IS NULL
GO
