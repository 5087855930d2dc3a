''' <summary>
''' Text box that selects all its text on Ctrl+A and swallows that keystroke, passing every other
''' key to the base handler.
''' </summary>
Public Class TextBoxEx
  Inherits TextBox

  Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

    If e.Control AndAlso e.KeyCode = Keys.A Then
      Me.SelectAll()
      e.SuppressKeyPress = True
      e.Handled = True
    Else
      MyBase.OnKeyDown(e)
    End If

  End Sub

End Class
