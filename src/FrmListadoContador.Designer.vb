Partial Class FrmListadoContador
    Inherits Form

#Region "Controles"

    Private ReadOnly dtpDesde As DateTimePicker
    Private ReadOnly dtpHasta As DateTimePicker
    Private ReadOnly cbEmisor As ComboBox
    Private ReadOnly chkNc As CheckBox
    Private ReadOnly grilla As DataGridView
    Private ReadOnly lblTotales As Label

#End Region

End Class
