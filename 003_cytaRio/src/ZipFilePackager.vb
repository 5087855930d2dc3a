' Zips the contents of a package folder with the Ionic.Zip library and reports save progress as
' PackageZipProgressEventArgs. ZipPackage adds each top-level subfolder under its own name and
' each top-level file at the archive root, so the archive mirrors the folder without the folder
' itself as a prefix. During Save the library's progress callback is translated and raised again
' as ZipProgress. A handler that sets Cancel stops the save and then receives a follow-up
' Cancelled event.
Imports Ionic.Zip
Imports System.IO

Friend Class ZipFilePackager

    Friend Event ZipProgress(ByVal Sender As Object, ByVal e As PackageZipProgressEventArgs)

    Public Sub New()

    End Sub

    Public Sub ZipPackage(ByVal packageRootPath As String, ByVal zipFilename As String)
        ' A blank path or file name makes the call return without creating an archive or throwing.
        If Not packageRootPath = "" AndAlso Not zipFilename = "" Then
            packageRootPath = NormalizePath(packageRootPath)
            Dim zipObject As ZipFile = Nothing
            Try
                zipObject = New ZipFile()
                AddHandler zipObject.SaveProgress, AddressOf zipObject_SaveProgress

                ' AddDirectory includes the folder's whole subtree, so root\media\a.png is stored
                ' as media/a.png.
                For Each dir As String In Directory.GetDirectories(packageRootPath)
                    zipObject.AddDirectory(dir, Path.GetFileName(dir))
                Next dir
                ' An empty archive directory places the top-level files at the archive root.
                zipObject.AddFiles(Directory.GetFiles(packageRootPath), "")

                zipObject.Save(zipFilename)
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs even when Save throws. Each cleanup step has its own Try so a failure there
                ' cannot replace the exception already in flight.
                If zipObject IsNot Nothing Then
                    Try : RemoveHandler zipObject.SaveProgress, AddressOf zipObject_SaveProgress : Catch : End Try
                    Try : zipObject.Dispose() : Catch : End Try
                    zipObject = Nothing
                End If
            End Try
        End If
    End Sub

    Private Sub zipObject_SaveProgress(sender As Object, e As SaveProgressEventArgs)
        ' Every library event other than start, completion and error is reported as Progress.
        Dim eventType As PackageZipProgressEventTypes = PackageZipProgressEventTypes.Progress
        Select Case e.EventType
            Case Ionic.Zip.ZipProgressEventType.Saving_Started
                eventType = PackageZipProgressEventTypes.Begin
            Case Ionic.Zip.ZipProgressEventType.Saving_Completed
                eventType = PackageZipProgressEventTypes.End
            Case Ionic.Zip.ZipProgressEventType.Error_Saving
                eventType = PackageZipProgressEventTypes.Error
        End Select

        Dim entry As String = ""
        ' CurrentEntry can be Nothing, for example on start and completion, so the entry name
        ' falls back to empty.
        If e.CurrentEntry IsNot Nothing Then entry = e.CurrentEntry.FileName

        Dim args As New PackageZipProgressEventArgs(eventType, _
                            e.ArchiveName, _
                            entry, _
                            e.EntriesSaved, _
                            e.EntriesTotal, _
                            e.BytesTransferred, _
                            e.TotalBytesToTransfer)
        RaiseEvent ZipProgress(Me, args)
        ' Cancel is read after all handlers return. Setting e.Cancel asks the library to stop, and
        ' the second event tells listeners the save was cancelled.
        If args.Cancel Then
            e.Cancel = True
            args = New PackageZipProgressEventArgs(PackageZipProgressEventTypes.Cancelled)
            RaiseEvent ZipProgress(Me, args)
        End If

    End Sub

End Class
