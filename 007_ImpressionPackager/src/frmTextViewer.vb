' Shows a block of text and keeps a status label reporting the caret's line, column and character
' offset. Setting DisplayText and any click or key in the box both refresh that label.
Imports System.Text

Public Class frmTextViewer

  Public Property DisplayText() As String
    Get
      Return txtMain.Text
    End Get
    Set(ByVal value As String)
      ' add the text
      txtMain.Text = value

      ' display caret info
      displayIBeamPosition()
    End Set
  End Property

  Private Sub frmTextViewer_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    txtMain.DeselectAll()
  End Sub

  Private Sub frmTextViewer_Load(sender As Object, e As EventArgs) Handles Me.Load
    With txtMain
      .Location = New Point(0, 2)
      .Width = ClientRectangle.Width
      ' Subtracting the top offset and sb's height makes the box end above sb, and the anchors
      ' keep that fit on resize.
      .Height = ClientRectangle.Height - .Top - sb.Height
      .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
    End With
    SetMargins(txtMain, 3, 4)
  End Sub

  ''' <summary>
  ''' KeyUp is needed because the caret has not moved yet when KeyDown fires.
  ''' </summary>
  Private Sub txtMain_CommonHandler(sender As Object, e As EventArgs) Handles _
    txtMain.Click, txtMain.KeyDown, txtMain.KeyUp

    ' display the info for this character position ...
    displayIBeamPosition()
  End Sub

  Private Sub displayIBeamPosition()
    ' create a new stringbuilder ...
    Dim sb As New StringBuilder

    ' add the line and such ...
    sb.Append("Ln: " & txtMain.GetLineFromCharIndex(txtMain.GetFirstCharIndexOfCurrentLine) & ", ")
    ' Column is the caret's offset from its line's first character, so caret 15 on a line starting
    ' at 10 gives Col 5.
    sb.Append("Col: " & (txtMain.SelectionStart - txtMain.GetFirstCharIndexOfCurrentLine) & ", ")
    sb.Append("Char: " & txtMain.SelectionStart)

    ' display it ...
    sbarInfo.Text = sb.ToString
  End Sub

  Private Sub txtMain_TextChanged(sender As Object, e As EventArgs) Handles txtMain.TextChanged

  End Sub
End Class
