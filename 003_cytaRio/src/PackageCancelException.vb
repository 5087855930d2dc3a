#Region " using "
Option Explicit On

#End Region ' using

Friend Class PackageCancelException
    Inherits Exception

#Region "constructors"
    ''' <summary>
    ''' Only a parameterless constructor exists, so no message or inner exception is ever set.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
#End Region ' constructors

End Class ' end class PackageCancelException
