Partial Class FrmPrincipal

    Private ReadOnly lblEstado As New Label
    Private btnLicencia As Button
    Private grilla As TableLayoutPanel

End Class
