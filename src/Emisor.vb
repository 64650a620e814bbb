Imports System.Data

''' <summary>Un CUIT del kit. Cada uno trae su condición IVA, logo, certificado y punto de venta
''' propios.</summary>
Public Class Emisor
    Public Property Id As Integer
    Public Property Cuit As Long
    Public Property RazonSocial As String = ""        ' razón social fiscal
    Public Property Domicilio As String = ""
    ' Datos fiscales del comprobante. Default monotributo (caso más común en este kit); los
    ' registros migrados / restaurados pueden venir en blanco y se completan luego.
    Public Property CondicionIva As String = "MONO"   ' MONO / RI / EX
    Public Property IngresosBrutos As String = ""
    Public Property InicioActividades As String = ""
    ' Logo para los PDFs y certificado propio del CUIT.
    Public Property LogoPath As String = ""
    Public Property CertificadoPath As String = ""
    Public Property CertificadoPassword As String = ""
    Public Property PuntoVenta As Integer = 1          ' PV propio: numeración independiente por CUIT
    Public Property Principal As Boolean
    Public Property Activo As Boolean = True

    ''' <summary>Texto para mostrar en los combos: razón social y CUIT.</summary>
    Public ReadOnly Property Descripcion As String
        Get
            Return RazonSocial & " (" & Catalogos.FormatearCuit(Cuit) & ")"
        End Get
    End Property
End Class

''' <summary>Nombre de fantasía de un CUIT. Si no se elige ninguno, se usa la razón social.
''' Cada uno puede llevar su logo y su email de respuesta.</summary>
Public Class NombreFantasia
    Public Property Id As Integer
    Public Property EmisorId As Integer
    Public Property Nombre As String = ""
    Public Property LogoPath As String = ""         ' alternativo al logo del Emisor
    Public Property EmailRespuesta As String = ""
    Public Property Activo As Boolean = True
End Class

''' <summary>ABM de la capa multi-CUIT/multi-fantasía. Cada CUIT fija su condición IVA, con
''' logo/certificado propios. Se cumplen tres invariantes:
'''   1) Dos CUIT activos nunca son los mismos en dos filas distintas.
'''   2) Siempre hay exactamente un Emisor Principal (el que se autoselecciona al abrir la carga).
'''   3) El plan licencia solo permite dar de alta un CUIT en la cantidad contratada.</summary>
Public Module EmisoresRepo

    Private Function Mapear(r As DataRow) As Emisor
        ' La clave del certificado se guarda cifrada; aceptamos plain para
        ' restaurar bases de versiones pasadas donde no estaba cifrada.
        Dim clave = Db.Texto(r("CertificadoPassword"))
        ' Only values that start with "enc:" are decrypted; Substring(4) drops exactly that
        ' prefix. Anything else is taken as plain text, and an empty value stays empty.
        If clave.StartsWith("enc:") Then clave = Configuracion.Descifrar(clave.Substring(4))
        Return New Emisor With {
            .Id = CInt(r("Id")),
            .Cuit = CLng(r("Cuit")),
            .RazonSocial = Db.Texto(r("RazonSocial")),
            .Domicilio = Db.Texto(r("Domicilio")),
            .CondicionIva = Db.Texto(r("CondicionIva")).ToUpperInvariant,
            .IngresosBrutos = Db.Texto(r("IngresosBrutos")),
            .InicioActividades = Db.Texto(r("InicioActividades")),
            .LogoPath = Db.Texto(r("LogoPath")),
            .CertificadoPath = Db.Texto(r("CertificadoPath")),
            .CertificadoPassword = clave,
            .PuntoVenta = CInt(r("PuntoVenta")),
            .Principal = CBool(r("Principal")),
            .Activo = CBool(r("Activo"))}
    End Function

    ''' <summary>True si existe la tabla Emisores; False en instalaciones sin la migración
    ''' multi-CUIT ejecutada.</summary>
    Public Function Disponible() As Boolean
        Try
            ' Any exception, including a failed connection, also reports False. Callers then
            ' behave as if there were no emisores.
            Return CInt(Db.Escalar("SELECT CASE WHEN OBJECT_ID('dbo.Emisores') IS NULL THEN 0 ELSE 1 END")) = 1
        Catch
            Return False
        End Try
    End Function

    Public Function Listar(Optional soloActivos As Boolean = True) As List(Of Emisor)
        If Not Disponible() Then Return New List(Of Emisor)
        ' Principal DESC puts the principal first, so combos built from this list start with it.
        Return Db.Consultar("SELECT * FROM Emisores" &
            If(soloActivos, " WHERE Activo = 1", "") &
            " ORDER BY Principal DESC, RazonSocial").Rows.Cast(Of DataRow).Select(AddressOf Mapear).ToList
    End Function

    Public Function Obtener(id As Integer) As Emisor
        If id <= 0 OrElse Not Disponible() Then Return Nothing
        Dim dt = Db.Consultar("SELECT * FROM Emisores WHERE Id = @id", Db.P("@id", id))
        Return If(dt.Rows.Count = 0, Nothing, Mapear(dt.Rows(0)))
    End Function

    Public Function PorCuit(cuit As Long) As Emisor
        If Not Disponible() Then Return Nothing
        ' Inactive rows are included. An active row with the CUIT wins over inactive ones; among
        ' equals, the lowest Id wins.
        Dim dt = Db.Consultar("SELECT TOP 1 * FROM Emisores WHERE Cuit = @c ORDER BY Activo DESC, Id",
            Db.P("@c", cuit))
        Return If(dt.Rows.Count = 0, Nothing, Mapear(dt.Rows(0)))
    End Function

    ''' <summary>El CUIT que se autoselecciona al cargar un comprobante: el Principal si está activo,
    ''' si no, el primer activo (alta, en Id). Null si no hay ninguno (todos dados de baja).</summary>
    Public Function Principal() As Emisor
        If Not Disponible() Then Return Nothing
        ' With no row flagged Principal, this falls back to the active row with the lowest Id.
        Dim dt = Db.Consultar("SELECT TOP 1 * FROM Emisores WHERE Activo = 1 ORDER BY Principal DESC, Id")
        Return If(dt.Rows.Count = 0, Nothing, Mapear(dt.Rows(0)))
    End Function

    Public Function CantidadActivos() As Integer
        If Not Disponible() Then Return 0
        ' Counts distinct CUITs rather than rows, the same measure used for the license quota in
        ' Guardar.
        Return CInt(Db.Escalar("SELECT COUNT(DISTINCT Cuit) FROM Emisores WHERE Activo = 1"))
    End Function

    ''' <summary>Inserta o actualiza un Emisor. Valida el CUIT, verifica que no exista otro con el
    ''' mismo (entre activos) y chequea el cupo de la licencia. Si no queda ninguno Principal, el
    ''' recién guardado queda como tal; siempre hay exactamente un Principal entre los activos.</summary>
    Public Function Guardar(e As Emisor) As Integer
        If Not Catalogos.CuitValido(e.Cuit) Then Throw New Exception("El CUIT del emisor no es válido.")
        If String.IsNullOrWhiteSpace(e.RazonSocial) Then Throw New Exception("Falta la razón social del emisor.")
        Dim otro = PorCuit(e.Cuit)
        ' A match on an inactive row does not block the save, so a CUIT that was given a Baja can
        ' be registered again.
        If otro IsNot Nothing AndAlso otro.Id <> e.Id AndAlso otro.Activo Then
            Throw New Exception("Ya hay un emisor con ese CUIT.")
        End If
        ' Sólo se controla la cuota cuando el alta agrega un CUIT al cupo (suma al conteo).
        If e.Activo Then
            ' A new row (Id 0) has nothing stored to compare against.
            Dim previo = If(e.Id = 0, Nothing, Obtener(e.Id))
            ' The quota is checked only when this save adds a CUIT to the active set: a new row, a
            ' reactivation, or a CUIT change. Editing other fields of an already active row skips
            ' it.
            If previo Is Nothing OrElse Not previo.Activo OrElse previo.Cuit <> e.Cuit Then
                ' Distinct active CUITs on the other rows, plus this one. With 3 on other rows and
                ' a new CUIT, 4 is passed to the license check.
                Licencia.VerificarCantidadCuits(Listar().Where(Function(x) x.Id <> e.Id).Select(Function(x) x.Cuit).Distinct.Count + 1)
            End If
        End If
        ' An empty password is stored without the prefix, so Mapear reads it back as empty.
        Dim clave = If(String.IsNullOrEmpty(e.CertificadoPassword), "", "enc:" & Configuracion.Cifrar(e.CertificadoPassword))
        ' Si no queda ningún Principal (primera fila, o estaba dado de baja) el recién guardado lo es.
        If CInt(Db.Escalar("SELECT COUNT(*) FROM Emisores WHERE Principal = 1 AND Activo = 1 AND Id <> @id", Db.P("@id", e.Id))) = 0 Then e.Principal = True
        Dim pms = {Db.P("@Id", e.Id), Db.P("@Cuit", e.Cuit), Db.P("@Razon", e.RazonSocial.Trim()),
            Db.P("@Dom", e.Domicilio), Db.P("@Cond", e.CondicionIva), Db.P("@IIBB", e.IngresosBrutos),
            Db.P("@Ini", e.InicioActividades), Db.P("@Logo", e.LogoPath), Db.P("@Cert", e.CertificadoPath),
            Db.P("@Clave", clave), Db.P("@Pv", e.PuntoVenta),
            Db.P("@Princ", e.Principal), Db.P("@Act", e.Activo)}
        If e.Id = 0 Then
            e.Id = CInt(Db.Escalar("INSERT INTO Emisores (Cuit, RazonSocial, Domicilio, CondicionIva, IngresosBrutos, InicioActividades, LogoPath,
                       CertificadoPath, CertificadoPassword, PuntoVenta, Principal, Activo)
 OUTPUT INSERTED.Id
 VALUES (@Cuit, @Razon, @Dom, @Cond, @IIBB, @Ini, @Logo, @Cert, @Clave, @Pv, @Princ, @Act)", pms))
        Else
            Db.Ejecutar("UPDATE Emisores SET Cuit=@Cuit, RazonSocial=@Razon, Domicilio=@Dom, CondicionIva=@Cond, IngresosBrutos=@IIBB,
        InicioActividades=@Ini, LogoPath=@Logo, CertificadoPath=@Cert, CertificadoPassword=@Clave, PuntoVenta=@Pv,
        Principal=@Princ, Activo=@Act
  WHERE Id=@Id", pms)
        End If
        ' Garantizar un único principal: el actual se queda y los demás se desmarcan.
        If e.Principal Then Db.Ejecutar("UPDATE Emisores SET Principal = 0 WHERE Id <> @id", Db.P("@id", e.Id))
        Return e.Id
    End Function

    ''' <summary>Desactiva un Emisor. No lo borra (queda el histórico de los comprobantes), pero no
    ''' permite dar de baja si quedan clientes que se facturan desde él. Si era el Principal, se
    ''' promueve al primer activo (alta, en Id) para que nunca quede sin Principal.</summary>
    Public Sub Baja(id As Integer)
        ' Checked before anything changes, so a refused Baja leaves the row untouched.
        If CInt(Db.Escalar("SELECT COUNT(*) FROM Clientes WHERE EmisorId = @id AND Activo = 1", Db.P("@id", id))) > 0 Then
            Throw New Exception("Hay clientes que se facturan desde este CUIT. Pasalos a otro emisor antes de darlo de baja.")
        End If
        ' Clearing Principal here lets the next statement see that no principal is left.
        Db.Ejecutar("UPDATE Emisores SET Activo = 0, Principal = 0 WHERE Id = @id", Db.P("@id", id))
        ' Promotes the active row with the lowest Id. If no active row remains, nothing is updated
        ' and no row is principal.
        Db.Ejecutar("IF NOT EXISTS (SELECT 1 FROM Emisores WHERE Principal = 1 AND Activo = 1)
                     UPDATE Emisores SET Principal = 1 WHERE Id = (SELECT TOP 1 Id FROM Emisores WHERE Activo = 1 ORDER BY Id)")
    End Sub

    Public Function Opciones(Optional conTodos As Boolean = False) As List(Of Opcion)
        Dim l As New List(Of Opcion)
        ' Id 0 stands for "all CUITs" and never clashes with a stored Id.
        If conTodos Then l.Add(New Opcion(0, "Todos los CUIT"))
        For Each e In Listar(True)
            l.Add(New Opcion(e.Id, e.Descripcion))
        Next
        Return l
    End Function


    Private Function MapearF(r As DataRow) As NombreFantasia
        Return New NombreFantasia With {
            .Id = CInt(r("Id")), .EmisorId = CInt(r("EmisorId")), .Nombre = Db.Texto(r("Nombre")),
            .LogoPath = Db.Texto(r("LogoPath")), .EmailRespuesta = Db.Texto(r("EmailRespuesta")),
            .Activo = CBool(r("Activo"))}
    End Function

    Public Function Fantasias(emisorId As Integer, Optional soloActivos As Boolean = True) As List(Of NombreFantasia)
        If Not Disponible() Then Return New List(Of NombreFantasia)
        Return Db.Consultar("SELECT * FROM NombresFantasia WHERE EmisorId = @e" &
            If(soloActivos, " AND Activo = 1", "") & " ORDER BY Nombre",
            Db.P("@e", emisorId)).Rows.Cast(Of DataRow).Select(AddressOf MapearF).ToList
    End Function

    Public Function ObtenerFantasia(id As Integer) As NombreFantasia
        If id <= 0 OrElse Not Disponible() Then Return Nothing
        Dim dt = Db.Consultar("SELECT * FROM NombresFantasia WHERE Id = @id", Db.P("@id", id))
        Return If(dt.Rows.Count = 0, Nothing, MapearF(dt.Rows(0)))
    End Function

    Public Function GuardarFantasia(n As NombreFantasia) As Integer
        If String.IsNullOrWhiteSpace(n.Nombre) Then Throw New Exception("Ingresá el nombre de fantasía.")
        ' An empty email is accepted. Otherwise the only check is that it contains "@".
        If n.EmailRespuesta <> "" AndAlso Not n.EmailRespuesta.Contains("@") Then Throw New Exception("El email de respuesta no es válido.")
        Dim pms = {Db.P("@Id", n.Id), Db.P("@E", n.EmisorId), Db.P("@N", n.Nombre.Trim()),
            Db.P("@L", n.LogoPath), Db.P("@M", n.EmailRespuesta.Trim()), Db.P("@A", n.Activo)}
        If n.Id = 0 Then
            n.Id = CInt(Db.Escalar("INSERT INTO NombresFantasia (EmisorId, Nombre, LogoPath, EmailRespuesta, Activo) OUTPUT INSERTED.Id VALUES (@E, @N, @L, @M, @A)", pms))
        Else
            ' EmisorId is not updated, so a fantasy name always stays with the emisor it was
            ' created under.
            Db.Ejecutar("UPDATE NombresFantasia SET Nombre=@N, LogoPath=@L, EmailRespuesta=@M, Activo=@A WHERE Id=@Id", pms)
        End If
        Return n.Id
    End Function

    Public Function OpcionesFantasia(emisorId As Integer) As List(Of Opcion)
        ' Option 0 means no fantasy name is used and the razón social is shown instead.
        Dim l As New List(Of Opcion) From {New Opcion(0, "(sin nombre de fantasía: razón social)")}
        For Each n In Fantasias(emisorId)
            l.Add(New Opcion(n.Id, n.Nombre))
        Next
        Return l
    End Function

End Module
