Imports Impression.Persistence

''' <summary>
''' Works out the classification of a course or a lesson from the classifications of its parts, by
''' the project's classification levels (see Detokenizer.GetCalculatedClassification).
''' </summary>
Public Class ClassificationCalculator

    Public Shared Function CalculateClassification(descriptions As LessonDescriptionCollection, projectProperties As PersistedPropertiesCollection) As String
        Return Detokenizer.GetCalculatedClassification(descriptions, projectProperties)
    End Function

    ''' <summary>
    ''' A lesson's classification comes from those of its storyboards, by the same rule.
    ''' </summary>
    Public Shared Function CalculateClassification(lesson As Lesson, projectProperties As PersistedPropertiesCollection) As String
        Dim descriptions As New LessonDescriptionCollection
        For Each sb As Storyboard In lesson.Storyboards
            descriptions.Add(New LessonDescription(sb.SBID, sb.Title, sb.Identifier, LessonTypes.Normal, sb.Classification))
        Next
        Return CalculateClassification(descriptions, projectProperties)
    End Function

End Class
