#Region "Imports statements"

Imports Impression.Persistence
Imports System

#End Region

''' <summary>
''' Utility class used to collate and create a list of media assets
''' used by a lesson.
''' </summary>
''' <remarks></remarks>
Friend Class MediaAssetPackager
    'cached properties
    Protected lessonObject As Lesson = Nothing
    ''' <summary>
    ''' Holds every referenced asset, found or missing, in first-seen order.
    ''' </summary>
    Protected mediaAssetList As ObjectModel.ReadOnlyCollection(Of String) = Nothing 'list of assets objects - all assets referenced in the lesson
    Protected copyAssetList As ObjectModel.ReadOnlyCollection(Of String) = Nothing 'list of non-XML assets (full pathnames) - images, media, etc
    Protected xmlAssetList As ObjectModel.ReadOnlyCollection(Of String) = Nothing  'list of XML assets (relative/short pathnames)
    ''' <summary>
    ''' Relative names of assets that did not exist under sourcePath at parse time.
    ''' </summary>
    Protected missingAssetList As ObjectModel.ReadOnlyCollection(Of String) = Nothing

    Public ReadOnly Property Lesson() As Lesson
        Get
            Return lessonObject
        End Get
    End Property

    Public ReadOnly Property MediaAssets() As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return mediaAssetList
        End Get
    End Property

    Public ReadOnly Property MissingAssets() As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return missingAssetList
        End Get
    End Property

    Public ReadOnly Property CopyAssets() As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return copyAssetList
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub ParseMediaAssets(lesson As Lesson, sourcePath As String)
        Dim newMediaAssetList As New List(Of String)
        Dim newCopyAssetList As New List(Of String)
        Dim newXMLAssetList As New List(Of String)
        Dim newMissingAssetList As New List(Of String)

        lessonObject = lesson
        ' With no lesson, all four lists become empty rather than Nothing, and earlier results
        ' are replaced.
        If lesson IsNot Nothing Then
            AddPPCAssets(lesson.Properties, newMediaAssetList, sourcePath)
            For Each sb As Storyboard In lesson.Storyboards
                AddPPCAssets(sb.Properties, newMediaAssetList, sourcePath)
                For Each child As ChildElement In sb.Children
                    AddPPCAssets(child, newMediaAssetList, sourcePath)
                Next
            Next

            ' This runs after collection because AddPPCAssets takes the raw path and adds its
            ' own separator. The trailing backslash is needed for the concatenation below. A
            ' Nothing sourcePath throws here.
            sourcePath = modGeneric.NormalizePath(sourcePath)
            For Each asset As String In newMediaAssetList.Select(AddressOf modGeneric.NativePath)
                ' Assets are relative names: "C:\proj\" & "media\a.png" gives
                ' "C:\proj\media\a.png". The copy and XML lists grow together, so
                ' copyAssetList(i) and xmlAssetList(i) always name the same file.
                If IO.File.Exists(sourcePath & asset) = True Then
                    newCopyAssetList.Add(sourcePath & asset)
                    newXMLAssetList.Add(asset)
                Else
                    newMissingAssetList.Add(asset)
                End If
            Next
        End If

        'make asset list available for other classes to use by making it publically available
        mediaAssetList = New ObjectModel.ReadOnlyCollection(Of String)(newMediaAssetList)
        copyAssetList = New ObjectModel.ReadOnlyCollection(Of String)(newCopyAssetList)
        xmlAssetList = New ObjectModel.ReadOnlyCollection(Of String)(newXMLAssetList)
        missingAssetList = New ObjectModel.ReadOnlyCollection(Of String)(newMissingAssetList)
    End Sub

    ''' <summary>
    ''' copy media assets from the project folder to the package destination folder
    ''' assuming that the project folder and the package destination are the same,
    ''' which is the case.
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <param name="destinationPath"></param>
    ''' <remarks></remarks>
    Public Sub CopyMediaAssets(sourcePath As String, destinationPath As String)
        ' Only files found by ParseMediaAssets are copied, because missing ones never enter
        ' xmlAssetList. Before ParseMediaAssets runs the list is Nothing and this throws.
        Dim flags As SHFileOperation.SHCopyFlags = SHFileOperation.SHCopyFlags.MultipleDestinationFiles _
                                                   Or SHFileOperation.SHCopyFlags.Silent _
                                                   Or SHFileOperation.SHCopyFlags.DontConfirmNewDirectories _
                                                   Or SHFileOperation.SHCopyFlags.NoConfirmation

        'pass XMLAssets (shortened relative filenames, resolved against source and destination paths)
        SHFileOperation.CopyFiles(xmlAssetList.ToArray(), sourcePath, destinationPath, flags)
    End Sub


    ''' <summary>
    ''' copy media assets from the project folder to the package destination folder
    ''' assuming that the project folder and the package destination are the same,
    ''' which is the case.
    ''' </summary>
    ''' <param name="destination"></param>
    ''' <remarks></remarks>
    Public Sub CopyMediaAssetsOLD(destination As String)
        'we can safely assume the destination has a backslash on it
        'but we'll add it just to be sure here.
        destination = modGeneric.NormalizePath(destination)


        'Only proceed if there is at least one asset to copy; this check
        'prevents the creation of a capture window when the CopyFiles
        'function is called by an async/background callback.
        If copyAssetList.Count = 0 Then Exit Sub


        ' The destination name comes from xmlAssetList(0) for the file in copyAssetList(0),
        ' which relies on both lists being index-aligned.
        If copyAssetList.Count = 1 Then
            'tack on the destination filename to the destination path
            Dim destinationFilename As String = destination & xmlAssetList(0)
            'overwrite an existing file at the destination
            My.Computer.FileSystem.CopyFile(copyAssetList(0), destinationFilename, True)
        Else
            'use shfos to generate the copy (mass file copy) process
            'this method was failing when only a single asset was being copied,
            'hence the single file copy above.
            SHFileOperation.CopyFiles(copyAssetList.ToArray, destination, SHFileOperation.SHCopyFlags.DontConfirmNewDirectories Or SHFileOperation.SHCopyFlags.NoConfirmation)
        End If
    End Sub

    Public Function GetMediaAssetListXMLString(packageMediaPath As String) As String
        Dim result As String

        ' Nothing means ParseMediaAssets has not run yet.
        If copyAssetList Is Nothing = True Then
            result = ""
        Else
            ' This tests copyAssetList but writes xmlAssetList. Both have the same length
            ' because they are filled together.
            If copyAssetList.Count = 0 Then
                result = "<!-- no media assets -->"
            Else
                ' An empty packageMediaPath becomes "/", so every href then starts at the
                ' root.
                packageMediaPath = packageMediaPath.Replace("\", "/")
                If packageMediaPath.EndsWith("/") = False Then packageMediaPath &= "/"

                Dim sb As New Text.StringBuilder
                For Each asset As String In xmlAssetList
                    sb.AppendLine(GetXMLFileHrefString(packageMediaPath, asset))
                Next
                result = sb.ToString
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' This is called for the lesson and for each storyboard and child, so assetList
    ''' accumulates across calls. Each entry is checked for duplicates with a linear Contains.
    ''' </summary>
    Protected Sub AddPPCAssets(ppc As PersistedPropertiesCollection, assetList As List(Of String), sourcePath As String)
        If ppc Is Nothing Then Exit Sub
        If assetList Is Nothing Then Throw New ArgumentNullException("assetList")
        If String.IsNullOrWhiteSpace(sourcePath) Then Exit Sub

        Dim comparer As StringComparer = StringComparer.CurrentCultureIgnoreCase
        ' GetFullPath throws for a malformed sourcePath, and nothing here catches it.
        Dim rootFull As String = IO.Path.GetFullPath(sourcePath)

        ' The trailing separator matters twice: the StartsWith check in ExpandPackageFolders
        ' would otherwise accept a sibling such as "C:\proj2" under root "C:\proj", and
        ' MakeRelativePath would keep the folder name, giving "proj\pkg\a.png" instead of
        ' "pkg\a.png".
        If rootFull.EndsWith(IO.Path.DirectorySeparatorChar) = False _
        AndAlso rootFull.EndsWith(IO.Path.AltDirectorySeparatorChar) = False Then
            rootFull &= IO.Path.DirectorySeparatorChar
        End If

        ' A folder referenced several times in this collection is scanned only once.
        Dim packageFolders As New HashSet(Of String)(comparer)

        CollectAssetsAndPackages(ppc, assetList, packageFolders, comparer)
        ExpandPackageFolders(assetList, packageFolders, rootFull, comparer)
    End Sub

    Private Sub CollectAssetsAndPackages(ppc As PersistedPropertiesCollection, assetList As List(Of String), packageFolders As HashSet(Of String), comparer As StringComparer)
        If ppc Is Nothing Then Exit Sub

        For Each propName As String In ppc.PropertyNames
            Dim obj As Object = ppc.GetValue(propName, Nothing)

            ' GetValue serves only the type test. The typed getters below read the actual
            ' value.
            If TypeOf obj Is AssetData Then
                Dim asset As AssetData = ppc.GetAsset(propName, New AssetData("", "", "", Nothing))
                Dim filename As String = asset.Filename

                ' Duplicates are matched without case, so "Media\A.png" and "media\a.png"
                ' count once and the first spelling is kept. Blank names, including the empty
                ' default, are skipped.
                If String.IsNullOrWhiteSpace(filename) = False AndAlso assetList.Contains(filename, comparer) = False Then assetList.Add(filename)

            ElseIf TypeOf obj Is PackageData Then
                Dim pkg As PackageData = ppc.GetPackage(propName, New PackageData("", Nothing))
                Dim asset As AssetData = pkg.Asset
                ' A package without an asset yields Nothing here, and only its folder is
                ' recorded.
                Dim filename As String = asset?.Filename

                If String.IsNullOrWhiteSpace(filename) = False AndAlso assetList.Contains(filename, comparer) = False Then assetList.Add(filename)

                Dim folder As String = pkg.FolderName

                If String.IsNullOrWhiteSpace(folder) = False Then packageFolders.Add(folder)

            ElseIf TypeOf obj Is PersistedPropertiesCollection Then
                ' Nested collections and child elements are walked recursively, so assets at
                ' any depth are found.
                CollectAssetsAndPackages(ppc.GetPPC(propName, Nothing), assetList, packageFolders, comparer)

            ElseIf TypeOf obj Is ChildElementCollection Then
                For Each element As ChildElement In ppc.GetCEC(propName, New ChildElementCollection("children"))
                    CollectAssetsAndPackages(element, assetList, packageFolders, comparer)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expands logical package folders (relative paths) into actual media filenames.
    ''' A logical package folder is one that is:
    ''' - relative
    ''' - inside sourceRoot
    ''' - not containing any ".." segments
    ''' 
    ''' The files found are added to the asset list as paths relative to sourceRoot.
    ''' </summary>
    ''' <param name="assetList"></param>
    ''' <param name="packageFolders"></param>
    ''' <param name="sourceRoot"></param>
    ''' <param name="comparer"></param>
    Private Sub ExpandPackageFolders(assetList As List(Of String), packageFolders As HashSet(Of String), sourceRoot As String, comparer As StringComparer)
        For Each folder As String In packageFolders
            Dim cleaned As String = modGeneric.NativePath(folder.Trim())

            If String.IsNullOrWhiteSpace(cleaned) Then Continue For
            ' Rooted folders and any ".." segment are skipped, so only folders below
            ' sourceRoot get expanded.
            If IO.Path.IsPathRooted(cleaned) Then Continue For
            If cleaned.Split(New Char() {IO.Path.DirectorySeparatorChar,
              IO.Path.AltDirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries) _
              .Any(Function(p) p = "..") Then
                Continue For
            End If

            Dim candidate As String

            Try
                ' An invalid folder name makes GetFullPath throw. That folder is skipped and
                ' the rest are still expanded.
                candidate = IO.Path.GetFullPath(IO.Path.Combine(sourceRoot, cleaned))
            Catch
                Continue For
            End Try

            ' The resolved path must still lie under sourceRoot. The comparison ignores case.
            If candidate.StartsWith(sourceRoot, StringComparison.OrdinalIgnoreCase) = False Then Continue For
            If IO.Directory.Exists(candidate) = False Then Continue For

            Dim files As IEnumerable(Of String)

            Try
                ' "*.*" with AllDirectories lists every file in the whole folder tree, not
                ' just the top level.
                files = IO.Directory.EnumerateFiles(candidate, "*.*",
                      IO.SearchOption.AllDirectories).ToList()
            Catch
                Continue For
            End Try

            For Each fullFile As String In files
                ' With sourceRoot "C:\proj\" and file "C:\proj\pkg\img\a.png" this gives
                ' "pkg\img\a.png", the same relative form as asset filenames, so
                ' ParseMediaAssets can prefix the source path to it.
                Dim rel As String = MakeRelativePath(sourceRoot, fullFile)

                If String.IsNullOrWhiteSpace(rel) = False AndAlso assetList.Contains(rel, comparer) = False Then assetList.Add(rel)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Creates a relative path from one file or folder to another.
    ''' </summary>
    ''' <param name="fromPath">Contains the path that defines the source path.</param>
    ''' <param name="toPath">Contains the path that defines the destination path.</param>
    ''' <returns>The path from <paramref name="fromPath"/> to <paramref name="toPath"/>.</returns>
    Public Function MakeRelativePath(fromPath As String, toPath As String) As String
        ' An empty string is rejected with the same exception as Nothing.
        If String.IsNullOrEmpty(fromPath) = True Then Throw New ArgumentNullException("fromPath")
        If String.IsNullOrEmpty(toPath) = True Then Throw New ArgumentNullException("toPath")

        Dim result As String = Nothing
        ' Both paths must be absolute, since a relative path makes the Uri constructor throw.
        Dim fromUri As New Uri(fromPath)
        Dim toUri As New Uri(toPath)

        ' Paths with different schemes have no relative form, so toPath is returned unchanged.
        If fromUri.Scheme <> toUri.Scheme Then
            result = toPath
        Else
            ' MakeRelativeUri escapes characters such as spaces ("a%20b.png"). Unescaping
            ' restores the real file name.
            Dim path As String = Uri.UnescapeDataString(fromUri.MakeRelativeUri(toUri).ToString())
            If toUri.Scheme.Equals("file", StringComparison.InvariantCultureIgnoreCase) Then
                ' Uri results use forward slashes, so file paths are turned back to
                ' backslashes.
                path = path.Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
            End If
            result = path
        End If

        Return result
    End Function
End Class
