' Carries one packaging progress report to event handlers: the event kind, lesson ID, message,
' warning kind and an optional exception. All of these are fixed at construction and exposed
' read-only. Cancel is the only writable member, so it is the one value a handler can pass back to
' the code that raised the event.
Option Explicit On
Option Strict On

Imports System.EventArgs
Public Class PackageProgressEventArgs
    Inherits System.EventArgs

#Region "properties"

    ''' <summary>
    ''' These defaults hold only until construction, because the single constructor assigns all five
    ''' fields.
    ''' </summary>
    Protected _eventType As PackageProgressEventTypes = PackageProgressEventTypes.Unknown
    Protected _lessonID As String = String.Empty
    Protected _message As String = String.Empty
    Protected _warningType As PackagerWarningTypes = PackagerWarningTypes.None
    Protected _exception As Exception = Nothing

    Public Property Cancel As Boolean = False

#End Region  '----- properties

#Region "constructors"
    Public Sub New(eventType As PackageProgressEventTypes, lessonID As String, message As String, warningType As PackagerWarningTypes, exception As Exception)
        _eventType = eventType
        _lessonID = lessonID
        _message = message
        _warningType = warningType
        _exception = exception
    End Sub

#End Region '----- constructors

    Public ReadOnly Property EventType As PackageProgressEventTypes
        Get
            Return _eventType
        End Get
    End Property

    Public ReadOnly Property LessonID As String
        Get
            Return _lessonID
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property WarningType As PackagerWarningTypes
        Get
            Return _warningType
        End Get
    End Property

    ''' <summary>
    ''' Returns exactly what the constructor received, including Nothing.
    ''' </summary>
    Public ReadOnly Property Exception As Exception
        Get
            Return _exception
        End Get
    End Property
End Class
