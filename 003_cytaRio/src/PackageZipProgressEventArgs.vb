''' <summary>
''' Signature for handlers that receive one packaging event as PackageProgressEventArgs, along with
''' the object that raised it.
''' </summary>
Public Class PackageZipProgressEventArgs
    Inherits EventArgs

#Region " Variables "

    Protected _eventType As PackageZipProgressEventTypes = PackageZipProgressEventTypes.Unknown

    Protected _archiveName As String = String.Empty
    Protected _currentEntry As String = String.Empty
    Protected _entriesSaved As Integer = 0
    Protected _totalEntries As Integer = 0
    Protected _percentCompleteEntries As Integer = 0
    Protected _bytesTransferred As Long = 0
    Protected _totalBytesToTransfer As Long = 0
    Protected _percentCompleteBytes As Integer = 0

    ''' <summary>
    ''' Set by a handler to request cancellation; the raiser reads it only after the event has
    ''' returned.
    ''' </summary>
    Public Property Cancel As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New(eventType As PackageZipProgressEventTypes, archiveName As String, currentEntry As String, entriesSaved As Integer, totalEntries As Integer, bytesTransferred As Long, totalBytesToTransfer As Long)
        _eventType = eventType
        _archiveName = archiveName
        _currentEntry = currentEntry
        _entriesSaved = entriesSaved
        _totalEntries = totalEntries
        _bytesTransferred = bytesTransferred
        _totalBytesToTransfer = totalBytesToTransfer

        ' The guard skips totals of zero or less, because CInt of the Infinity that such a
        ' division gives would throw OverflowException. CInt rounds to nearest, so 1 of 3 entries
        ' gives 33 and 2 of 3 gives 67.
        If (totalEntries > 0) Then _percentCompleteEntries = CInt((CDbl(entriesSaved) / CDbl(totalEntries)) * 100)
        ' Same rule for bytes: 512 of 2048 gives 25, and a zero total leaves the percentage at 0.
        If (totalBytesToTransfer > 0) Then _percentCompleteBytes = CInt((CDbl(bytesTransferred) / CDbl(totalBytesToTransfer)) * 100)
    End Sub

    ''' <summary>
    ''' Entry names stay empty and counts and percentages stay 0 for events built this way.
    ''' </summary>
    Friend Sub New(ByVal eventType As PackageZipProgressEventTypes)
        _eventType = eventType
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property EventType() As PackageZipProgressEventTypes
        Get
            Return _eventType
        End Get
    End Property

    Public ReadOnly Property ArchiveName() As String
        Get
            Return _archiveName
        End Get
    End Property

    Public ReadOnly Property CurrentEntry() As String
        Get
            Return _currentEntry
        End Get
    End Property

    Public ReadOnly Property EntriesSaved() As Integer
        Get
            Return _entriesSaved
        End Get
    End Property

    Public ReadOnly Property TotalEntries() As Integer
        Get
            Return _totalEntries
        End Get
    End Property

    Public ReadOnly Property PercentCompleteEntries() As Integer
        Get
            Return _percentCompleteEntries
        End Get
    End Property

    Public ReadOnly Property BytesTransferred() As Long
        Get
            Return _bytesTransferred
        End Get
    End Property

    Public ReadOnly Property TotalBytesToTransfer() As Long
        Get
            Return _totalBytesToTransfer
        End Get
    End Property

    Public ReadOnly Property PercentCompleteBytes() As Integer
        Get
            Return _percentCompleteBytes
        End Get
    End Property

#End Region

End Class
