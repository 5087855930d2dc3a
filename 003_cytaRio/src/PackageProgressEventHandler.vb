''' <summary>
''' Handler signature for packaging progress events that carry PackageProgressEventArgs.
''' </summary>
Public Delegate Sub PackageProgressEventHandler(ByVal sender As Object, ByVal e As PackageProgressEventArgs)
