' Lets the user review and send an email confirming one payment, optionally with its receipt PDF
' attached. Recipient, subject and body are prefilled from CobranzaService.MailPropuesto. When the
' configuration makes the receipt mandatory, the attachment checkbox is disabled. Toggling the
' checkbox rebuilds the body only if the user has not edited it. Enviar hands the final text to
' CobranzaService.EnviarConfirmacion and closes the form with OK.
Partial Public Class FrmConfirmacionPago
    Inherits Form

    Private ReadOnly _cobroId As Integer
    ''' <summary>
    ''' Holds the last generated body, so CambioRecibo can tell whether the user has edited it.
    ''' </summary>
    Private _cuerpoPropuesto As String = ""
    Sub New(cobroId As Integer)
        _cobroId = cobroId
        Text = "Confirmación de pago"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(760, 440)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim cobro = CobrosRepo.Obtener(cobroId)
        Dim obligatorio = CobranzaService.ReciboObligatorio(Configuracion.Cargar())
        chkRecibo.Text = "Adjuntar el recibo Nº " & cobro.ReciboNumero.ToString("00000000") & " (PDF)" &
                         If(obligatorio, "  —  obligatorio al enviar por el Servidor PelbeNia", "")
        chkRecibo.Enabled = Not obligatorio

        Dim t = Ui.NuevaTabla()
        t.Padding = New Padding(16, 14, 16, 6)
        Ui.Fila(t, "Para", txtPara)
        Ui.Fila(t, "Asunto", txtAsunto)
        Ui.Fila(t, "Mensaje", txtCuerpo)
        Ui.Fila(t, "", chkRecibo)

        ' The result is indexed as 0 recipient, 1 subject and 2 body.
        Dim msg = CobranzaService.MailPropuesto(cobroId, True)
        txtPara.Text = msg(0) : txtAsunto.Text = msg(1) : txtCuerpo.Text = msg(2)
        _cuerpoPropuesto = msg(2)
        AddHandler chkRecibo.CheckedChanged, Sub() CambioRecibo()

        Dim btnEnviar = Ui.Boton("Enviar", AddressOf Enviar, 120)
        btnEnviar.BackColor = Ui.ColorAcento : btnEnviar.ForeColor = Color.White
        Dim btnNo = New Button With {.Text = "No enviar", .Width = 110, .Height = 32,
                                     .DialogResult = DialogResult.Cancel, .Margin = New Padding(4)}
        CancelButton = btnNo
        Controls.Add(t)
        Controls.Add(Ui.PanelBotones({btnNo, btnEnviar}))
    End Sub

    Private Sub CambioRecibo()
        ' If the user has typed anything into the body, toggling the attachment leaves their text
        ' alone. Otherwise the body is regenerated to match the new checkbox state.
        If txtCuerpo.Text = _cuerpoPropuesto Then
            _cuerpoPropuesto = CobranzaService.MailPropuesto(_cobroId, chkRecibo.Checked)(2)
            txtCuerpo.Text = _cuerpoPropuesto
        End If
    End Sub

    Private Sub Enviar()
        ' A blank or whitespace-only recipient is rejected before any sending starts.
        If txtPara.Text.Trim = "" Then Throw New Exception("Ingresá el email del cliente.")
        Me.Cursor = Cursors.WaitCursor
        Try
            CobranzaService.EnviarConfirmacion(_cobroId, txtPara.Text, txtAsunto.Text, txtCuerpo.Text, chkRecibo.Checked)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Ui.Info("Confirmación de pago enviada a " & txtPara.Text.Trim & ".")
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
