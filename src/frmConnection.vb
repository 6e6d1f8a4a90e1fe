''' <summary>
''' Fills nudRefreshRate from the module's RATRate each time the connection dialog loads.
''' </summary>
Public Class frmConnection
    Private Sub frmConnection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        nudRefreshRate.Value = modCYRIREX.RATRate
    End Sub
End Class
