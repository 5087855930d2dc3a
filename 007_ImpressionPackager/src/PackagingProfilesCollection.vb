' Holds a project's packaging profiles: the default profile built from the project's "export"
' properties, plus alternate profiles stored under that section's "AlternateProfiles" child
' collection. Load works on clones, so edits stay in memory until Save writes them back into the
' project properties. The ContentDatabase overloads fetch those properties from the course; on
' save they also stamp a last-modified note and persist everything. Lookups go by name, and the
' default profile is shielded from adding and removal.
Imports Impression.DB
Imports Impression.Persistence

Public Class PackagingProfilesCollection

  ''' <summary>
  ''' Profiles in load order: the default first, then the stored alternates, then any added later.
  ''' </summary>
  Private _list As New ArrayList

  Public Sub New(ByVal contentDB As ContentDatabase)
    Load(contentDB)
  End Sub

  Public Sub New(ByVal projectProperties As PersistedPropertiesCollection)
    Load(projectProperties)
  End Sub

  Public Sub Load(ByVal contentDB As ContentDatabase)
    Load(contentDB.Course.GetProjectProperties)
  End Sub

  Public Sub Load(ByVal projectProperties As PersistedPropertiesCollection)

    ' Reloading discards every profile in memory, along with any unsaved edits.
    _list.Clear()

    Dim exportPPC As PersistedPropertiesCollection = projectProperties.GetPPC("export", Nothing)
    ' A missing "export" section is created and stored in the project properties, so loading can
    ' change the collection passed in.
    If exportPPC Is Nothing Then
      exportPPC = New PersistedPropertiesCollection("export")
      projectProperties.SetPPC("export", exportPPC)
    End If
    ' The default profile wraps a clone of the export section, so its edits reach the project only
    ' through Save.
    _list.Add(New PackagingProfile(exportPPC.Clone, True))

    ' When no alternates are stored, an empty collection is used and only the default profile gets
    ' loaded.
    Dim profileCEC As ChildElementCollection = exportPPC.GetCEC("AlternateProfiles", New ChildElementCollection("children"))
    For Each ce As ChildElement In profileCEC
      _list.Add(New PackagingProfile(CType(ce.Clone, ChildElement), False))
    Next

  End Sub

  Public Sub Save(ByVal projectProperties As PersistedPropertiesCollection)

    Dim exportPPC As PersistedPropertiesCollection = projectProperties.GetPPC("export", Nothing)
    If exportPPC Is Nothing Then
      exportPPC = New PersistedPropertiesCollection("export")
      projectProperties.SetPPC("export", exportPPC)
    End If

    ' A fresh collection is built on each save, so an alternate removed in memory is gone from the
    ' stored set once this replaces the old one.
    Dim profileCEC As New ChildElementCollection("AlternateProfiles")

    For Each p As PackagingProfile In ToArray()

      ' Only these thirteen keys are written back for the default profile. Its other properties,
      ' such as AdditionalSource, AdditionalPath and MediaSourcePath, are not stored by this
      ' method.
      If p.IsDefaultProfile Then
        exportPPC.SetString("OtherSource", p.OtherFilesSource)
        exportPPC.SetString("RootPath", p.PackageRootPath)
        exportPPC.SetString("DataPath", p.DataPath)
        exportPPC.SetString("MediaPath", p.MediaPath)
        exportPPC.SetString("OtherPath", p.OtherFilesPath)
        exportPPC.SetString("LessonFilename", p.LessonFilename)
        exportPPC.SetString("ManifestTemplate", p.ManifestTemplate)
        exportPPC.SetInt("LessonOptimizeFlags", p.OptimizeFlags)
        exportPPC.SetInt("LessonXMLOutputFlags", p.LessonXMLOutputFlags)
        exportPPC.SetString("ManifestFilename", p.ManifestFilename)
        exportPPC.SetInt("ManifestType", p.ManifestType)
        exportPPC.SetString("ZipFilename", p.ZipFilename)
        exportPPC.SetBoolean("DontPackageMedia", p.DontPackageMedia)
      Else
        ' This cast needs each non-default profile to be backed by a ChildElement; profiles made
        ' by Load, Clone and FromProfileXMLFile are.
        profileCEC.Add(CType(DirectCast(p.PPC, ChildElement).Clone, ChildElement))
      End If

    Next

    ' With no alternates the key is removed instead of stored empty.
    If profileCEC.Count > 0 Then
      exportPPC.SetCEC("AlternateProfiles", profileCEC)
    Else
      exportPPC.Remove("AlternateProfiles")
    End If

  End Sub

  ''' <summary>
  ''' Order matters here. The export section is written first, then General's LastModified is
  ''' stamped with the current user and local time, and only then is the whole property set saved to
  ''' the course.
  ''' </summary>
  Public Sub Save(ByVal contentDB As ContentDatabase)

    Dim ppc As PersistedPropertiesCollection = contentDB.Course.GetProjectProperties
    Save(ppc)

    Dim generalPPC As PersistedPropertiesCollection = ppc.GetPPC("General", Nothing)
    If generalPPC Is Nothing Then
      generalPPC = New PersistedPropertiesCollection("General")
      ppc.SetPPC("General", generalPPC)
    End If
    generalPPC.SetString("LastModified", String.Format("by {0} on {1}", contentDB.CurrentUser, Now))

    contentDB.Course.SaveProjectProperties(ppc)

  End Sub

  Public Function ToArray() As PackagingProfile()
    Return _list.ToArray(GetType(PackagingProfile))
  End Function

  Public Function Contains(ByVal profile As PackagingProfile) As Boolean
    Return _list.Contains(profile)
  End Function

  ''' <summary>
  ''' Returns True at the first profile whose Name equals the text; the default profile reports
  ''' "(default)" as its name only when its collection is not a ChildElement.
  ''' </summary>
  Public Function Contains(ByVal profileName As String) As Boolean
    For Each p As PackagingProfile In ToArray()
      If p.Name = profileName Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' A null or empty name resolves to the default profile. "(default)" picks the profile flagged as
  ''' default whatever its name. Any other name returns the first profile with that name, or Nothing
  ''' when none matches.
  ''' </summary>
  Public Function Item(ByVal profileName As String) As PackagingProfile

    If String.IsNullOrEmpty(profileName) Then
      Return Item(PackagingProfile.DEFAULT_NAME)

    ElseIf profileName = PackagingProfile.DEFAULT_NAME Then
      For Each p As PackagingProfile In _list
        If p.IsDefaultProfile Then Return p
      Next

    Else
      For Each p As PackagingProfile In _list
        If p.Name = profileName Then Return p
      Next
    End If

    Return Nothing

  End Function

  Public Sub Add(ByVal profile As PackagingProfile)
    ' Default profiles are rejected with an exception. Names are not checked, so duplicates can
    ' exist and Item then returns the earlier one.
    If profile.IsDefaultProfile Then Throw New Exception("Cannot add a new default profile")
    _list.Add(profile)
  End Sub

  Public Sub Remove(ByVal profile As PackagingProfile)
    ' Removing the default profile is silently ignored, as is a profile that is not in the list.
    If profile.IsDefaultProfile Then Exit Sub
    If _list.Contains(profile) Then
      _list.Remove(profile)
    End If
  End Sub

  Public Sub RemoveName(ByVal profileName As String)

    ' Loops over an array copy, so removing from the list inside the loop is allowed; only the
    ' first non-default profile with the name is removed.
    For Each p As PackagingProfile In ToArray()
      If p.Name = profileName AndAlso Not p.IsDefaultProfile Then
        _list.Remove(p)
        Exit Sub
      End If
    Next

  End Sub

End Class
