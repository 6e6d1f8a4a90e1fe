Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SCPI_Rat.frmRAT
        End Sub
    End Class
End Namespace
