''' <summary>
''' Builds a fixed-size About dialog entirely in code. A logo is docked left, and a label shows the
''' name, a description and Ui.Version. A link label has its clickable area set to only its second
''' line, and clicking it calls FrmPrincipal.AbrirSitio. A button panel holds Cerrar, which is both
''' the accept and cancel button, so Enter or Esc closes the dialog with DialogResult.OK. Windows
''' Forms docks the controls added last first, so the label sits above the link and both sit to the
''' right of the logo.
''' </summary>
Public Class FrmAcercaDe
    Inherits Form

    Public Sub New()
        Text = "Acerca de PelbeNia"
        Font = Ui.FuenteBase
        Icon = Ui.IconoApp
        ClientSize = New Size(620, 300)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        ' --- Logo ---
        Dim pic As New PictureBox With {.Image = Ui.LogoApp(), .SizeMode = PictureBoxSizeMode.Zoom, .Dock = DockStyle.Left, .Width = 270, .Padding = New Padding(20)}

        ' --- Identificación ---
        Dim lblApp As New Label With {.Dock = DockStyle.Top, .Height = 120, .TextAlign = ContentAlignment.BottomLeft, .Padding = New Padding(10, 0, 10, 6),
            .Text = "PelbeNia" & vbCrLf & "Software para facturación electrónica" & vbCrLf & "Versión " & Ui.Version}
        lblApp.Font = New Font("Segoe UI", 10.5)

        Dim lnk As New LinkLabel With {.Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.TopLeft, .Padding = New Padding(10, 6, 10, 0),
            .LinkColor = Ui.ColorAcento, .ActiveLinkColor = Ui.ColorAcento}
        Const prefijo As String = "powered by Estudio Ejemplo" & vbCrLf
        lnk.Text = prefijo & "www.soporte-ejemplo.example"
        lnk.LinkArea = New LinkArea(prefijo.Length, "www.soporte-ejemplo.example".Length)
        AddHandler lnk.LinkClicked, Sub() FrmPrincipal.AbrirSitio()

        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 110, .Height = 32, .DialogResult = DialogResult.OK}
        Dim botones As FlowLayoutPanel = Ui.PanelBotones(btnCerrar)
        AcceptButton = btnCerrar
        CancelButton = btnCerrar

        Controls.Add(lnk)
        Controls.Add(lblApp)
        Controls.Add(pic)
        Controls.Add(botones)
    End Sub
End Class
