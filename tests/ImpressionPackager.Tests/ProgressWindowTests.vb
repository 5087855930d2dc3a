Imports System.Reflection
Imports cytaRio
Imports ImpressionPackager

''' <summary>
''' The progress window closed by the user while its progress handler lets messages through.
''' </summary>
Public Class ProgressWindowTests

    <Fact>
    Public Sub ACancelAskedBeforeTheWindowClosesStillReachesThePackager()
        Dim progress As New frmProgress
        progress.Show()
        CancelPackaging = True
        ' The close waits in the queue for the handler's DoEvents, as a click on the window's X does.
        progress.BeginInvoke(New MethodInvoker(AddressOf progress.Close))
        Dim handler = GetType(frmProgress).GetMethod("packagerObject_PackagerProgress", BindingFlags.NonPublic Or BindingFlags.Instance)

        handler.Invoke(progress, {PackagerObject, New PackageProgressEventArgs(PackageProgressEventTypes.Information, "", "Packaging...", PackagerWarningTypes.None, Nothing)})

        Assert.True(progress.IsDisposed)
        Assert.True(PackagerObject.Cancelled)
    End Sub

End Class
