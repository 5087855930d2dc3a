' Stands in, for the net10.0 build of cytaRio only, for the My.Computer and My.Application objects
' that the Visual Basic compiler supplies on .NET Framework (their types live in the Windows-only
' Microsoft.VisualBasic.Forms). Only the members cytaRio calls: My.Computer.FileSystem (the
' framework's own Microsoft.VisualBasic.FileIO.FileSystem) and My.Application.Info.DirectoryPath.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyProject
        Friend ReadOnly Property Computer As New MyComputer
        Friend ReadOnly Property Application As New MyApplication
    End Module

    Friend Class MyComputer
        Public ReadOnly Property FileSystem As New MyFileSystem
    End Class

    Friend Class MyFileSystem
        Inherits Global.Microsoft.VisualBasic.FileIO.FileSystem

        ''' <summary>
        ''' The framework shows dialogs and uses the recycle bin through the Windows shell, and
        ''' throws elsewhere; where there is no shell the folder is deleted for good.
        ''' </summary>
        Public Shadows Sub DeleteDirectory(directory As String, showUI As Global.Microsoft.VisualBasic.FileIO.UIOption, recycle As Global.Microsoft.VisualBasic.FileIO.RecycleOption)
            If Global.System.IO.Path.DirectorySeparatorChar = "\"c Then
                Global.Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(directory, showUI, recycle)
            Else
                Global.Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(directory, Global.Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        End Sub
    End Class

    Friend Class MyApplication
        Public ReadOnly Property Info As New MyAssemblyInfo
    End Class

    Friend Class MyAssemblyInfo
        ''' <summary>
        ''' The folder of the program that runs, as on .NET Framework.
        ''' </summary>
        Public ReadOnly Property DirectoryPath As String = Global.System.IO.Path.GetDirectoryName(If(Global.System.Reflection.Assembly.GetEntryAssembly(), Global.System.Reflection.Assembly.GetExecutingAssembly()).Location)
    End Class

End Namespace
