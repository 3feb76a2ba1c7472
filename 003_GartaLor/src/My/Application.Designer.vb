Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GartaLor.FrmWSDLCfg
        End Sub

    End Class

End Namespace
