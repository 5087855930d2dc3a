Public NotInheritable Class frmSplash
  Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' Replaces the designer's placeholder text with the full assembly version.
    Version.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
    Copyright.Text = My.Application.Info.Copyright
  End Sub
End Class
