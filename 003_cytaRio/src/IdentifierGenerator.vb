' Builds identifier strings for one lesson by filling a token template taken from the project's
' properties. Every constructor leads into the five-argument one, which resolves the template
' once, records whether it holds autonumber tokens, and captures the lesson's ID, title and
' identifier. NextIdentifier then copies the template and substitutes autonumber, lesson, GUID and
' sbid tokens. It draws an autonumber from the content database only when the template needs one.
' Fields are set only during construction, so one generator can serve many NextIdentifier calls
' for the same lesson.
Imports System.Text
Imports Impression.Persistence
Imports Impression.DB

Public Class IdentifierGenerator
    Protected _lessonID As String = String.Empty
    Protected _contentDB As ContentDatabase = Nothing
    ''' <summary>
    ''' The template is cached at construction. It is empty when there are no project properties or
    ''' identifier support is off, and later property edits do not reach an existing generator.
    ''' </summary>
    Protected identifierKey As String
    ''' <summary>
    ''' Cached result of HasAutonumberTokens for identifierKey, so NextIdentifier calls
    ''' GetNextAutonumber only for templates that use an autonumber.
    ''' </summary>
    Protected keyUsesAutonumber As Boolean
    Protected lessonTitle As String
    Protected lessonIdentifier As String
    ''' <summary>
    ''' Looks the lesson up by ID through GetDescription and uses the course's project properties.
    ''' contentDB must not be Nothing, because it is dereferenced before any field is set.
    ''' </summary>
    Public Sub New(lessonID As String, contentDB As ContentDatabase)
        Me.New(contentDB.Lessons.GetDescription(lessonID, False), contentDB, contentDB.Course.GetProjectProperties)
    End Sub
    Public Sub New(lesson As Lesson, contentDB As ContentDatabase)
        Me.New(lesson.ToLessonDescription, contentDB, contentDB.Course.GetProjectProperties)
    End Sub
    Public Sub New(lesson As LessonDescription, contentDB As ContentDatabase)
        Me.New(lesson, contentDB, contentDB.Course.GetProjectProperties)
    End Sub
    ''' <summary>
    ''' Creates an IdentifierGenerator using the specified database and project properties
    ''' </summary>
    ''' <param name="lessonID"></param>
    ''' <param name="contentDB"></param>
    ''' <param name="projectProperties"></param>
    Public Sub New(lessonID As String, contentDB As ContentDatabase, projectProperties As PersistedPropertiesCollection)
        Me.New(contentDB.Lessons.GetDescription(lessonID, False), contentDB, projectProperties)
    End Sub
    Public Sub New(lesson As Lesson, contentDB As ContentDatabase, projectProperties As PersistedPropertiesCollection)
        Me.New(lesson.ToLessonDescription, contentDB, projectProperties)
    End Sub
    Public Sub New(lesson As LessonDescription, contentDB As ContentDatabase, projectProperties As PersistedPropertiesCollection)
        Me.New(lesson.LessonID, lesson.Title, lesson.Identifier, contentDB, projectProperties)
    End Sub
    ''' <summary>
    ''' Target of every other constructor. A Nothing projectProperties is accepted and yields an
    ''' empty template.
    ''' </summary>
    Public Sub New(lessonID As String, lessonTitle As String, lessonIdentifier As String, contentDB As ContentDatabase, projectProperties As PersistedPropertiesCollection)
        _lessonID = lessonID
        _contentDB = contentDB
        Me.identifierKey = GetIdentifierKey(projectProperties)
        Me.keyUsesAutonumber = HasAutonumberTokens(Me.identifierKey)
        Me.lessonTitle = lessonTitle
        Me.lessonIdentifier = lessonIdentifier
    End Sub

    Public ReadOnly Property LessonID As String
        Get
            Return _lessonID
        End Get
    End Property
    Public ReadOnly Property ContentDB As ContentDatabase
        Get
            Return _contentDB
        End Get
    End Property
    Public Function NextIdentifier(sbid As String) As String
        ' Example key: AUTO-%PROJECT_CODE%-%AUTONUMBER_2%-%SBID%-%NEW_GUID%-%LESSON_TITLE%-%LESSON_IDENTIFIER%
        Dim nextID As String = Me.identifierKey
        ' The autonumber is fetched at most once per call, so every autonumber token in one
        ' identifier gets the same value.
        If Me.keyUsesAutonumber Then
            ' If GetNextAutonumber throws, this -1 is substituted instead: %AUTONUMBER% becomes -1
            ' and %AUTONUMBER_3% becomes 0-1.
            Dim n As Integer = -1
            Try
                n = ContentDB.GetNextAutonumber
            Catch ex As Exception
                ' Not handling this, just don't want to pass it on.
            End Try
            nextID = ReplaceAutonumberTokens(nextID, n)
        End If
        ' Lesson tokens are filled after the autonumbers and before the sbid. The GUID is created
        ' once per call, so every %NEW_GUID% in one identifier shares the same hyphenated D-format
        ' value.
        nextID = Replace(nextID, "%LESSON_TITLE%", Me.lessonTitle, True)
        nextID = Replace(nextID, "%LESSON_IDENTIFIER%", Me.lessonIdentifier, True)
        nextID = Replace(nextID, "%LESSON_ID%", Me.LessonID, True)
        nextID = Replace(nextID, "%NEW_GUID%", System.Guid.NewGuid().ToString("D"), True)
        nextID = Replace(nextID, "%SBID%", sbid, True)
        Return nextID
    End Function
    ''' <summary>
    ''' Reads AutogenIdentifierKey from the general group only when its SupportsIdentifier flag is
    ''' True. When the group is absent, a newly constructed collection stands in and the reads fall
    ''' back to their given defaults.
    ''' </summary>
    Protected Function GetIdentifierKey(projectProps As PersistedPropertiesCollection) As String
        If projectProps Is Nothing Then Return String.Empty
        Dim course As PersistedPropertiesCollection = projectProps.GetPPC("general", New PersistedPropertiesCollection("properties"))
        If course.GetBoolean("SupportsIdentifier", False) Then
            Return course.GetString("AutogenIdentifierKey", "")
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Recognizes %AUTONUMBER% and the width forms %AUTONUMBER_1% through %AUTONUMBER_9%. A form
    ''' like %AUTONUMBER_10% does not match, because the character after the digit must be %.
    ''' </summary>
    Protected Function HasAutonumberTokens(source As String) As Boolean
        If Contains(source, "%AUTONUMBER%", True) Then Return True
        For i As Integer = 1 To 9
            If Contains(source, "%AUTONUMBER_" & i.ToString & "%", True) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' The bare token gets the plain number and each width form gets a zero-padded one. For
    ''' example, 42 becomes 42 for %AUTONUMBER%, 042 for %AUTONUMBER_3% and 42 for %AUTONUMBER_1%.
    ''' </summary>
    Protected Function ReplaceAutonumberTokens(source As String, autonumber As Integer) As String
        source = Replace(source, "%AUTONUMBER%", autonumber.ToString, True)
        For i As Integer = 1 To 9
            source = Replace(source, "%AUTONUMBER_" & i.ToString & "%", GetFormattedAutonumber(autonumber, i), True)
        Next
        Return source
    End Function
    ''' <summary>
    ''' PadLeft only widens, so a number longer than digits is kept whole: 1234 with digits 2 stays
    ''' 1234.
    ''' </summary>
    Protected Function GetFormattedAutonumber(number As Integer, digits As Integer) As String
        Return number.ToString.PadLeft(digits, "0"c)
    End Function
End Class
