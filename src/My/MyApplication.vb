Namespace My

    Partial Friend Class MyApplication

        'Le formulaire principal de l' application
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.AnalysePP.Form1
        End Sub

    End Class

End Namespace
