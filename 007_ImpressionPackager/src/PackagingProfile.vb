' Wraps a persisted property collection as a named packaging profile. Each packaging setting is a
' typed property that reads a fixed key, falls back to a default when the key is unset, and writes
' straight back to that collection. A profile backed by a ChildElement carries its own name and is
' tagged as a "PackageProfile" element; any other collection reads as the default name and ignores
' renaming. Profiles can be cloned under a new name, overwritten from another collection, and
' serialized to a packageProfile XML document. They can also be read back from a file once the
' shared validation check passes.
Imports Impression.Persistence
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class PackagingProfile

  ''' <summary>
  ''' Backing store for every setting, with no values cached here: each property get and set goes
  ''' straight to this collection, so changes show to any other holder of it.
  ''' </summary>
  Protected _ppc As PersistedPropertiesCollection = Nothing
  ''' <summary>
  ''' Set only through the two-argument constructor; the profiles collection refuses to add, and
  ''' silently skips removing, a profile flagged this way.
  ''' </summary>
  Protected _isDefault As Boolean = False
  ''' <summary>
  ''' Name reported for a profile whose collection is not a ChildElement, and also the lookup key
  ''' that the profiles collection treats as meaning the flagged default profile.
  ''' </summary>
  Protected Friend Const DEFAULT_NAME As String = "(default)"

  ''' <summary>
  ''' Any ChildElement passed in has its element type forced to "PackageProfile", whatever it was
  ''' before; plain collections are left untouched.
  ''' </summary>
  Public Sub New(ByVal ppc As PersistedPropertiesCollection)
    _ppc = ppc
    If TypeOf _ppc Is ChildElement Then
      CType(_ppc, ChildElement).ElementType = "PackageProfile"
    End If
  End Sub

  Public Sub New(ByVal ppc As PersistedPropertiesCollection, ByVal isDefault As Boolean)
    Me.New(ppc)
    _isDefault = isDefault
  End Sub

  Public ReadOnly Property PPC() As PersistedPropertiesCollection
    Get
      Return _ppc
    End Get
  End Property

  Public ReadOnly Property IsDefaultProfile() As Boolean
    Get
      Return _isDefault
    End Get
  End Property

  ''' <summary>
  ''' Only a ChildElement can hold a name, so on any other collection the getter returns "(default)"
  ''' and the setter does nothing.
  ''' </summary>
  Public Property Name() As String
    Get
      If TypeOf _ppc Is ChildElement Then
        Return DirectCast(_ppc, ChildElement).Name
      Else
        Return DEFAULT_NAME
      End If
    End Get
    Set(ByVal Value As String)
      If TypeOf _ppc Is ChildElement Then
        DirectCast(_ppc, ChildElement).Name = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns a non-default profile in both branches. A ChildElement is cloned and then renamed. Any
  ''' other collection is copied key by key into a new ChildElement created with the new name, so
  ''' cloning the default profile yields a named alternate profile.
  ''' </summary>
  Public Function Clone(ByVal newName As String) As PackagingProfile

    If TypeOf _ppc Is ChildElement Then
      Dim ce As ChildElement = CType(DirectCast(_ppc, ChildElement).Clone, ChildElement)
      Return New PackagingProfile(ce, False) With {.Name = newName}

    Else

      Dim ce As New ChildElement(newName, "")
      For Each s As String In _ppc.PropertyNames
        ' Keys whose value reads as Nothing are skipped, so the copy holds only keys that carry a
        ' value.
        If _ppc.GetValue(s, Nothing) IsNot Nothing Then
          ce.SetValue(s, _ppc.GetValue(s, Nothing))
        End If
      Next
      Return New PackagingProfile(ce, False)

    End If

  End Function

  ''' <summary>
  ''' Replaces rather than merges: all existing keys are cleared first, so a key missing from the
  ''' source is lost, and then each non-Nothing source value is copied across.
  ''' </summary>
  Public Sub CopyFrom(ByVal sourcePPC As PersistedPropertiesCollection)

    _ppc.Clear()
    For Each s As String In sourcePPC.PropertyNames
      If sourcePPC.GetValue(s, Nothing) IsNot Nothing Then
        _ppc.SetValue(s, sourcePPC.GetValue(s, Nothing))
      End If
    Next

  End Sub

  Public Property OtherFilesSource() As String
    Get
      Return _ppc.GetString("OtherSource", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("OtherSource", Value)
    End Set
  End Property

  Public Property AdditionalFilesSource() As String
    Get
      Return _ppc.GetString("AdditionalSource", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("AdditionalSource", Value)
    End Set
  End Property

  Public Property PackageRootPath() As String
    Get
      Return _ppc.GetString("RootPath", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("RootPath", Value)
    End Set
  End Property

  ''' <summary>
  ''' Defaults apply only while a key is unset. An unset profile reads "data", "media", "lesson.xml"
  ''' and "imsmanifest.xml" for these four names, while the source, path, template and zip settings
  ''' fall back to an empty string.
  ''' </summary>
  Public Property DataPath() As String
    Get
      Return _ppc.GetString("DataPath", "data")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("DataPath", Value)
    End Set
  End Property

  Public Property MediaPath() As String
    Get
      Return _ppc.GetString("MediaPath", "media")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("MediaPath", Value)
    End Set
  End Property

  Public Property OtherFilesPath() As String
    Get
      Return _ppc.GetString("OtherPath", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("OtherPath", Value)
    End Set
  End Property

  Public Property AdditionalFilesPath() As String
    Get
      Return _ppc.GetString("AdditionalPath", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("AdditionalPath", Value)
    End Set
  End Property

  Public Property LessonFilename() As String
    Get
      Return _ppc.GetString("LessonFilename", "lesson.xml")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("LessonFilename", Value)
    End Set
  End Property

  Public Property ManifestFilename() As String
    Get
      Return _ppc.GetString("ManifestFilename", "imsmanifest.xml")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("ManifestFilename", Value)
    End Set
  End Property

  Public Property ManifestType() As ManifestTypes
    Get
      ' Stored as an integer and turned back into the enum on read, with standard when the key is
      ' unset.
      Return _ppc.GetInt("ManifestType", ManifestTypes.standard)
    End Get
    Set(ByVal Value As ManifestTypes)
      _ppc.SetInt("ManifestType", Value)
    End Set
  End Property

  Public Property ManifestTemplate() As String
    Get
      Return _ppc.GetString("ManifestTemplate", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("ManifestTemplate", Value)
    End Set
  End Property

  Public Property DontPackageMedia() As Boolean
    Get
      Return _ppc.GetBoolean("DontPackageMedia", False)
    End Get
    Set(ByVal Value As Boolean)
      _ppc.SetBoolean("DontPackageMedia", Value)
    End Set
  End Property

  Public Property ZipFilename() As String
    Get
      Return _ppc.GetString("ZipFilename", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("ZipFilename", Value)
    End Set
  End Property

  Public Property OptimizeFlags() As cytaRio.LessonOptimizeFlags
    Get
      ' Stored as an integer. When unset, the flags read as TrimMetaData combined with
      ' StripRepeatedPictureMetadata, so both optimizations are on by default, while the XML
      ' output flags below default to None.
      Return _ppc.GetInt("LessonOptimizeFlags", CInt(cytaRio.LessonOptimizeFlags.TrimMetaData Or cytaRio.LessonOptimizeFlags.StripRepeatedPictureMetadata))
    End Get
    Set(ByVal Value As cytaRio.LessonOptimizeFlags)
      _ppc.SetInt("LessonOptimizeFlags", Value)
    End Set
  End Property

  Public Property LessonXMLOutputFlags() As cytaRio.XMLOutputFlags
    Get
      Return _ppc.GetInt("LessonXMLOutputFlags", CInt(cytaRio.XMLOutputFlags.None))
    End Get
    Set(ByVal Value As cytaRio.XMLOutputFlags)
      _ppc.SetInt("LessonXMLOutputFlags", Value)
    End Set
  End Property

  '--- Temporary properties ---

  Public Property MediaSourcePath() As String
    Get
      Return _ppc.GetString("MediaSourcePath", "")
    End Get
    Set(ByVal Value As String)
      _ppc.SetString("MediaSourcePath", Value)
    End Set
  End Property

  ''' <summary>
  ''' Builds a packageProfile root that carries the profile name as an attribute and has the
  ''' collection's XML as its one child, which is the shape the shared validation and file loading
  ''' below check for. The raw document is then reformatted through cytaRio.XmlFormatter with
  ''' NoXMLStandalone.
  ''' </summary>
  Public Function ToProfileXML() As XmlDocument
    Dim doc As New XmlDocument
    ' Whitespace is kept in the document handed to the formatter.
    doc.PreserveWhitespace = True

    Dim rootnode As XmlElement = doc.CreateElement("packageProfile")
    rootnode.SetAttribute("name", Me.Name)

    rootnode.AppendChild(_ppc.ToXml(doc, False))
    doc.AppendChild(rootnode)

    Return cytaRio.XmlFormatter.GetFormattedXml(doc.OuterXml, cytaRio.XMLOutputFlags.NoXMLStandalone)

  End Function

  '--- Static functions ---

  Public Shared Function IsValidProfileInfoXML(ByVal filename As String, ByRef errorMessage As String) As Boolean
    ' Runs its checks in order: the file parses, it has a root element, the root is named
    ' packageProfile, the root has a first child, and that child converts through
    ' ChildElement.FromXml to something other than Nothing. The first failing check sets
    ' errorMessage and returns False.
    Dim doc As New XmlDocument
    ' With no resolver, loading does not fetch external DTDs or entities that the file refers to.
    doc.XmlResolver = Nothing

    Try
      doc.Load(filename)
    Catch ex As Exception
      errorMessage = ex.Message
      Return False
    End Try

    ' Only the root element is examined, so a leading XML declaration or comment is passed
    ' over.
    If doc.DocumentElement Is Nothing Then
      errorMessage = "File is empty."
      Return False
    ElseIf doc.DocumentElement.Name <> "packageProfile" Then
      errorMessage = "Root node is not a <packageProfile> element."
      Return False
    ElseIf doc.DocumentElement.FirstChild Is Nothing Then
      errorMessage = "Profile properties element not found."
      Return False
    End If

    ' Exceptions raised by the conversion are reported through errorMessage instead of propagating
    ' to the caller.
    Try
      If ChildElement.FromXml(TryCast(doc.DocumentElement.FirstChild, XmlElement)) Is Nothing Then
        errorMessage = "Profile properties element has an invalid format."
        Return False
      End If
    Catch ex As Exception
      errorMessage = ex.Message
      Return False
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Returns Nothing on any failure, and the validation message is dropped, so callers cannot tell
  ''' why. On success the file is loaded again and its first child is converted into a non-default
  ''' profile.
  ''' </summary>
  Public Shared Function FromProfileXMLFile(ByVal filename As String) As PackagingProfile

    Dim em As String = ""
    If Not IsValidProfileInfoXML(filename, em) Then Return Nothing

    Try
      Dim doc As New XmlDocument
      doc.XmlResolver = Nothing
      doc.Load(filename)
      Dim ce As ChildElement = ChildElement.FromXml(CType(doc.DocumentElement.FirstChild, XmlElement))
      Return New PackagingProfile(ce, False)
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

End Class
