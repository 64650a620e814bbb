-- Versión 4: deja las descripciones de las condiciones de IVA con el texto correcto (Unicode, como en el catálogo del programa).
USE [FacturadorArca];
GO
UPDATE CondicionesIva SET Descripcion = N'IVA Responsable Inscripto' WHERE Id = 1;
UPDATE CondicionesIva SET Descripcion = N'IVA Sujeto Exento' WHERE Id = 4;
UPDATE CondicionesIva SET Descripcion = N'Consumidor Final' WHERE Id = 5;
UPDATE CondicionesIva SET Descripcion = N'Responsable Monotributo' WHERE Id = 6;
UPDATE CondicionesIva SET Descripcion = N'Sujeto No Categorizado' WHERE Id = 7;
UPDATE CondicionesIva SET Descripcion = N'Proveedor del Exterior' WHERE Id = 8;
UPDATE CondicionesIva SET Descripcion = N'Cliente del Exterior' WHERE Id = 9;
UPDATE CondicionesIva SET Descripcion = N'IVA Liberado - Ley 19.640' WHERE Id = 10;
UPDATE CondicionesIva SET Descripcion = N'Monotributista Social' WHERE Id = 13;
UPDATE CondicionesIva SET Descripcion = N'IVA No Alcanzado' WHERE Id = 15;
UPDATE CondicionesIva SET Descripcion = N'Monotributo Trabajador Independiente Promovido' WHERE Id = 16;
GO
