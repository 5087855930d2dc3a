' Shows the tokens and their detokenized values for up to three versions of a course: the complete
' current course, the checked subset from the course map editor, and a modified map.
' InitializeDisplay must be called first. It stores the content database, builds the course
' descriptions through AssembleCourses and fills the view combobox. Choosing a view calls
' GetDetokenizer to pick the matching course and refills the list view. Each Detokenizer is built
' around the item that was selected in the editor when the form was initialized.
Option Explicit On
Option Strict On
Imports Impression.Editors.MapEditors
Imports Impression.Persistence

Public Class frmTokens

    ''' <summary>
    ''' These are set by InitializeDisplay and AssembleCourses and are read later whenever the view
    ''' changes. A course stays Nothing when its view does not apply.
    ''' </summary>
    Protected CurrentContentDB As Impression.DB.ContentDatabase = Nothing
    Protected AssembledCurrentCourse As CourseDescription = Nothing
    Protected AssembledCheckedCourse As CourseDescription =  Nothing
    Protected AssembledModifiedCourse As CourseDescription =  Nothing
    Protected SelectedSBID As String = String.Empty


    ''' <summary>
    ''' These texts are shown in the combobox and are also the keys that GetDetokenizer matches on,
    ''' so they must stay identical in both places.
    ''' </summary>
    Protected Const USE_CURRENT_COURSE As String = "Use complete course"
    Protected Const USE_CHECKED_COURSE As String = "Use selected course"
    Protected Const USE_MODIFIED_COURSE As String = "Use modified course"

    ''' <summary>
    ''' This suppresses cboViews_SelectedIndexChanged while the combobox items are being rebuilt.
    ''' </summary>
    Protected ignoreViewChange As Boolean = False

    Public Sub InitializeDisplay(selectedProfile As PackagingProfile, cme As CourseMapEditor, modifiedMap As CourseMap, modifiedCourseTitle As String, modifiedCourseIdentifier As String)
        ' Set up the course descriptions that are needed.

        CurrentContentDB = ContentDB
        AssembleCourses(selectedProfile, cme, modifiedMap, modifiedCourseTitle, modifiedCourseIdentifier)

        ' Set the text at the top of the form
        Dim ld As LessonDescription
        ' With no item selected, the header describes the whole course. Otherwise the item is
        ' looked up by its id among the lesson descriptions.
        If String.IsNullOrWhiteSpace(cme.SelectedItem) Then
            lblSelectedItem.Text = CurrentCourse.Title
            lblSelectedItemType.Text = "Content Database"
        Else
            ld = CurrentCourse.LessonDescriptions(cme.SelectedItem)
            If ld Is Nothing Then
                lblSelectedItem.Text = "[not found]"
                lblSelectedItemType.Text = "[cannot determine type]"
            Else
                If String.IsNullOrWhiteSpace(ld.Identifier) Then
                    lblSelectedItem.Text = ld.Title
                Else
                    lblSelectedItem.Text = String.Format("{0} ({1})", ld.Title, ld.Identifier)
                End If
                Select Case ld.LessonType
                    Case LessonTypes.Blank
                        lblSelectedItemType.Text = "Content database"
                    Case LessonTypes.Group
                        lblSelectedItemType.Text = "Group"
                    Case LessonTypes.Lesson
                        lblSelectedItemType.Text = "Lesson"
                    Case LessonTypes.Null
                        lblSelectedItemType.Text = "[invalid type]"
                    Case Else
                        lblSelectedItemType.Text = "[unknown item type]"
                End Select
            End If
        End If

        ' Populate the view combobox
        With cboViews.Items
            ' Clearing and adding items can raise selection changes. The flag keeps the handler
            ' from building detokenizers for a half-filled list.
            ignoreViewChange = True
            .Clear()
            If AssembledCurrentCourse IsNot Nothing Then .Add(USE_CURRENT_COURSE)
            If AssembledCheckedCourse IsNot Nothing Then .Add(USE_CHECKED_COURSE)
            If AssembledModifiedCourse IsNot Nothing Then .Add(USE_MODIFIED_COURSE)
            ignoreViewChange = False
            ' Clear leaves no item selected, so setting index 0 is a real change. It fires the
            ' handler once to fill the list view with the first available view.
            If .Count > 0 Then
                cboViews.SelectedIndex = 0
            End If
        End With
    End Sub

    Private Sub cboViews_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboViews.SelectedIndexChanged
        If ignoreViewChange Then Return
        ' Nothing is selected while the combobox is empty, so there is nothing to display.
        If cboViews.SelectedItem Is Nothing Then Return

        Dim d As cytaRio.Detokenizer = GetDetokenizer(cboViews.SelectedItem.ToString)
        Dim lvi As ListViewItem

        lvw.Items.Clear()
        ' Each token name is listed next to its value for the chosen course and selected item.
        For Each token As String In d.Tokens.PropertyNames
            lvi = New ListViewItem
            lvi.Text = token
            lvi.SubItems.Add(d.DetokenizeString(token))
            lvw.Items.Add(lvi)
        Next

        ' The first token is selected and the list view gets focus, but only when at least one
        ' token exists.
        If lvw.Items.Count > 0 Then
            lvw.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            lvw.Items(0).Selected = True
            lvw.Select()
        End If

    End Sub

    ''' <summary>
    ''' The three courses are reset first, so a view that no longer applies from an earlier call
    ''' does not stay in the combobox.
    ''' </summary>
    Protected Sub AssembleCourses(selectedProfile As PackagingProfile, cme As CourseMapEditor, modifiedMap As CourseMap, modifiedCourseTitle As String, modifiedCourseIdentifier As String)
        ' Set up the three sets of course descriptions here.
        AssembledCurrentCourse = Nothing
        AssembledCheckedCourse = Nothing
        AssembledModifiedCourse = Nothing

        Dim selectedItemId As String = cme.SelectedItem
        Dim checkedMap As CourseMap
        SelectedSBID = selectedItemId

        ' Assemble the current course, just in case we need it.
        With CurrentCourse
            ' The current course is built every time. It is also the fallback view in
            ' GetDetokenizer.
            AssembledCurrentCourse = cytaRio.Packager.CreatePackagerCourseDescription(.Title, .Identifier, .Map, .LessonDescriptions, .ProjectProperties, Nothing, selectedProfile.PPC, Nothing, Nothing, Nothing)
        End With

        ' Assemble the checked course, if the selected SBID is not set, or
        ' if the selected SBID is in the course.
        checkedMap = cme.GetCheckedMap(False)
        ' If selected item "X" is missing from the checked map, this course stays Nothing. The
        ' "Use selected course" option is then left out of the combobox.
        If String.IsNullOrWhiteSpace(selectedItemId) OrElse checkedMap.Contains(selectedItemId) Then
            With CurrentCourse
                AssembledCheckedCourse = cytaRio.Packager.CreatePackagerCourseDescription(.Title, .Identifier, checkedMap, .LessonDescriptions, .ProjectProperties, Nothing, selectedProfile.PPC, Nothing, Nothing, Nothing)
            End With
        End If

        ' Assemble the modified course, if the map (and thus course) is not nothing, and either
        ' if the selected SBID is not set, or if the slelected SBID is in the course.
        If modifiedMap IsNot Nothing Then
            If String.IsNullOrWhiteSpace(selectedItemId) OrElse modifiedMap.Contains(selectedItemId) Then
                ' The modified course uses the given title, identifier and map, but the lesson
                ' descriptions and project properties of the current course.
                AssembledModifiedCourse = cytaRio.Packager.CreatePackagerCourseDescription(modifiedCourseTitle, modifiedCourseIdentifier, modifiedMap, CurrentCourse.LessonDescriptions, CurrentCourse.ProjectProperties, Nothing, selectedProfile.PPC, Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    Protected Function GetDetokenizer(viewDescription As String) As cytaRio.Detokenizer
        Select Case viewDescription
            Case USE_CURRENT_COURSE
                Return New cytaRio.Detokenizer(SelectedSBID, AssembledCurrentCourse, CurrentContentDB)
            Case USE_CHECKED_COURSE
                Return New cytaRio.Detokenizer(SelectedSBID, AssembledCheckedCourse, CurrentContentDB)
            Case USE_MODIFIED_COURSE
                Return New cytaRio.Detokenizer(SelectedSBID, AssembledModifiedCourse, CurrentContentDB)
            ' An unrecognized description falls back to the complete current course through one
            ' recursive call.
            Case Else
                Return GetDetokenizer(USE_CURRENT_COURSE)
        End Select
    End Function


End Class
