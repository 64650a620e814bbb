Imports System.Diagnostics
Imports System.IO

''' <summary>Reglas de facturación que no necesitan servidor.</summary>
Public Class ReglasTests

    <Fact>
    Public Sub Cuit_DigitoVerificador()
        ' With the standard CUIT weights 5,4,3,2,7,6,5,4,3,2 the first ten digits of 20123456786
        ' sum to 148, 148 mod 11 is 5, and 11 − 5 gives the final 6, so this number must be
        ' accepted.
        Assert.True(Catalogos.CuitValido(20123456786))
        Assert.True(Catalogos.CuitValido(30712345671))
        ' Same first ten digits with last digit 5 instead of 6, so only the check digit makes it
        ' invalid.
        Assert.False(Catalogos.CuitValido(20123456785))
        ' Ten digits instead of eleven, so it is rejected on length even though it is a prefix of
        ' a valid CUIT.
        Assert.False(Catalogos.CuitValido(2012345678))
    End Sub

    <Fact>
    Public Sub TipoDeComprobante_SegunCondiciones()
        Assert.Equal(1, Catalogos.TipoFactura("RI", 1))
        Assert.Equal(1, Catalogos.TipoFactura("RI", 6))
        Assert.Equal(6, Catalogos.TipoFactura("RI", 5))
        Assert.Equal(11, Catalogos.TipoFactura("MONO", 1))
        Assert.Equal(11, Catalogos.TipoFactura("EXENTO", 5))
        Assert.Equal(3, Catalogos.TipoNotaCredito(1))
        Assert.Equal(8, Catalogos.TipoNotaCredito(6))
        Assert.Equal(13, Catalogos.TipoNotaCredito(11))
        ' Credit note types are the invoice type plus 2 (1→3, 6→8, 11→13); 3 is already a credit
        ' note type, so it has no mapping and must throw.
        Assert.Throws(Of ArgumentException)(Function() Catalogos.TipoNotaCredito(3))
    End Sub

    ''' <summary>
    ''' Subtotal is filled in here, rounded to two places away from zero, so the totals checked
    ''' below start from these subtotals.
    ''' </summary>
    Private Shared Function Item(cant As Decimal, precio As Decimal, alicuota As Decimal) As FacturaItem
        Return New FacturaItem With {.Descripcion = "Abono", .Cantidad = cant, .PrecioUnitario = precio, .AlicuotaIva = alicuota,
                                     .Subtotal = Math.Round(cant * precio, 2, MidpointRounding.AwayFromZero)}
    End Function

    <Fact>
    Public Sub Totales_IvaPorAlicuota_YLetraC()
        Dim f As New Factura With {.TipoCbte = 1}
        f.Items.Add(Item(1, 100.55D, 21))
        f.Items.Add(Item(2, 50, 10.5D))
        f.Items.Add(Item(1, 10, 21))
        f.CalcularTotales()
        Dim a = f.Alicuotas()
        Assert.Equal({21D, 10.5D}, a.Select(Function(x) x.Alicuota).ToArray())
        Assert.Equal(110.55D, a(0).Base)
        ' IVA is taken on the grouped 21% base: 110.55 × 0.21 = 23.2155, which rounds to 23.22.
        Assert.Equal(23.22D, a(0).Importe)
        Assert.Equal(10.5D, a(1).Importe)
        Assert.Equal(210.55D, f.Neto)
        Assert.Equal(33.72D, f.Iva)
        ' 210.55 net plus 23.22 and 10.50 of IVA gives 244.27.
        Assert.Equal(244.27D, f.Total)

        ' Recalculating as type 11 with the same items must clear the rates and the IVA, so totals
        ' depend on the voucher type.
        f.TipoCbte = 11
        f.CalcularTotales()
        Assert.Empty(f.Alicuotas())
        Assert.Equal(0D, f.Iva)
        Assert.Equal(f.Neto, f.Total)
    End Sub

    <Fact>
    Public Sub Periodos_MesCalendarioPautaYSiguiente()
        Dim c As New Cliente With {.Frecuencia = 3}
        ' Frequency 3 from 17 Feb covers three whole calendar months, 1 Feb to 30 Apr.
        Assert.Equal({#2026-02-01#, #2026-04-30#}, c.PeriodoAFacturar(#2026-02-17#))
        c.ProximoDesde = #2026-03-10# : c.ProximoHasta = #2026-04-09#
        ' Stored next dates take precedence over the date passed in.
        Assert.Equal({#2026-03-10#, #2026-04-09#}, c.PeriodoAFacturar(#2026-02-17#))
        ' El fin de mes se conserva: febrero pasa a marzo completo.
        Assert.Equal({#2026-03-01#, #2026-03-31#}, Cliente.SiguientePeriodo(#2026-02-01#, #2026-02-28#, 1))
        ' Mid-month periods move to the day after the old end and keep their day of month, 15 Apr
        ' to 14 May.
        Assert.Equal({#2026-04-15#, #2026-05-14#}, Cliente.SiguientePeriodo(#2026-03-15#, #2026-04-14#, 0))
    End Sub

    <Fact>
    Public Sub Whatsapp_NormalizaNumerosArgentinos()
        ' Leading 0 and the 15 are dropped and 549 is prefixed to the 362 area code.
        Assert.Equal("5493624123456", WhatsappService.NormalizarNumero("0362 15 4123456"))
        Assert.Equal("5491123456789", WhatsappService.NormalizarNumero("+54 9 11 2345-6789"))
        ' A non-Argentine code is kept as digits only, with no 9 added.
        Assert.Equal("34612345678", WhatsappService.NormalizarNumero("+34 612 345 678"))
        ' Too few digits yields an empty result rather than an exception.
        Assert.Equal("", WhatsappService.NormalizarNumero("12345"))
    End Sub

    <Fact>
    Public Sub Plantilla_ReemplazaEtiquetas()
        Dim cfg As New Configuracion()
        cfg.Establecer("RazonSocialEmisor", "Estudio Pérez")
        Dim f As New Factura With {.RazonSocial = "Ana Gómez", .TipoCbte = 11, .PtoVta = 3, .Numero = 42,
                                   .Total = 1234.5D, .Cae = "12345678901234", .Fecha = #2026-12-01#,
                                   .FchServDesde = #2026-12-01#, .FchServHasta = #2026-12-31#}
        ' Point of sale is padded to 5 digits and the number to 8, dates are dd/MM/yyyy, and the
        ' amount uses a dot for thousands and a comma for decimals.
        Assert.Equal("Ana Gómez: Factura C 00003-00000042 del 01/12/2026 al 31/12/2026 por $ 1.234,50, vence 01/12/2026, CAE 12345678901234. Estudio Pérez",
                     MailService.AplicarPlantilla("{cliente}: {comprobante} del {periodo} por {total}, vence {vencimiento}, CAE {cae}. {empresa}", f, cfg))
    End Sub

    <Fact>
    Public Sub Importe_EnLetras()
        Assert.Equal("Mil doscientos treinta y cuatro con 50/100", NumeroALetras.ImporteEnLetras(1234.5D))
        Assert.Equal("Cien con 00/100", NumeroALetras.ImporteEnLetras(100))
        ' Shows the shortened forms "Veintiún" before "mil" and "ciento" for 101, with cents
        ' always written as two digits.
        Assert.Equal("Veintiún mil ciento uno con 07/100", NumeroALetras.ImporteEnLetras(21101.07D))
        Assert.Equal("Un millón quinientos mil con 00/100", NumeroALetras.ImporteEnLetras(1500000))
        Assert.Equal("Treinta y un millones dieciséis con 99/100", NumeroALetras.ImporteEnLetras(31000016.99D))
        Assert.Equal("Cero con 10/100", NumeroALetras.ImporteEnLetras(0.1D))
    End Sub

    <Fact>
    Public Sub PdfFactura_SeDibujaConTextoLegible()
        FuentesPdf.Registrar()
        Dim cfg As New Configuracion()
        cfg.Establecer("RazonSocialEmisor", "Estudio Pérez")
        cfg.Establecer("CuitEmisor", "20123456786")
        cfg.Establecer("CondicionIvaEmisor", "RI")
        Dim f As New Factura With {.TipoCbte = 1, .PtoVta = 3, .Numero = 42, .RazonSocial = "Ana Gómez", .DocTipo = 80,
                                   .DocNro = 30712345671, .CondicionIvaReceptor = 1, .Cae = "76123456789012",
                                   .CaeVto = #2026-12-25#, .Fecha = #2026-12-15#, .Estado = "Aprobada"}
        f.Items.Add(Item(2, 1500, 21))
        f.CalcularTotales()
        Dim ruta = Path.Combine(Path.GetTempPath(), "pdf_" & Guid.NewGuid().ToString("N"), "factura.pdf")
        PdfFactura.Generar(f, cfg, ruta)
        Dim texto = ExtraerTexto(ruta)
        Assert.Contains("Ana Gómez", texto)
        Assert.Contains("00003", texto)
        Assert.Contains("76123456789012", texto)
        ' 2 × 1500 = 3000 plus 21% IVA of 630 gives the 3.630,00 total.
        Assert.Contains("3.630,00", texto)
    End Sub

    ''' <summary>Texto de un PDF con pdftotext (poppler-utils).</summary>
    Friend Shared Function ExtraerTexto(ruta As String) As String
        ' The "-" argument makes pdftotext write to standard output, and the quotes keep paths
        ' with spaces intact.
        Dim psi As New ProcessStartInfo("pdftotext", """" & ruta & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' Standard output is read to the end before WaitForExit, so the child cannot block on
            ' a full pipe while the test waits for it.
            Dim salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return salida
        End Using
    End Function
End Class
