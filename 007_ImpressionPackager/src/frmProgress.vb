''' <summary>
''' Shows the progress of the shared packager in a window: a list of lessons, a status line, a zip
''' progress bar and links to the logs. On load the form takes the packager from modMain into its
''' WithEvents field, which hooks up its event handlers, and then builds the display. The progress
''' handlers call DoEvents so the user can click the Close button while packaging runs. That button
''' sets CancelPackaging, and the handlers check this flag and call Cancel on the packager. Each row
''' is keyed by lesson ID. Its icon, status and results text all come from LogObject. A non-empty
''' results cell, or the log link, opens frmTextViewer owned by this form.
''' </summary>
Public Class frmProgress

    Protected WithEvents packagerObject As cytaRio.Packager

    Private Sub frmProgress_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The shared viewer is closed only when this form owns it, meaning it was shown here with
        ' Show(Me); a viewer owned by another form stays open.
        If frmTextViewer.Owner Is Me Then
            frmTextViewer.Close()
        End If
    End Sub

    Private Sub frmProgress_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'severs any live wire event hooks from another form
        Me.packagerObject = Nothing
    End Sub

    Private Sub frmProgress_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This must come before InitializeDisplay, which reads Active on the field and would fail
        ' if the field were still Nothing.
        Me.packagerObject = modMain.PackagerObject
        FixListviewCursor(Me.lvw)
        InitializeDisplay()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' While packaging is active the button only cancels and never closes the form. A Yes sets
        ' CancelPackaging, which the progress handlers act on at their next event. Clicking again
        ' after that does nothing.
        If Me.packagerObject.Active Then
            If Not CancelPackaging Then
                Select Case MessageBox.Show("Packaging is still in progress.  Do you want to cancel packaging?", "Cancel packaging", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    Case DialogResult.Yes
                        CancelPackaging = True
                End Select
            End If
        Else
            Me.Close()
        End If
    End Sub

    Private Sub lnkUnifiedLog_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUnifiedLog.LinkClicked
        With frmTextViewer
            .DisplayText = LogObject.GetLog()
            .Text = "Packaging Log (complete)"
            ' The viewer is shown only when there is text. If it is already visible, its text and
            ' title are replaced in place.
            If Not String.IsNullOrEmpty(.DisplayText) AndAlso Not .Visible Then
                .Show(Me)
            End If
        End With
    End Sub

    Private Sub lvw_MouseMove(sender As Object, e As MouseEventArgs) Handles lvw.MouseMove
        ' The hand cursor appears over exactly the cells that MouseUp reacts to: a results cell
        ' that has text.
        If String.IsNullOrEmpty(Me.GetHitTestLogItemLessonID(e.Location)) Then
            lvw.Cursor = Cursors.Default
        Else
            lvw.Cursor = Cursors.Hand
        End If

    End Sub

    Private Sub lvw_MouseUp(sender As Object, e As MouseEventArgs) Handles lvw.MouseUp
        Dim lessonID As String = Me.GetHitTestLogItemLessonID(e.Location)
        If Not (String.IsNullOrEmpty(lessonID)) Then
            With frmTextViewer
                .DisplayText = LogObject.GetLogOf(lessonID)
                .Text = Me.GetHitTestLogItemTitle(e.Location) & " - Packaging Log"
                If Not String.IsNullOrEmpty(.DisplayText) AndAlso Not .Visible Then
                    .Show(Me)
                End If
            End With
        End If
    End Sub

    Private Sub lvw_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvw.SelectedIndexChanged
        ' The selection is cleared at once, so rows never stay highlighted; the list serves only
        ' as a display with clickable results cells.
        lvw.SelectedItems.Clear()
    End Sub

    Private Sub packagerObject_PackageBegin(sender As Object, e As EventArgs) Handles packagerObject.PackageBegin
        ' The log is cleared before the rebuild, so at the start of a run every row shows state 0
        ' and an empty status.
        LogObject.Clear()
        Me.InitializeDisplay()
        Me.btnClose.Text = "Cancel"
        Me.lblStatus.Text = "Packaging..."
    End Sub

    Private Sub packagerObject_PackageEnd(sender As Object, e As EventArgs) Handles packagerObject.PackageEnd
        Me.btnClose.Text = "Close"
        Me.lblZipProgress.Visible = False
        Me.pbZipProgress.Visible = False
    End Sub

    Private Sub packagerObject_PackagerProgress(sender As Object, e As cytaRio.PackageProgressEventArgs) Handles packagerObject.PackagerProgress
        ' Kept, as closing the window during DoEvents sets the field to Nothing.
        Dim packager As cytaRio.Packager = Me.packagerObject
        ' DoEvents lets queued clicks run here, so a cancel chosen during packaging is passed to
        ' the packager at this event.
        Application.DoEvents()
        If CancelPackaging Then
            packager.Cancel()
        End If
        Me.lblStatus.Text = e.Message
        Me.lnkUnifiedLog.Visible = True

        ' Only rows that already exist are updated, so lessons filtered out in
        ' AddLessonListViewItem are ignored. Each property is written only when its value differs.
        If e.LessonID <> "" Then
            If Me.lvw.Items.ContainsKey(e.LessonID) Then
                With Me.lvw.Items(e.LessonID)
                    Dim stateIndex As Integer = GetStateImageIndex(.Name)
                    Dim statusText As String = GetStatusText(.Name)
                    Dim resultsText As String = GetResultsText(.Name)
                    If .StateImageIndex <> stateIndex Then .StateImageIndex = stateIndex
                    If .SubItems("status").Text <> statusText Then .SubItems("status").Text = statusText
                    If .SubItems("results").Text <> resultsText Then .SubItems("results").Text = resultsText
                End With
            End If
        End If
        ShowPackagerPopup(e)
        ' This second pump and check catches a cancel chosen while the row and popup were being
        ' updated.
        Application.DoEvents()
        If CancelPackaging Then
            packager.Cancel()
        End If
    End Sub

    Private Sub packagerObject_PackagerZipProgress(sender As Object, e As cytaRio.PackageZipProgressEventArgs) Handles packagerObject.PackagerZipProgress
        ' Kept, as closing the window during DoEvents sets the field to Nothing.
        Dim packager As cytaRio.Packager = Me.packagerObject
        Application.DoEvents()
        If CancelPackaging Then
            packager.Cancel()
        End If

        ' ZipBegin resets the bar to 0 and shows it, and cancel or end hides it. Other events move
        ' the bar to PercentCompleteEntries, but a value of 0 leaves the bar where it was.
        Select Case e.EventType
            Case cytaRio.EventTypes.ZipBegin
                Me.lblZipProgress.Visible = True
                Me.pbZipProgress.Value = 0
                Me.pbZipProgress.Visible = True
            Case cytaRio.EventTypes.ZipCancel, cytaRio.EventTypes.ZipEnd
                Me.lblZipProgress.Visible = False
                Me.pbZipProgress.Visible = False
            Case Else
                If e.PercentCompleteEntries > 0 Then Me.pbZipProgress.Value = e.PercentCompleteEntries
        End Select

        Application.DoEvents()
        If CancelPackaging Then
            ' Unlike the earlier check, this also sets Cancel on the zip event arguments as well
            ' as cancelling the packager.
            e.Cancel = True
            packager.Cancel()
        End If
    End Sub

    Protected Sub InitializeDisplay()
        Me.lvw.Items.Clear()
        ' While packaging runs, rows follow course map order, from FirstLessonID through
        ' NextLinearOf until the ID comes back empty. When idle, rows come from the logged lesson
        ' IDs, so only lessons with log entries appear.
        If Me.packagerObject.Active Then
            Dim lessonID As String = AssembledCourse.Map.FirstLessonID
            While Not String.IsNullOrEmpty(lessonID)
                AddLessonListViewItem(lvw, lessonID)
                lessonID = AssembledCourse.Map.NextLinearOf(lessonID)
            End While
        Else
            For Each lessonID As String In LogObject.EnumerateLogLessonIDs()
                AddLessonListViewItem(lvw, lessonID)
            Next
        End If

        Me.lblStatus.Text = LogObject.GetLastMessage
        Me.lblZipProgress.Visible = False
        Me.pbZipProgress.Visible = False
        Me.pbZipProgress.Value = 0
        ' The link is shown only when the log holds text other than whitespace.
        Me.lnkUnifiedLog.Visible = Not String.IsNullOrWhiteSpace(LogObject.GetLog())

        If Me.packagerObject.Active Then
            Me.btnClose.Text = "Cancel"
        Else
            Me.btnClose.Text = "Close"
        End If
    End Sub

    Private Sub AddLessonListViewItem(lvw As ListView, lessonID As String)
        Try
            ' Only Impression3 lessons get a row. If an ID is missing from LessonDescriptions, the
            ' lookup throws, the Catch takes it, and no row is added.
            If AssembledCourse.LessonDescriptions.Item(lessonID).LessonType <> Impression.Persistence.LessonTypes.Impression3_Lesson Then Exit Sub

            Dim lvi As New ListViewItem
            lvi.Name = lessonID
            lvi.Text = AssembledCourse.LessonDescriptions.Item(lessonID).Title
            ' Without this, the results cell would take the item's style and lose its HotTrack
            ' colour and underlined font.
            lvi.UseItemStyleForSubItems = False
            lvi.StateImageIndex = GetStateImageIndex(lessonID)
            With lvi.SubItems
                ' The progress handler and the hit test find subitems by the names "status" and
                ' "results".
                .Add(GetStatusText(lessonID)).Name = "status"
                .Add(GetResultsText(lessonID),
                System.Drawing.SystemColors.HotTrack,
                System.Drawing.SystemColors.Window,
                New System.Drawing.Font("Segoe UI", 9, FontStyle.Underline)).Name = "results"
            End With
            lvw.Items.Add(lvi)

        Catch ex As Exception
            'just don't add the item if dictionaries are inconsistent
        End Try
    End Sub

    Private Function GetStateImageIndex(lessonID As String) As Integer
        Try
            ' The checks run in order of precedence: errors 4, warnings 3, ended 2, begun 1,
            ' otherwise 0. For example, a lesson that ended with 2 warnings and no errors gets 3.
            ' Any exception gives 0.
            If LogObject.GetTotalErrorsOf(lessonID) > 0 Then
                Return 4
            ElseIf LogObject.GetTotalWarningsOf(lessonID) > 0 Then
                Return 3
            ElseIf LogObject.HasEndEvent(lessonID) Then
                Return 2
            ElseIf LogObject.HasBeginEvent(lessonID) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function GetStatusText(lessonID As String) As String
        Try
            ' The order matches GetStateImageIndex, so the text and the icon agree. A lesson that
            ' has begun but not ended reads "packaging", and an exception gives "unknown".
            If LogObject.GetTotalErrorsOf(lessonID) > 0 Then
                Return "errors"
            ElseIf LogObject.GetTotalWarningsOf(lessonID) > 0 Then
                Return "warnings"
            ElseIf LogObject.HasEndEvent(lessonID) Then
                Return "success"
            ElseIf LogObject.HasBeginEvent(lessonID) Then
                Return "packaging"
            Else
                Return ""
            End If
        Catch ex As Exception
            Return "unknown"
        End Try
    End Function

    Private Function GetResultsText(lessonID As String) As String
        Try
            ' A lesson shows "package report" only when it has log text, and that text is also
            ' what makes the cell clickable.
            If LogObject.GetLogOf(lessonID).Length > 0 Then
                Return "package report"
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetHitTestLogItemLessonID(location As Point) As String
        Dim lvhti As ListViewHitTestInfo = lvw.HitTest(location)
        ' The row's Name, which is the lesson ID, is returned only over a results cell that has
        ' text. An empty string means no hit to callers.
        If Not (lvhti.Item Is Nothing) AndAlso Not (lvhti.SubItem Is Nothing) Then
            With lvhti.SubItem
                If .Name = "results" AndAlso Not String.IsNullOrEmpty(.Text) Then
                    Return lvhti.Item.Name
                End If
            End With
        End If
        Return ""
    End Function

    Private Function GetHitTestLogItemTitle(location As Point) As String
        Dim lvhti As ListViewHitTestInfo = lvw.HitTest(location)
        ' The title is the row's first-column text, whichever column the point falls in.
        If Not (lvhti.Item Is Nothing) Then
            Return lvhti.Item.Text
        Else
            Return ""
        End If
    End Function

End Class
