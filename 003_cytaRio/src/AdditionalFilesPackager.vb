''' <summary>
''' Holds one folder of additional files to be copied into a package and listed in its manifest.
''' It works as OtherFilesPackager does, under the additional-files names.
''' </summary>
Friend Class AdditionalFilesPackager
    Inherits OtherFilesPackager

    Public Sub ParseAdditionalFiles(sourcePath As String)
        ParseOtherFiles(sourcePath)
    End Sub

    Public Sub CopyAdditionalFiles(packageRoot As String, additionalFilesPath As String)
        CopyOtherFiles(packageRoot, additionalFilesPath)
    End Sub

    Public Function GetAdditionalFilesListXMLString(additionalFilesRelativePath As String) As String
        Return GetOtherFilesListXMLString(additionalFilesRelativePath)
    End Function

End Class
