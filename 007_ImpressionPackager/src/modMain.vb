' Holds the packager's shared state: the open content database, the courses, the loaded profiles,
' one Packager with its log, and the popup level and cancel flag used while packaging. Progress
' events become message boxes according to that level, and a Yes answer cancels the packager. The
' rest are small helpers: Win32 messages for list view cursors and text box margins, filename
' sanitizing, counting and finding mapped lessons by type, and a directory test that never throws.
Imports cytaRio
Imports Impression.DB
Imports Impression.Persistence
Imports System.Runtime.InteropServices

Module modMain

  Public ContentDB As ContentDatabase = Nothing
  Public CurrentCourse As CourseDescription = Nothing
  Public PackagingProfiles As PackagingProfilesCollection = Nothing
  Public AssembledCourse As CourseDescription = Nothing

  ''' <summary>
  ''' Declared before LogObject because module fields initialize in order, and the log is built
  ''' around this packager.
  ''' </summary>
  Public PackagerObject As New Packager
  Public LogObject As New PackagerLog(PackagerObject)

  ''' <summary>
  ''' Levels run from most popups to fewest; the default level shows warnings as well.
  ''' </summary>
  Public ShowPopups As ShowPackagingPopupTypes = ShowPackagingPopupTypes.WarningsErrorsFatalErrors
  Public CancelPackaging As Boolean = False

  Public Enum ShowPackagingPopupTypes
    WarningsErrorsFatalErrors
    ErrorsFatalErrors
    FatalErrorsOnly
  End Enum

  ''' <summary>
  ''' Warnings pop up only at the most verbose level, and errors at any level except
  ''' FatalErrorsOnly. Both ask whether to cancel, with No as the default button, and Yes sets
  ''' CancelPackaging and cancels the packager. Fatal errors always show an OK-only box, with the
  ''' exception text appended when there is one.
  ''' </summary>
  Public Sub ShowPackagerPopup(ByVal e As PackageProgressEventArgs)

    With e

      Select Case .EventType

        Case PackageProgressEventTypes.Warning

          If ShowPopups = ShowPackagingPopupTypes.WarningsErrorsFatalErrors Then

            If MessageBox.Show(String.Format("{0}{1}{1}{2}", .Message, vbLf, "Cancel packaging?"), "Warning", _
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
              CancelPackaging = True
              PackagerObject.Cancel()
            End If

          End If

        Case PackageProgressEventTypes.Error

          If ShowPopups <> ShowPackagingPopupTypes.FatalErrorsOnly Then

            If MessageBox.Show(String.Format("{0}{1}{1}{2}", .Message, vbLf, "Cancel packaging?"), "Error", _
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
              CancelPackaging = True
              PackagerObject.Cancel()
            End If

          ElseIf Not (.Exception Is Nothing) Then

            ' With fatal errors only, an error still pops up when an exception is attached, and
            ' its text is added after the question.
            If MessageBox.Show(String.Format("{0}{1}{1}{2}{1}{1}{3}", .Message, vbLf, "Cancel packaging?", .Exception), "Error", _
              MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
              CancelPackaging = True
              PackagerObject.Cancel()
            End If

          End If

        Case PackageProgressEventTypes.FatalError

          If Not (.Exception Is Nothing) Then
            MessageBox.Show(String.Format("{0}{1}{1}{2}", .Message, vbLf, .Exception), "Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          Else
            MessageBox.Show(.Message, "Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          End If

      End Select

    End With

  End Sub

  ''' <summary>
  ''' Auto picks the ANSI or Unicode entry point for the platform; every argument is pointer-sized,
  ''' so one declaration serves both helpers below.
  ''' </summary>
  Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

  Private Const LVM_SETHOTCURSOR As Integer = &H103E

  ''' <summary>
  ''' Sets the list view's hot cursor, the one shown over items while hot tracking, to the standard
  ''' arrow.
  ''' </summary>
  Public Sub FixListviewCursor(ByVal lvw As ListView)
    SendMessage(lvw.Handle, LVM_SETHOTCURSOR, IntPtr.Zero, Cursors.Arrow.Handle)
  End Sub

  Private Const EM_SETMARGINS As Integer = 211
  Private Const EC_LEFTMARGIN As Integer = 1
  Private Const EC_RIGHTMARGIN As Integer = 2

  Public Sub SetMargins(ByVal txt As TextBox, ByVal leftMargin As Integer, ByVal rightMargin As Integer)
    ' The message packs the left margin into the low word and the right margin into the high word:
    ' left 4 and right 2 give 4 + (2 << 16) = 131076. The wParam of 3 sets both margins.
    Dim margin As Integer = leftMargin + (rightMargin << 16)
    SendMessage(txt.Handle, EM_SETMARGINS, New System.IntPtr(EC_LEFTMARGIN Or EC_RIGHTMARGIN), New System.IntPtr(margin))
  End Sub

  ''' <summary>
  ''' Replaces each of the nine characters \ / : * ? " &lt; &gt; | with the substitution text, so
  ''' with the default "a:b?.xml" becomes "a_b_.xml"; all other characters stay as they are.
  ''' </summary>
  Public Function SafeFilename(ByVal filename As String, Optional ByVal substitutionChar As String = "_") As String

    Return _
      Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace( _
        filename, "\", substitutionChar), "/", substitutionChar), ":", substitutionChar), "*", substitutionChar), "?", substitutionChar), _
        """", substitutionChar), "<", substitutionChar), ">", substitutionChar), "|", substitutionChar)

  End Function

  Public Function GetMappedCountByType(ByVal course As CourseDescription, ByVal lessonType As LessonTypes) As Integer

    ' Counts lessons of the given type in the order the course map yields them, or returns 0 when
    ' the course has no map or no lesson descriptions.
    If course.Map Is Nothing OrElse course.LessonDescriptions Is Nothing Then

      Return 0

    Else

      Dim l As Integer = 0
      For Each ld As LessonDescription In course.Map.ToCollection(course.LessonDescriptions)
        If ld.LessonType = lessonType Then l += 1
      Next
      Return l

    End If

  End Function

  Public Function GetFirstMappedLessonID(ByVal course As CourseDescription, ByVal lessonType As LessonTypes) As String

    ' Returns the ID of the first mapped lesson of the given type in map order, or an empty string
    ' when there is none or when the map or descriptions are missing.
    If course.Map Is Nothing OrElse course.LessonDescriptions Is Nothing Then

      Return ""

    Else

      For Each ld As LessonDescription In course.Map.ToCollection(course.LessonDescriptions)
        If ld.LessonType = lessonType Then
          Return ld.LessonID
        End If
      Next
      Return ""

    End If

  End Function

  'Implementation is a workaround to .NET 1.0 PathExists() bug
  Public Function PathnameExists(ByVal pathname As String) As Boolean
    ' Any exception during the check, such as one from a malformed path, gives False; the test is
    ' for directories, so a path naming a file also gives False.
    Try
      Return My.Computer.FileSystem.DirectoryExists(pathname)
    Catch ex As Exception
      Return False
    End Try
  End Function

End Module
