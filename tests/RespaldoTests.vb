' Tests de la copia de seguridad (Respaldo): exportar, importar y los respaldos automáticos, a través del
' código del programa contra stubs/SqlServer en localhost,11433 (la conexión de tests/App.config).
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Importar reemplaza la base que usan todos: por eso esta clase va en la colección "Base de datos", cuyas
''' clases corren de a una. Cada test deja la base con los datos que tenía (más los suyos) y borra sólo los
''' archivos de respaldo que creó él.
''' </summary>
<Collection("Base de datos")>
Public Class RespaldoTests
    Implements IDisposable

    Private ReadOnly _carpeta As String = Path.Combine(Path.GetTempPath(), "respaldo_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _automaticos As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_carpeta) Then Directory.Delete(_carpeta, True)
        For Each a In _automaticos : File.Delete(a) : Next
    End Sub

    Private Shared Function NuevoCliente() As Cliente
        Dim c As New Cliente With {.RazonSocial = "Respaldo " & Guid.NewGuid().ToString("N").Substring(0, 8), .TipoDoc = 96,
                                   .NroDoc = New Random().Next(10000000, 99999999), .CondicionIva = 5}
        ClientesRepo.Guardar(c)
        Return c
    End Function

    <Fact>
    Public Sub ExportarEImportar_VuelveAlArchivoYLaCopiaAutomaticaGuardaLoDeAntes()
        Dim cli = NuevoCliente(), original = cli.RazonSocial
        Dim archivo = Path.Combine(_carpeta, "pendrive", Respaldo.NombreSugerido())
        Respaldo.Exportar(archivo)
        cli.RazonSocial = original & " cambiado"
        ClientesRepo.Guardar(cli)

        Dim automatico = Respaldo.Importar(archivo)
        _automaticos.Add(automatico)
        Assert.Equal(original, ClientesRepo.Obtener(cli.Id).RazonSocial)

        ' La copia que hizo antes de restaurar tiene el cambio; importarla deja la base como antes del test.
        ' (Se importa una copia: la automática de este segundo Importar puede tener su mismo nombre.)
        Assert.Equal(Respaldo.CarpetaAutomaticos, Path.GetDirectoryName(automatico))
        Dim copia = Path.Combine(_carpeta, "automatico.bak")
        File.Copy(automatico, copia)
        _automaticos.Add(Respaldo.Importar(copia))
        Assert.Equal(original & " cambiado", ClientesRepo.Obtener(cli.Id).RazonSocial)
    End Sub

    <Fact>
    Public Sub Errores_CarpetaQueElServidorNoPuedeEscribirYArchivoQueNoEsRespaldo()
        ' El servidor no puede abrir la ruta (es una carpeta): SQL Server da 3201 y 3013.
        Dim carpetaComoArchivo = Path.Combine(_carpeta, "copia.bak")
        Directory.CreateDirectory(carpetaComoArchivo)
        Dim ex = Assert.Throws(Of Exception)(Sub() Respaldo.Exportar(carpetaComoArchivo))
        Assert.StartsWith("SQL Server no pudo escribir en esa carpeta.", ex.Message)
        Assert.Equal({3201, 3013}, DirectCast(ex.InnerException, SqlException).Errors.Cast(Of SqlError).Select(Function(e) e.Number).ToArray())

        ' Un archivo de texto no se importa, no deja copia automática y los datos quedan como estaban.
        Dim cli = NuevoCliente()
        Dim texto = Path.Combine(_carpeta, "notas.bak")
        File.WriteAllText(texto, "esto no es una copia de seguridad")
        Directory.CreateDirectory(Respaldo.CarpetaAutomaticos)
        Dim antes = Directory.GetFiles(Respaldo.CarpetaAutomaticos)
        ex = Assert.Throws(Of Exception)(Sub() Respaldo.Importar(texto))
        Assert.StartsWith("El archivo no es una copia de seguridad válida de PelbeNia.", ex.Message)
        Assert.Equal(antes, Directory.GetFiles(Respaldo.CarpetaAutomaticos))
        Assert.Equal(cli.RazonSocial, ClientesRepo.Obtener(cli.Id).RazonSocial)
    End Sub

    <Fact>
    Public Sub Automatico_UnaCopiaPorDiaYQuedanLasUltimasDiez()
        ' Los respaldos automáticos que ya había se apartan con otro nombre y vuelven al final; los de este
        ' test son 11 viejos propios (de 1 a 11 días atrás) y la copia de hoy.
        Dim carpeta = Respaldo.CarpetaAutomaticos
        Directory.CreateDirectory(carpeta)
        Dim marca = Guid.NewGuid().ToString("N")
        Dim apartados = Directory.GetFiles(carpeta, "PelbeNia_auto_*.bak").ToDictionary(
            Function(f) f, Function(f) Path.Combine(carpeta, "apartado_" & marca & "_" & Path.GetFileName(f)))
        Dim hoy = Path.Combine(carpeta, "PelbeNia_auto_" & DateTime.Now.ToString("yyyyMMdd") & ".bak")
        Dim viejos = Enumerable.Range(1, 11).Select(Function(d) Path.Combine(carpeta, $"PelbeNia_auto_test_{marca}_{d:00}.bak")).ToList()
        Try
            For Each a In apartados : File.Move(a.Key, a.Value) : Next
            For d = 1 To 11
                File.WriteAllText(viejos(d - 1), "respaldo viejo")
                File.SetLastWriteTime(viejos(d - 1), DateTime.Today.AddDays(-d))
            Next

            Respaldo.AutomaticoSiCorresponde()
            Dim esperados = {hoy}.Concat(viejos.Take(9)).OrderBy(Function(f) f).ToArray()
            Assert.Equal(esperados, Directory.GetFiles(carpeta, "PelbeNia_auto_*.bak").OrderBy(Function(f) f).ToArray())
            Dim escrito = File.GetLastWriteTime(hoy)
            Assert.Equal(DateTime.Today, escrito.Date)

            ' El mismo día no hace otra.
            Respaldo.AutomaticoSiCorresponde()
            Assert.Equal(esperados, Directory.GetFiles(carpeta, "PelbeNia_auto_*.bak").OrderBy(Function(f) f).ToArray())
            Assert.Equal(escrito, File.GetLastWriteTime(hoy))
        Finally
            If Not apartados.ContainsKey(hoy) OrElse File.Exists(apartados(hoy)) Then File.Delete(hoy)
            For Each v In viejos : File.Delete(v) : Next
            For Each a In apartados.Where(Function(x) File.Exists(x.Value)) : File.Move(a.Value, a.Key) : Next
        End Try
    End Sub
End Class
