Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ANDownloader.ANDownloader
        End Sub

    End Class

End Namespace
