' Copies a folder of extra files into a package and lists those files as XML file elements.
' ParseOtherFiles must run first to store the source folder. Until it does, or when that folder
' does not exist, copying does nothing and the listing is an empty string. CopyOtherFiles builds
' the destination from a package root and a relative path, then CopyDirectory recreates the tree
' recursively. GetOtherFilesListXMLString walks the same tree and re-bases each file path under a
' caller-supplied relative path.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text

Friend Class OtherFilesPackager

#Region "properties"

    ''' <summary>
    ''' Stays empty until ParseOtherFiles runs, and empty is treated as "no other files" rather than
    ''' as an error.
    ''' </summary>
    Protected sourcePath As String = ""
    Public ReadOnly Property OtherFilesSourcePath As String
        Get
            Return sourcePath
        End Get
    End Property

    Public ReadOnly Property SourcePathEmpty As Boolean
        Get
            Return (sourcePath = "")
        End Get
    End Property
    Public ReadOnly Property SourcePathInvalid As Boolean
        Get
            Return (Not SourcePathValid)
        End Get
    End Property
    Public ReadOnly Property SourcePathValid As Boolean
        Get
            ' An empty path counts as valid, so SourcePathInvalid is true only when a non-empty
            ' path names a folder that does not exist.
            Return SourcePathEmpty OrElse My.Computer.FileSystem.DirectoryExists(sourcePath)
        End Get
    End Property

    Public ReadOnly Property SourcePathFileCount() As Integer
        Get
            If SourcePathEmpty Then
                Return 0
            End If
            If Not SourcePathValid Then
                Return 0
            End If

            ' Counts files in all subfolders, not only the top level, so a tree holding nothing
            ' but empty folders yields 0.
            Return Directory.GetFiles(sourcePath, "*", SearchOption.AllDirectories).Length
        End Get
    End Property
#End Region '----- properties

#Region "public methods"


    Public Sub ParseOtherFiles(sourcePath As String)
        Me.sourcePath = NormalizePath(sourcePath)
    End Sub

    Public Sub CopyOtherFiles(packageRoot As String, otherFilesPath As String)
        packageRoot = NativePath(packageRoot)
        otherFilesPath = NativePath(otherFilesPath)

        ' A leading backslash would make Path.Combine treat the relative part as rooted and drop
        ' packageRoot, so one is stripped; for example root C:\pkg with \shell then combines to
        ' C:\pkg\shell.
        If otherFilesPath.StartsWith("\") Then
            otherFilesPath = otherFilesPath.Remove(0, 1)
        End If

        CopyOtherFiles(Path.Combine(packageRoot, otherFilesPath))
    End Sub
    ''' <summary>
    ''' Returns quietly when no source folder is set or it is missing, so callers need not check
    ''' first.
    ''' </summary>
    Public Sub CopyOtherFiles(destination As String)
        If SourcePathEmpty Then
            Return
        End If
        If Not SourcePathValid Then
            Return
        End If

        CopyDirectory(sourcePath, destination)
    End Sub
    Private Sub CopyDirectory(source As String, destination As String)
        ' CreateDirectory accepts an existing folder and File.Copy is told to overwrite, so
        ' packaging again merges into an existing destination, replacing same-named files.
        Directory.CreateDirectory(destination)

        For Each sourceFilePath As String In Directory.GetFiles(source)
            Dim fname As String = Path.GetFileName(sourceFilePath)
            Dim destFilePath As String = Path.Combine(destination, fname)
            File.Copy(sourceFilePath, destFilePath, True)
        Next

        ' Each recursive call mirrors one more level of the source tree under the matching
        ' destination subfolder.
        For Each sourceDirectoryPath As String In Directory.GetDirectories(source)
            Dim dname As String = Path.GetFileName(sourceDirectoryPath)
            CopyDirectory(sourceDirectoryPath, Path.Combine(destination, dname))
        Next
    End Sub

    Public Function GetOtherFilesListXMLString(otherFilesRelativePath As String) As String
        If SourcePathEmpty Then
            Return ""
        End If
        If Not SourcePathValid Then
            Return ""
        End If

        ' An existing folder with no files yields an XML comment instead of an empty string, so
        ' callers can tell it apart from an unset or missing source.
        If SourcePathFileCount = 0 Then
            Return "<!-- no other files -->"
        End If

        otherFilesRelativePath = NormalizePath(otherFilesRelativePath)

        Dim filesArray() As String = Directory.GetFiles(sourcePath, "*.*", SearchOption.AllDirectories)

        Dim sb As New StringBuilder()

        For Each file As String In filesArray
            ' The source folder portion of each path is replaced with the relative path before
            ' WebifyPath runs, giving one self-closing file element per line.
            sb.AppendLine("<file href=""" & WebifyPath(file.Replace(sourcePath, otherFilesRelativePath)) & """/>")
        Next

        Return sb.ToString
    End Function

#End Region '----- public methods

End Class '----- class OtherFilesPackager
