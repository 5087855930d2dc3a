' Lets the user restructure a course map held in cme and rename the course. Each selection change
' in cme re-evaluates which of the four move buttons are enabled, and each button asks cme to
' perform that move. Lesson descriptions are supplied to cme on request from the current course,
' and title edits are pushed back into the map.
Imports Impression.Editors.MapEditors
Imports cytaRio

Public Class frmModifyMap
    Private Sub frmModifyMap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    Private Sub cme_DescriptionRequest(sender As Object, e As LessonDescriptionRequestEventArgs) Handles cme.DescriptionRequest
        'Supply the lesson description to the course map
        If CurrentCourse IsNot Nothing Then
            ' When no course is loaded, the description is left as the event arguments supplied
            ' it.
            e.Description = CurrentCourse.LessonDescriptions(e.LessonID)
        End If
    End Sub

    Private Sub cme_SelectionChanged(sender As Object, e As EventArgs) Handles cme.SelectionChanged
        'Update the state of the movement buttons
        btnMoveUp.Enabled = cme.CanMoveItem(MoveTypes.Up)
        btnMoveDown.Enabled = cme.CanMoveItem(MoveTypes.Down)
        btnIndent.Enabled = cme.CanMoveItem(MoveTypes.Indent)
        btnOutdent.Enabled = cme.CanMoveItem(MoveTypes.Outdent)
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        ' Buttons are enabled only from cme_SelectionChanged, so this click is reachable only if
        ' CanMoveItem reported the move as possible at the last selection change.
        cme.MoveItem(MoveTypes.Up)
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        cme.MoveItem(MoveTypes.Down)
    End Sub

    Private Sub btnIndent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndent.Click
        cme.MoveItem(MoveTypes.Indent)
    End Sub

    Private Sub btnOutdent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOutdent.Click
        cme.MoveItem(MoveTypes.Outdent)
    End Sub

    Private Sub txtCourseTitle_TextChanged(sender As Object, e As EventArgs) Handles txtCourseTitle.TextChanged
        'Reflect title change in course map editor
        Dim m = cme.GetMap
        m.Name = txtCourseTitle.Text
        ' The map is reloaded after renaming so cme shows the new name, and this happens on every
        ' keystroke in the title box.
        cme.LoadMap(m)
    End Sub
End Class
