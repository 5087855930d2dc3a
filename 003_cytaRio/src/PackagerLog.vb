' Collects packaging progress events from a Packager into text logs. There is one running log for
' the whole run, one for events that carry no lesson ID, and one per lesson ID, kept in the order
' each lesson was first seen. Each event is formatted with a prefix and suffix chosen by its event
' type, appended to both its own entry and the unified log, and counted as a warning, error, begin
' or end. Assigning Packager clears every entry before subscribing, so the logs cover only the
' current packager. Asking about an unknown lesson returns empty data without adding that lesson.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Text

Public Class PackagerLog

    Protected logs As OrderedDictionary = Nothing
    Protected courseLog As LogEntry = Nothing
    Protected unifiedLog As LogEntry = Nothing

    ''' <summary>
    ''' Contains strings to display before an Exception for the specified PackageProgressEventType.
    ''' </summary>
    Protected _prefixes() As String
    ''' <summary>
    ''' Indexed by the event type's numeric value, so Warning (5) reads slot 5; a value outside the
    ''' array throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Prefixes(ByVal prefixType As PackageProgressEventTypes) As String
        Get
            Return _prefixes(prefixType)
        End Get
        Set(value As String)
            _prefixes(prefixType) = value
        End Set
    End Property

    Protected _suffixes() As String
    Public Property Suffixes(ByVal suffixType As PackageProgressEventTypes) As String
        Get
            Return _suffixes(suffixType)
        End Get
        Set(value As String)
            _suffixes(suffixType) = value
        End Set
    End Property

    ''' <summary>
    ''' Passes Nothing so the Packager setter still runs Clear and creates the dictionaries every
    ''' other member relies on.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal packager As Packager)
        ' GetNames counts the alias Fatal too, giving nine names; ReDim takes that as the upper
        ' bound, so there are ten slots for the values 0 through 7.
        Dim eventTypeCount As Integer = [Enum].GetNames(GetType(PackageProgressEventTypes)).Length
        ReDim _prefixes(eventTypeCount)
        _prefixes(PackageProgressEventTypes.Unknown) = ""
        _prefixes(PackageProgressEventTypes.Begin) = ""
        _prefixes(PackageProgressEventTypes.BeginStage) = ""
        _prefixes(PackageProgressEventTypes.End) = ""
        _prefixes(PackageProgressEventTypes.Information) = ""
        _prefixes(PackageProgressEventTypes.Warning) = "WARNING: "
        _prefixes(PackageProgressEventTypes.Error) = "ERROR: "
        _prefixes(PackageProgressEventTypes.FatalError) = "FATAL ERROR: "

        ReDim _suffixes(eventTypeCount)
        _suffixes(PackageProgressEventTypes.Unknown) = ""
        _suffixes(PackageProgressEventTypes.Begin) = ""
        _suffixes(PackageProgressEventTypes.BeginStage) = ""
        _suffixes(PackageProgressEventTypes.End) = ""
        _suffixes(PackageProgressEventTypes.Information) = ""
        _suffixes(PackageProgressEventTypes.Warning) = ""
        _suffixes(PackageProgressEventTypes.Error) = ""
        _suffixes(PackageProgressEventTypes.FatalError) = ""

        ' Going through the property rather than the field is what calls Clear; without it logs,
        ' courseLog and unifiedLog would stay Nothing.
        Me.Packager = packager
    End Sub

    Public Property Packager() As Packager
        Get
            Return packagerObject
        End Get
        Set
            ' Setting the WithEvents field to Nothing first unhooks the old packager's handler, so
            ' its events stop arriving before the logs are reset.
            packagerObject = Nothing
            Me.Clear()
            packagerObject = value
        End Set
    End Property
    ''' <summary>
    ''' WithEvents: every assignment rewires packagerObject_PackagerProgress to the newly assigned
    ''' packager.
    ''' </summary>
    Protected WithEvents packagerObject As Packager = Nothing

    Protected Sub packagerObject_PackagerProgress(sender As Object, e As PackageProgressEventArgs) Handles packagerObject.PackagerProgress
        Dim sb As New StringBuilder
        With sb
            ' With an exception the line reads prefix, message, newline, the exception text,
            ' suffix; otherwise a warning becomes, for example, "WARNING: " followed by the
            ' message.
            If e.Exception IsNot Nothing Then
                .Append(Me.Prefixes(e.EventType))
                .AppendLine(e.Message)
                .Append(e.Exception.ToString())
                .Append(Me.Suffixes(e.EventType))
            Else
                .Append(Me.Prefixes(e.EventType))
                .Append(e.Message)
                .Append(Me.Suffixes(e.EventType))
            End If
        End With

        ' GetLogEntry creates the lesson's entry on its first event; a blank ID goes to the
        ' course-level entry instead.
        With GetLogEntry(e.LessonID)
            .Log.AppendLine(sb.ToString())
            .LastMessage = e.Message
        End With

        With unifiedLog
            .Log.AppendLine(sb.ToString())
            .LastMessage = e.Message
        End With

        ' Error and FatalError both count as errors. Begin and End are flagged only on the lesson
        ' or course entry, never on the unified log.
        Select Case e.EventType
            Case PackageProgressEventTypes.Warning
                GetLogEntry(e.LessonID).TotalWarnings += 1
                unifiedLog.TotalWarnings += 1

            Case PackageProgressEventTypes.Error, _
                 PackageProgressEventTypes.FatalError
                GetLogEntry(e.LessonID).TotalErrors += 1
                unifiedLog.TotalErrors += 1

            Case PackageProgressEventTypes.Begin
                GetLogEntry(e.LessonID).HasBegin = True
            Case PackageProgressEventTypes.End
                GetLogEntry(e.LessonID).HasEnd = True
        End Select
    End Sub

    Public Sub Clear()
        ' Keys compare case-insensitively under the current culture, so "Lesson1" and "LESSON1"
        ' share one entry.
        logs = New OrderedDictionary(StringComparer.CurrentCultureIgnoreCase)
        courseLog = New LogEntry("")
        unifiedLog = New LogEntry("")
    End Sub

    Public Function GetLog() As String
        Return unifiedLog.Log.ToString()
    End Function

    Public Function GetTotalWarnings() As Integer
        Return unifiedLog.TotalWarnings
    End Function

    Public Function GetTotalErrors() As Integer
        Return unifiedLog.TotalErrors
    End Function

    Public Function GetLastMessage() As String
        Return unifiedLog.LastMessage
    End Function

    ''' <summary>
    ''' Lists lesson IDs in the order their first event arrived; the course-level entry has no key
    ''' and is not listed.
    ''' </summary>
    Public Function EnumerateLogLessonIDs() As ReadOnlyCollection(Of String)
        Dim lessonIDs As New List(Of String)

        For Each de As DictionaryEntry In logs
            lessonIDs.Add(de.Key.ToString())
        Next

        Return New ReadOnlyCollection(Of String)(lessonIDs)
    End Function

    ''' <summary>
    ''' A blank ID always counts as present because it maps to the course-level entry.
    ''' </summary>
    Public Function Contains(ByVal lessonID As String) As Boolean
        If String.IsNullOrWhiteSpace(lessonID) Then
            Return True
        Else
            Return logs.Contains(lessonID)
        End If
    End Function

    ''' <summary>
    ''' The default empty ID reads the course-level entry, not the unified log.
    ''' </summary>
    Public Function GetLogOf(Optional ByVal lessonID As String = "") As String
        Return GetExistingLogEntry(lessonID).Log.ToString()
    End Function

    Public Function GetTotalWarningsOf(Optional ByVal lessonID As String = "") As Integer
        Return GetExistingLogEntry(lessonID).TotalWarnings
    End Function

    Public Function GetTotalErrorsOf(Optional ByVal lessonID As String = "") As Integer
        Return GetExistingLogEntry(lessonID).TotalErrors
    End Function

    Public Function HasBeginEvent(Optional ByVal lessonID As String = "") As Boolean
        Return GetExistingLogEntry(lessonID).HasBegin
    End Function

    Public Function HasEndEvent(Optional ByVal lessonID As String = "") As Boolean
        Return GetExistingLogEntry(lessonID).HasEnd
    End Function

    Public Function GetLastMessageOf(Optional ByVal lessonID As String = "") As String
        Return GetExistingLogEntry(lessonID).LastMessage
    End Function

    Protected Function GetLogEntry(ByVal lessonID As String) As LogEntry
        Dim entry As LogEntry

        If String.IsNullOrWhiteSpace(lessonID) Then
            entry = courseLog
        Else
            If Not logs.Contains(lessonID) Then
                Dim newEntry As New LogEntry(lessonID)
                logs.Add(lessonID, newEntry)
            End If
            entry = DirectCast(logs(lessonID), LogEntry)
        End If

        Return entry
    End Function

    ''' <summary>
    ''' Unlike GetLogEntry, an unknown ID yields a fresh, unstored entry, so queries return zeros
    ''' and empty text without growing the dictionary.
    ''' </summary>
    Protected Function GetExistingLogEntry(ByVal lessonID As String) As LogEntry
        Dim entry As LogEntry

        If String.IsNullOrWhiteSpace(lessonID) Then
            entry = courseLog
        Else
            If Not logs.Contains(lessonID) Then
                entry = New LogEntry(lessonID)
            Else
                entry = DirectCast(logs(lessonID), LogEntry)
            End If
        End If

        Return entry
    End Function

    ''' <summary>
    ''' Mutable record for one log; the handler updates its public fields directly.
    ''' </summary>
    Protected Class LogEntry

        Public ReadOnly LessonID As String = String.Empty
        Public TotalWarnings As Integer = 0
        Public TotalErrors As Integer = 0
        Public HasBegin As Boolean = False
        Public HasEnd As Boolean = False
        Public LastMessage As String = ""
        Public Log As New StringBuilder()

        Public Sub New(ByVal lessonID As String)
            Me.LessonID = lessonID
        End Sub

    End Class

End Class
