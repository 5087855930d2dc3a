Imports Impression.Persistence

''' <summary>
''' The detokenizer as the packaging program's token view builds it, and the classification the
''' authoring program works out for a lesson.
''' </summary>
Public Class TokenTests
    Implements IDisposable

    Private ReadOnly project As New TestProject()

    Public Sub Dispose() Implements IDisposable.Dispose
        project.Dispose()
    End Sub

    <Fact>
    Public Sub Detokenizer_ForTheContentDatabaseItself_ResolvesCourseTokens()
        ' The token view passes a blank id when the content database itself is selected.
        Dim d As New Detokenizer("", project.Course(), project.Db)

        Assert.Equal("Test Course|" & Path.Combine(project.Folder, "media"), d.DetokenizeString("%COURSE_TITLE%|%MEDIA_PATH%"))
    End Sub

    <Fact>
    Public Sub Detokenizer_FromDatabaseLocation_ResolvesLessonTokens()
        Dim d As New Detokenizer(project.Lesson2ID, project.Course(), project.Folder, "", "Test Course")

        Assert.Equal("Lesson Two in " & project.Folder, d.DetokenizeString("%LESSON_TITLE% in %MDB_PATH%%METADATA_DESCRIPTION%"))
    End Sub

    <Theory>
    <InlineData("internal", "Public", "Internal")>
    <InlineData("Draft", "Review", "")>
    Public Sub CalculateClassification_OfALesson_ComesFromItsStoryboards(first As String, second As String, expected As String)
        ' Project levels win, highest first; differing values that are no level give none.
        Dim lesson As Lesson = project.Db.Lessons.GetLesson(project.Lesson1ID)
        lesson.Storyboards(0).Classification = first
        lesson.Storyboards(1).Classification = second

        Assert.Equal(expected, ClassificationCalculator.CalculateClassification(lesson, project.Db.Course.GetProjectProperties()))
    End Sub

End Class
