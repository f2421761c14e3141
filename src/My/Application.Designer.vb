Namespace My

  Partial Friend Class MyApplication

    Protected Overrides Sub OnCreateMainForm()
      Me.MainForm = Global.Zugferd.frmZugferd
    End Sub

  End Class

End Namespace
