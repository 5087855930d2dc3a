' Removes obsolete, blank and undefined properties from lesson and storyboard data, editing the
' collections in place. OptimizeLesson runs lesson-wide passes selected by LessonOptimizeFlags,
' with the shared DefaultFlags as the fallback selection. OptimizeStoryboard routes each
' storyboard by its lower-cased SBType. Command and sequencer storyboards are checked against
' field definitions read from the project properties. Other known types are filtered against
' hard-coded keep lists, then get remediation and child-element cleanup. In the definition-driven
' path, getCommandDefinition, getFieldType and doesPropertyMatchType keep a property only when its
' stored value fits the CommandFieldTypes number its definition declares, and the project-property
' readers fall back to empty collections so lookups chain without Nothing checks.
Imports System.Drawing
Imports Impression.Persistence
Public Class Optimizer
  ''' <summary>
  ''' Shared by all callers. The overload without a flags argument reads it at call time, so
  ''' changing it affects every later such call. With its initial value none, OptimizeLesson drops
  ''' only the two obsolete lesson properties.
  ''' </summary>
  Public Shared Property DefaultFlags As LessonOptimizeFlags = LessonOptimizeFlags.none

  Public Shared Sub OptimizeLesson(lesson As Lesson, projectProps As PersistedPropertiesCollection)
    OptimizeLesson(lesson, DefaultFlags, projectProps)
  End Sub
  ''' <summary>
  ''' Does nothing for a Nothing lesson. The two obsolete properties are removed on every call. The
  ''' later passes each run only when their bit is set in flags, and they run in the order written.
  ''' Each If converts the masked flag value to Boolean, so any non-zero result counts as set.
  ''' </summary>
  Public Shared Sub OptimizeLesson(lesson As Lesson, flags As LessonOptimizeFlags, projectProps As PersistedPropertiesCollection)
    If lesson IsNot Nothing Then
      lesson.Properties.Remove("Tokens")             'Remove obsolete props
      lesson.Properties.Remove("PreviewLocation")      'Remove obsolete props
      If flags <> LessonOptimizeFlags.none Then
        If (flags And LessonOptimizeFlags.removeEmptyMaps) Then
          ' Iterates a clone of the map collection so lesson.Maps can lose entries inside the
          ' loop; removal is by map name.
          Dim maps As LessonMapCollection = lesson.Maps.Clone(False)
          For Each map As LessonMap In maps
            If map.Length = 0 Then
              lesson.Maps.Remove(map.Name)
            End If
          Next
        End If
        ' Runs after the empty-map pass, so only surviving maps decide whether a storyboard is
        ' mapped. A lesson with no maps left loses every storyboard here, because
        ' isMappedStoryboard then returns False for each one.
        If (flags And LessonOptimizeFlags.removeOrphanedStoryboards) Then
          Dim sbs As StoryboardCollection = lesson.Storyboards.Clone(False)
          For Each sb As Storyboard In sbs
            If Not isMappedStoryboard(lesson, sb) Then
              lesson.Storyboards.Remove(sb.SBID)
            End If
          Next
        End If
        ' Applies to each storyboard's own properties and to each of its children, which are
        ' passed as property collections. removeBlankProperties recurses into nested collections
        ' itself. Only blank entries are removed, never a storyboard or child.
        If (flags And LessonOptimizeFlags.removeBlankProps) Then
          For Each sb As Storyboard In lesson.Storyboards
            removeBlankProperties(sb.Properties)
            For i As Integer = 0 To sb.Children.Count - 1
              removeBlankProperties(sb.Children(i))
            Next
          Next
        End If
        ' Clears the audit fields on the lesson, and LastModified on each storyboard's own
        ' properties; the children of a storyboard are not touched by this pass.
        If (flags And LessonOptimizeFlags.removeLastModified) Then
          With lesson.Properties
            .Remove("ModifiedDate")
            .Remove("ModifiedBy")
            .Remove("ExportedDate")
            .Remove("ExportedBy")
            .Remove("PackagedDate")
            .Remove("PackagedBy")
            .Remove("ImportedDate")
            .Remove("ImportedBy")
          End With
          For Each sb As Storyboard In lesson.Storyboards
            sb.Properties.Remove("LastModified")
          Next
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Command and sequencer types are pruned against definitions in projectProps. Every other type
  ''' is pruned against the fixed lists in isGeneralSBProperty and isSBTypeSpecificProperty, but
  ''' only when canOptimizeStoryboard accepts it, so an unrecognized SBType leaves the storyboard
  ''' unchanged. Each sequencer type is accepted with and without a space. sb must not be Nothing,
  ''' since SBType is read before any check.
  ''' </summary>
  Public Shared Sub OptimizeStoryboard(sb As Storyboard, projectProps As PersistedPropertiesCollection)
    Select Case LCase(sb.SBType)
      Case "command"
        optimizeCommandStoryboard(sb, projectProps)
      Case "audio sequencer", "audiosequencer", "time sequencer", "timesequencer", "command sequencer", "commandsequencer"
        optimizeSequencerStoryboard(sb, projectProps)
      Case Else
        If canOptimizeStoryboard(sb) Then
          ' The names are captured before any removal so the loop below can remove from
          ' sb.Properties. For example, 'Background' on a title storyboard is in neither keep list
          ' and is removed, while on a canvas it is kept by isSBTypeSpecificProperty.
          Dim props As New ArrayList
          For Each propName As String In sb.Properties.PropertyNames
            props.Add(propName)
          Next
          For Each propName As String In props
            Dim remove As Boolean = True
            If isGeneralSBProperty(propName) Then remove = False
            If isSBTypeSpecificProperty(sb.SBType, propName) Then remove = False
            If remove Then sb.Properties.Remove(propName)
          Next
          ' Runs after the keep-list filter. Remediation names pass that filter as general
          ' properties, and this call then strips the ones that do not apply to the storyboard's
          ' type and remediation settings.
          cleanupRemediation(sb)
          Select Case sb.SBType.ToLower
            Case "command"
            Case "audio sequencer", "audiosequencer", "time sequencer", "timesequencer", "command sequencer", "commandsequencer"
            Case "canvas"
              ' Walks children from last to first because each cleanup may remove the current
              ' child from sb.Children. Going backwards keeps the indices of children not yet
              ' visited unchanged.
              For i As Integer = sb.Children.Count - 1 To 0 Step -1
                cleanupCanvasElement(sb, sb.Children(i))
              Next
            Case "flashvideo"
              For i As Integer = sb.Children.Count - 1 To 0 Step -1
                cleanupVideoStep(sb, sb.Children(i))
              Next
            Case "menu"
              For i As Integer = sb.Children.Count - 1 To 0 Step -1
                cleanupMenuItem(sb, sb.Children(i))
              Next
            ' These types are not filtered child by child; their child elements are discarded
            ' entirely.
            Case "title", "summary", "richtext", "flashobject", "placeholder", "container", "simulation", "multiple-choice text", "multiple-choice graphics", "matching text to text", "matching text to graphics"
              sb.Children.Clear()
            Case ""
              sb.Children.Clear()
          End Select
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Returns True as soon as any map contains sb. With no maps it returns False, which makes the
  ''' orphan pass in OptimizeLesson remove the storyboard.
  ''' </summary>
  Protected Shared Function isMappedStoryboard(lesson As Lesson, sb As Storyboard) As Boolean
    For Each map As LessonMap In lesson.Maps
      If map.Contains(sb) Then Return True
    Next
    Return False
  End Function
  ''' <summary>
  ''' Recursively drops entries whose value is blank: an AssetData with an empty Filename, a
  ''' LocationData whose StartPoint and EndPoint are both empty, or an empty String. Nested property
  ''' collections, and each element of a nested child collection, are cleaned in turn but are
  ''' themselves kept even if they end up empty. Values of any other type, such as Booleans or
  ''' numbers, are never removed. A Nothing collection is ignored.
  ''' </summary>
  Protected Shared Sub removeBlankProperties(props As PersistedPropertiesCollection)
    If props IsNot Nothing Then
      Dim propNames As New ArrayList
      For Each propName As String In props.PropertyNames
        propNames.Add(propName)   'Copy to list so we can modify original collection whilst iterating
      Next
      For Each propName As String In propNames
        If TypeOf props.GetValue(propName, Nothing) Is AssetData Then
          If props.GetAsset(propName, New AssetData("", "", "", Nothing)).Filename = "" Then props.Remove(propName)
        ElseIf TypeOf props.GetValue(propName, Nothing) Is LocationData Then
          If props.GetLocation(propName, New LocationData("", "", "")).StartPoint = "" And props.GetLocation(propName, New LocationData("", "", "")).EndPoint = "" Then props.Remove(propName)
        ElseIf TypeOf props.GetValue(propName, Nothing) Is String Then
          If props.GetString(propName, "") = "" Then props.Remove(propName)
        ElseIf TypeOf props.GetValue(propName, Nothing) Is PersistedPropertiesCollection Then
          removeBlankProperties(props.GetPPC(propName, New PersistedPropertiesCollection("properties")))
        ElseIf TypeOf props.GetValue(propName, Nothing) Is ChildElementCollection Then
          Dim children As ChildElementCollection = props.GetCEC(propName, New ChildElementCollection("children"))
          For i As Integer = 0 To children.Count - 1
            removeBlankProperties(children(i))
          Next
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Gates the keep-list path in OptimizeStoryboard. Returns True for the presentation and question
  ''' types that isSBTypeSpecificProperty knows. Returns False for command and sequencer types,
  ''' which are pruned from definitions instead. Any other or empty type also returns False and is
  ''' then left as is.
  ''' </summary>
  Protected Shared Function canOptimizeStoryboard(sb As Storyboard) As Boolean
    If sb Is Nothing Then Return False
    Select Case sb.SBType.ToLower
      Case "canvas", "flashvideo", "richtext", "flashobject"
        Return True
      Case "title", "container", "summary", "placeholder", "menu", "multiple-choice text", "matching text to text", "simulation", "multiple-choice graphics", "matching text to graphics"
        Return True
      Case "audiosequencer", "audio sequencer", "timesequencer", "time sequencer", "commandsequencer", "command sequencer", "command"
        Return False
      Case Else
        Return False
    End Select
  End Function
  ''' <summary>
  ''' Case-insensitive check against the properties every storyboard type may keep; 'NarrationText'
  ''' and 'narrationtext' both return True. Remediation names are listed here so question types
  ''' retain them, and cleanupRemediation later removes them where they do not apply.
  ''' removeUndefinedProperties also uses this check when checkGeneralProps is True.
  ''' </summary>
  Protected Shared Function isGeneralSBProperty(propertyName As String) As Boolean
    Dim result As Boolean = True
    Select Case propertyName.ToLower
      Case "lastmodified" : Return result
      Case "configuration" : Return result
      Case "objectiveid" : Return result
      Case "references" : Return result
      Case "user1" : Return result
      Case "productionnotes" : Return result
      Case "studenttext" : Return result
      Case "studentdirections" : Return result
      Case "alternatedirections" : Return result
      Case "secondarytext" : Return result
      Case "narrationtext" : Return result
      Case "narrationfile" : Return result
      Case "backbuttonenabled" : Return result
      Case "nextbuttonenabled" : Return result
      Case "completewhen" : Return result
      Case "autoadvancewhen" : Return result
      Case "ispracticequestion" : Return result
      Case "remediationtype" : Return result
      Case "remediationrange" : Return result
      Case "remedmessagecorrect" : Return result
      Case "remedmessagecorrectincomplete" : Return result
      Case "remedmessagesomecorrect" : Return result
      Case "remedmessageincorrect" : Return result
      Case "commands" : Return result
      Case "additionalaudio" : Return result
      Case "remednarrationcorrect" : Return result
      Case "remednarrationcorrectincomplete" : Return result
      Case "remednarrationsomecorrect" : Return result
      Case "remednarrationincorrect" : Return result
    End Select
    Return False
  End Function
  ''' <summary>
  ''' Returns whether propertyName is in sbType's own keep list, comparing both in lower case.
  ''' Container and empty types keep nothing beyond the general list. Command and sequencer types
  ''' return True for any name. A type matched by no case falls through to result, so it too returns
  ''' True for every name. Example: ('menu', 'BackgroundAlpha') gives True and ('menu', 'ItemTitle')
  ''' gives False.
  ''' </summary>
  Protected Shared Function isSBTypeSpecificProperty(sbType As String, propertyName As String) As Boolean
    Dim result As Boolean = True
    Select Case sbType.ToLower
      Case "title"
        Select Case propertyName.ToLower
          Case "titletext", "additionaltext" : Return True
          Case Else : Return False
        End Select
      Case "summary"
        Select Case propertyName.ToLower
          Case "summarytext" : Return True
          Case Else : Return False
        End Select
      Case "richtext"
        Select Case propertyName.ToLower
          Case "background", "backgroundalpha", "rtftext" : Return True
          Case Else : Return False
        End Select
      Case "canvas"
        Select Case propertyName.ToLower
          Case "background" : Return True
          Case Else : Return False
        End Select
      Case "flashvideo"
        Select Case propertyName.ToLower
          Case "alternatecontroller", "autoplay", "loop", "stepped", "video" : Return True
          Case Else : Return False
        End Select
      Case "flashobject"
        Select Case propertyName.ToLower
          Case "flashobject", "background", "configurationfile", "initialcommand", "objectdata" : Return True
          Case Else : Return False
        End Select
      Case "placeholder"
        Select Case propertyName.ToLower
          Case "placeholdertype", "placeholderdata", "asset" : Return True
          Case Else : Return False
        End Select
      Case "menu"
        Select Case propertyName.ToLower
          Case "background", "backgroundalpha" : Return True
          Case Else : Return False
        End Select
      Case "container"
        Return False
      Case "simulation"
        Select Case propertyName.ToLower
          Case "simulationfile", "simulationtype" : Return True
          Case "isquestion", "ispracticequestion" : Return True
          Case "snapshot" : Return True
          Case "initialsequence" : Return True
          Case "rules" : Return True
          Case "finalsequence" : Return True
          Case "graphic", "asset" : Return True
          Case Else : Return False
        End Select
      Case "audiosequencer", "audio sequencer", "timesequencer", "time sequencer", "commandsequencer", "command sequencer", "command"
        Return True
      Case "multiple-choice text", "multiple-choice graphics"
        Select Case propertyName.ToLower
          Case "question", "graphic", "asset" : Return True
          Case "answer", "distractor1", "distractor2", "distractor3" : Return True
          Case "remedmessagecorrect", "remedmessageincorrect1", "remedmessageincorrect2", "remedmessageincorrect3" : Return True
          Case "remednarrationcorrect", "remednarrationincorrect1", "remednarrationincorrect2", "remednarrationincorrect3" : Return True
          Case Else : Return False
        End Select
      Case "matching text to text", "matching text to graphics"
        Select Case propertyName.ToLower
          Case "directions", "graphic", "asset" : Return True
          Case "question1", "question2", "question3", "question4", "question5" : Return True
          Case "answer1", "answer2", "answer3", "answer4", "answer5" : Return True
          Case "distractor" : Return True
          Case Else : Return False
        End Select
      Case ""
        Return False
    End Select
    Return result
  End Function
  ''' <summary>
  ''' Removes remediation properties that the storyboard's type or its RemediationType setting
  ''' cannot use. Non-question types lose all of them, and simulation keeps only IsPracticeQuestion.
  ''' Question types are pruned according to the semicolon-terminated options found in
  ''' RemediationType.
  ''' </summary>
  Protected Shared Sub cleanupRemediation(sb As Storyboard)
    Select Case sb.SBType.ToLower
      Case "title", "summary", "richtext", "canvas", "flashvideo", "flashobject", "placeholder", "menu", "container", ""
        sb.Properties.Remove("IsPracticeQuestion")
        sb.Properties.Remove("RemediationType")
        sb.Properties.Remove("RemediationRange")
        sb.Properties.Remove("RemedMessageCorrect")
        sb.Properties.Remove("RemedMessageCorrectIncomplete")
        sb.Properties.Remove("RemedMessageSomeCorrect")
        sb.Properties.Remove("RemedMessageIncorrect")
        sb.Properties.Remove("RemedMessageIncorrect1")
        sb.Properties.Remove("RemedMessageIncorrect2")
        sb.Properties.Remove("RemedMessageIncorrect3")
        sb.Properties.Remove("RemedNarrationCorrect")
        sb.Properties.Remove("RemedNarrationCorrectIncomplete")
        sb.Properties.Remove("RemedNarrationSomeCorrect")
        sb.Properties.Remove("RemedNarrationIncorrect")
        sb.Properties.Remove("RemedNarrationIncorrect1")
        sb.Properties.Remove("RemedNarrationIncorrect2")
        sb.Properties.Remove("RemedNarrationIncorrect3")
      Case "simulation"
        sb.Properties.Remove("RemediationType")
        sb.Properties.Remove("RemediationRange")
        sb.Properties.Remove("RemedMessageCorrect")
        sb.Properties.Remove("RemedMessageCorrectIncomplete")
        sb.Properties.Remove("RemedMessageSomeCorrect")
        sb.Properties.Remove("RemedMessageIncorrect")
        sb.Properties.Remove("RemedMessageIncorrect1")
        sb.Properties.Remove("RemedMessageIncorrect2")
        sb.Properties.Remove("RemedMessageIncorrect3")
        sb.Properties.Remove("RemedNarrationCorrect")
        sb.Properties.Remove("RemedNarrationCorrectIncomplete")
        sb.Properties.Remove("RemedNarrationSomeCorrect")
        sb.Properties.Remove("RemedNarrationIncorrect")
        sb.Properties.Remove("RemedNarrationIncorrect1")
        sb.Properties.Remove("RemedNarrationIncorrect2")
        sb.Properties.Remove("RemedNarrationIncorrect3")
      Case "multiple-choice text", "multiple-choice graphics", "matching text to text", "matching text to graphics"
        ' Read once and lowered, so every Contains test below is case-insensitive, and any
        ' rewritten value stored back is in lower case.
        Dim remedType As String = sb.Properties.GetString("RemediationType", "").ToLower
        Select Case sb.SBType.ToLower
          Case "multiple-choice text", "multiple-choice graphics"
            ' For multiple-choice types the extended option is rewritten to custom messages and
            ' the two extended-only message and narration pairs are dropped. Example: 'extended
            ' messages;storyboard range;' becomes 'custom messages;storyboard range;'.
            If remedType.ToLower.Contains("extended messages;") Then
              remedType = modGeneric.Replace(remedType, "extended messages;", "custom messages;", True)
              sb.Properties.SetString("RemediationType", remedType, EncodingTypes.None)
              sb.Properties.Remove("RemedMessageCorrectIncomplete")
              sb.Properties.Remove("RemedMessageSomeCorrect")
              sb.Properties.Remove("RemedNarrationCorrectIncomplete")
              sb.Properties.Remove("RemedNarrationSomeCorrect")
            End If
          Case "matching text to text", "matching text to graphics"
            ' For matching types the per-response option is deleted from the value, and its
            ' numbered incorrect messages and narrations are removed. A value of just
            ' 'per-response messages;' becomes empty, so the cascade below then removes every
            ' remediation message and the range as well.
            If remedType.ToLower.Contains("per-response messages;") Then
              remedType = modGeneric.Replace(remedType, "per-response messages;", "", True)
              sb.Properties.SetString("RemediationType", remedType, EncodingTypes.None)
              sb.Properties.Remove("RemedMessageIncorrect1")
              sb.Properties.Remove("RemedMessageIncorrect2")
              sb.Properties.Remove("RemedMessageIncorrect3")
              sb.Properties.Remove("RemedNarrationIncorrect1")
              sb.Properties.Remove("RemedNarrationIncorrect2")
              sb.Properties.Remove("RemedNarrationIncorrect3")
            End If
        End Select
        ' Nested cascade: without extended messages the partial-correct entries go; without custom
        ' messages as well, the general incorrect entries go; without per-response too, the
        ' correct entries go. Tracing 'custom messages;storyboard range;' from the multiple-choice
        ' example: the partial-correct entries go, Correct and Incorrect stay, the numbered
        ' entries go in the next block, and RemediationRange stays.
        If Not remedType.ToLower.Contains("extended messages;") Then
          sb.Properties.Remove("RemedMessageCorrectIncomplete")
          sb.Properties.Remove("RemedMessageSomeCorrect")
          sb.Properties.Remove("RemedNarrationCorrectIncomplete")
          sb.Properties.Remove("RemedNarrationSomeCorrect")
          If Not remedType.Contains("custom messages;") Then
            sb.Properties.Remove("RemedMessageIncorrect")
            sb.Properties.Remove("RemedNarrationIncorrect")
            If Not remedType.Contains("per-response messages;") Then
              sb.Properties.Remove("RemedMessageCorrect")
              sb.Properties.Remove("RemedNarrationCorrect")
            End If
          End If
        End If
        If Not remedType.ToLower.Contains("per-response messages;") Then
          sb.Properties.Remove("RemedMessageIncorrect1")
          sb.Properties.Remove("RemedMessageIncorrect2")
          sb.Properties.Remove("RemedMessageIncorrect3")
          sb.Properties.Remove("RemedNarrationIncorrect1")
          sb.Properties.Remove("RemedNarrationIncorrect2")
          sb.Properties.Remove("RemedNarrationIncorrect3")
        End If
        If Not remedType.Contains("storyboard range;") Then
          sb.Properties.Remove("RemediationRange")
        End If
    End Select
  End Sub
  ''' <summary>
  ''' Keeps only the five listed step fields on a video step child, compared case-insensitively. A
  ''' child left with Length 0 is removed from sb.Children, which is why OptimizeStoryboard walks
  ''' children backwards. A surviving child is retyped as videoStep.
  ''' </summary>
  Protected Shared Sub cleanupVideoStep(sb As Storyboard, ce As ChildElement)
    Dim props As New ArrayList
    For Each propName As String In ce.PropertyNames
      props.Add(propName)
    Next
    For Each propName As String In props
      Select Case propName.ToLower
        Case "StepText".ToLower, "StepDirections".ToLower, "StepNotes".ToLower, "StepNarration".ToLower, "Tags".ToLower
        Case Else : ce.Remove(propName)
      End Select
    Next
    If ce.Length = 0 Then
      sb.Children.Remove(ce)
    Else
      ce.ElementType = "videoStep"
    End If
  End Sub
  ''' <summary>
  ''' Same pattern as cleanupVideoStep with a keep list of ItemTitle and Destination. Survivors are
  ''' retyped as menuItem.
  ''' </summary>
  Protected Shared Sub cleanupMenuItem(sb As Storyboard, ce As ChildElement)
    Dim props As New ArrayList
    For Each propName As String In ce.PropertyNames
      props.Add(propName)
    Next
    For Each propName As String In props
      Select Case propName.ToLower
        Case "ItemTitle".ToLower, "Destination".ToLower
        Case Else : ce.Remove(propName)
      End Select
    Next
    If ce.Length = 0 Then
      sb.Children.Remove(ce)
    Else
      ce.ElementType = "menuItem"
    End If
  End Sub
  ''' <summary>
  ''' Unlike the video and menu cleanups, this removes named properties instead of keeping a fixed
  ''' list, so any property not named here survives. Removal depends first on DisplayType and then
  ''' on actionType. An element left with Length 0 is removed from sb.Children; otherwise it is
  ''' retyped as canvasElement.
  ''' </summary>
  Protected Shared Sub cleanupCanvasElement(sb As Storyboard, ce As ChildElement)
    'remove obsolete props
    ce.Remove("StepText")
    ce.Remove("StepDirections")
    ce.Remove("StepNotes")
    ce.Remove("StepNarration")
    ce.Remove("ItemTitle")
    'remove diplayType-specific props
    Select Case ce.GetString("DisplayType", "").ToLower
      Case "shape"
        If Not ce.GetBoolean("UseCustomColor", False) Then
          ce.Remove("UseCustomColor")
          ce.Remove("CustomColor")
        End If
        If Not ce.GetBoolean("UseCustomWidth", False) Then
          ce.Remove("UseCustomWidth")
          ce.Remove("CustomWidth")
        End If
        ce.Remove("UseCustomFont")
        ce.Remove("CustomFont")
        ce.Remove("Text")
        ce.Remove("AutosizeGraphic")
        ce.Remove("Graphic")
      Case "text"
        If Not ce.GetBoolean("UseCustomColor", False) Then
          ce.Remove("UseCustomColor")
          ce.Remove("CustomColor")
        End If
        If Not ce.GetBoolean("UseCustomFont", False) Then
          ce.Remove("UseCustomFont")
          ce.Remove("CustomFont")
        End If
        If ce.GetString("Text", "") = "" Then
          ce.Remove("Text")
        End If
        ce.Remove("UseCustomWidth")
        ce.Remove("CustomWidth")
        ce.Remove("ShapeType")
        ce.Remove("AutosizeGraphic")
        ce.Remove("Graphic")
      Case "graphic"
        If ce.GetAsset("Graphic", New AssetData("", "", "", Nothing)).Filename = "" Then
          ce.Remove("Graphic")
        End If
        If Not ce.GetBoolean("AutosizeGraphic", False) Then
          ce.Remove("AutosizeGraphic")
        End If
        ce.Remove("UseCustomColor")
        ce.Remove("CustomColor")
        ce.Remove("UseCustomFont")
        ce.Remove("CustomFont")
        ce.Remove("UseCustomWidth")
        ce.Remove("CustomWidth")
        ce.Remove("ShapeType")
        ce.Remove("Text")
      Case ""
        ce.Remove("UseCustomColor")
        ce.Remove("CustomColor")
        ce.Remove("UseCustomFont")
        ce.Remove("CustomFont")
        ce.Remove("UseCustomWidth")
        ce.Remove("CustomWidth")
        ce.Remove("ShapeType")
        ce.Remove("Text")
        ce.Remove("AutosizeGraphic")
        ce.Remove("Graphic")
    End Select

    'remove actionType specific content
    If ce.GetString("actionType", "").ToLower <> "jump" Then ce.Remove("Destination")
    If ce.GetString("actionType", "").ToLower <> "popuptext" Then ce.Remove("PopupText")
    If ce.GetString("actionType", "").ToLower <> "popupgraphic" Then ce.Remove("PopupGraphic")
    If ce.GetString("actionType", "").ToLower <> "playsound" Then ce.Remove("Sound")
    If ce.GetString("actionType", "").ToLower <> "hyperlink" Then ce.Remove("Hyperlink")
    If ce.GetString("actionType", "").ToLower <> "command" Then ce.Remove("Command")
    If ce.GetString("actionType", "").ToLower <> "displayrange" Then ce.Remove("Range")
    If ce.Length = 0 Then
      sb.Children.Remove(ce)
    Else
      ce.ElementType = "canvasElement"
    End If
  End Sub
  ''' <summary>
  ''' Finds the definition named by the storyboard's CommandType among the project's command
  ''' definitions. It then prunes the storyboard's properties against that definition's Fields, the
  ''' general properties and the reserved fields. Nothing is removed when either argument is
  ''' Nothing, when no definition has that name, or when the definition has no Fields collection.
  ''' </summary>
  Protected Shared Sub optimizeCommandStoryboard(sb As Storyboard, projectProps As PersistedPropertiesCollection)
    If sb IsNot Nothing AndAlso projectProps IsNot Nothing Then
      Dim commands As ChildElementCollection = getSBTypeSpecificProperties(projectProps, "command").GetCEC("commands", New ChildElementCollection("children"))
      Dim commandType As String = sb.Properties.GetString("CommandType", "")
      Dim commandDef As ChildElement = getCommandDefinition(commands, commandType)
      If commandDef IsNot Nothing Then
        'remove undefined props
        Dim fields As ChildElementCollection = commandDef.GetCEC("Fields", Nothing)
        If fields IsNot Nothing Then
          removeUndefinedProperties(sb.Properties, fields, getReservedPropertyFields(sb, commandDef), True)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Prunes a sequencer's own properties against the field list for its type, then prunes each
  ''' command child against its definition. The lookups default to empty collections, so when the
  ''' project properties have no entry for the type, fields is empty rather than Nothing.
  ''' getFieldType then returns NotAvailable for every name, and only general and reserved
  ''' properties survive.
  ''' </summary>
  Protected Shared Sub optimizeSequencerStoryboard(sb As Storyboard, projectProps As PersistedPropertiesCollection)
    If sb IsNot Nothing AndAlso projectProps IsNot Nothing Then
      Dim commandType As String = ""
      Select Case LCase(sb.SBType)
        ' Maps both spellings of each type to the key read under sbTypeSpecific; the type's fields
        ' and its command definitions both come from that one entry.
        Case "audiosequencer", "audio sequencer" : commandType = "audioSequencer"
        Case "timesequencer", "time sequencer" : commandType = "timeSequencer"
        Case "commandsequencer", "command sequencer" : commandType = "commandSequencer"
      End Select
      Dim sbTypeSpecific As PersistedPropertiesCollection = getSBTypeSpecificProperties(projectProps, commandType)
      Dim fields As ChildElementCollection = sbTypeSpecific.GetCEC("fields", New ChildElementCollection("children"))
      'remove undefined props
      removeUndefinedProperties(sb.Properties, fields, getReservedPropertyFields(sb, sbTypeSpecific), True)
      'remove undefined cec props
      Dim commands As ChildElementCollection = sbTypeSpecific.GetCEC("commands", New ChildElementCollection("children"))
      ' Children are matched to definitions by element Name. Audio and time sequencer children
      ' also keep a numeric Position through getReservedChildrenFields.
      removeUndefinedPropertiesFromCEC(sb.Children, commands, getReservedChildrenFields(sb, sbTypeSpecific))
    End If
  End Sub
  ''' <summary>
  ''' Prunes the command elements in each storyboard's Commands collection against definitions under
  ''' general/storyboardcommands, with no reserved fields and without the general-property
  ''' exemption. Storyboards without a Commands collection are skipped. A missing definitions
  ''' section yields an empty collection, so no command matches and nothing is removed.
  ''' </summary>
  Protected Shared Sub optimizeStoryboardCommands(lesson As Lesson, projectProps As PersistedPropertiesCollection)
    If lesson IsNot Nothing Then
      Dim sbCommands As ChildElementCollection = getGeneralProperties(projectProps).GetCEC("storyboardcommands", New ChildElementCollection("children"))
      Dim reservedFields As New ChildElementCollection("children")
      For Each sb As Storyboard In lesson.Storyboards
        removeUndefinedPropertiesFromCEC(sb.Properties.GetCEC("Commands", Nothing), sbCommands, reservedFields)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Values are stored as integers in a field definition's PropertyType and read back by
  ''' getFieldType, so each member's number is the contract. Members after Unknown count up from 1:
  ''' SingleLineTextSpellcheck is 1, SingleLineText is 2, and so on up to
  ''' LargeMultilineTextSpellcheck at 29. Inserting or reordering members would change the meaning
  ''' of stored values.
  ''' </summary>
  Protected Enum CommandFieldTypes
    ''' <summary>
    ''' Returned when definitions exist but none names the property; doesPropertyMatchType treats it
    ''' as no match.
    ''' </summary>
    NotAvailable = -1
    ''' <summary>
    ''' Returned when there are no definitions to check, or when the matching definition has no
    ''' PropertyType; doesPropertyMatchType treats it as a match.
    ''' </summary>
    Unknown = 0
    SingleLineTextSpellcheck
    SingleLineText
    MultilineTextSpellcheck
    MultilineText
    ListSingleSelect
    ListMultiselect
    Graphic
    Video
    Sound
    FlashFile
    GenericAsset
    BooleanValue
    Number
    OffsetXY
    Position
    Size
    Dimensions
    CoordinatePair
    Color
    Font
    StoryboardLocation
    StoryboardRange
    Spacing
    SectionBreak
    ElementInstructions
    Instructions
    SectionTitle
    LargeMultilineText
    LargeMultilineTextSpellcheck
  End Enum

  ''' <summary>
  ''' Removes every property of ppc that no source vouches for. A property is kept when
  ''' checkGeneralProps is True and it is a general storyboard property, or when its value fits the
  ''' type declared for it in fields or in reservedFields. Example: an Integer 'Duration' defined
  ''' with PropertyType 13 (Number) is kept; if it is defined as SingleLineText, it is removed
  ''' unless a reserved field declares it as Number. A Nothing fields collection keeps everything,
  ''' since getFieldType then yields Unknown.
  ''' </summary>
  Protected Shared Sub removeUndefinedProperties(ppc As PersistedPropertiesCollection, fields As ChildElementCollection, reservedFields As ChildElementCollection, checkGeneralProps As Boolean)
    Dim propNames As New ArrayList
    For Each propName As String In ppc.PropertyNames
      propNames.Add(propName)
    Next
    Dim remove As Boolean = True
    Dim fieldType As CommandFieldTypes = CommandFieldTypes.NotAvailable
    For Each propName As String In propNames
      remove = True
      If checkGeneralProps Then
        If isGeneralSBProperty(propName) Then remove = False
      End If
      fieldType = getFieldType(fields, propName)
      If doesPropertyMatchType(ppc, propName, fieldType) Then
        remove = False
      End If
      fieldType = getFieldType(reservedFields, propName)
      If doesPropertyMatchType(ppc, propName, fieldType) Then
        remove = False
      End If
      If remove Then ppc.Remove(propName)
    Next
  End Sub
  ''' <summary>
  ''' Only children whose ElementType is Command, in any case, are pruned, each against the
  ''' definition whose CommandName equals the child's Name. Other children, and commands with no
  ''' definition, are left alone. A definition without Fields keeps all of a child's properties.
  ''' </summary>
  Protected Shared Sub removeUndefinedPropertiesFromCEC(cec As ChildElementCollection, commands As ChildElementCollection, reservedFields As ChildElementCollection)
    If cec IsNot Nothing AndAlso commands IsNot Nothing Then
      For i As Integer = 0 To cec.Count - 1
        If cec(i).ElementType.ToLower = "Command".ToLower Then
          Dim commandDef As ChildElement = getCommandDefinition(commands, cec(i).Name)
          If commandDef IsNot Nothing Then
            removeUndefinedProperties(cec(i), commandDef.GetCEC("Fields", Nothing), reservedFields, False)
          End If
        End If
      Next
    End If
  End Sub
  ''' <summary>
  ''' Checks run in order: Unknown always matches, while NotAvailable and a Nothing value never do.
  ''' Nested collections and DateTime values match any declared type. Otherwise the value's runtime
  ''' type must belong to the declared type's family: a String matches the text and list types but
  ''' not Graphic, and a Rectangle matches only the offset, position, size and coordinate types.
  ''' </summary>
  Protected Shared Function doesPropertyMatchType(ppc As PersistedPropertiesCollection, propertyName As String, fieldType As CommandFieldTypes) As Boolean
    If fieldType = CommandFieldTypes.Unknown Then Return True
    If fieldType = CommandFieldTypes.NotAvailable Then Return False
    Dim value As Object = ppc.GetValue(propertyName, Nothing)
    If value Is Nothing Then Return False
    If TypeOf value Is PersistedPropertiesCollection Then Return True
    If TypeOf value Is ChildElementCollection Then Return True
    If TypeOf value Is DateTime Then Return True
    If TypeOf value Is AssetData Then
      Select Case fieldType
        Case CommandFieldTypes.Graphic, CommandFieldTypes.Video, CommandFieldTypes.Sound, CommandFieldTypes.FlashFile, CommandFieldTypes.GenericAsset : Return True
        Case Else : Return False
      End Select
    End If
    If TypeOf value Is Boolean Then
      Return fieldType = CommandFieldTypes.BooleanValue
    End If
    If TypeOf value Is ColorData Then
      Return fieldType = CommandFieldTypes.Color
    End If
    ' Only these four numeric types are tied to Number. Other numeric types, such as Long, fall
    ' through to the final Return True and match any declared type.
    If TypeOf value Is Integer OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is UInteger Then
      Return fieldType = CommandFieldTypes.Number
    End If
    If TypeOf value Is FontData Then
      Return fieldType = CommandFieldTypes.Font
    End If
    If TypeOf value Is LocationData Then
      Select Case fieldType
        Case CommandFieldTypes.StoryboardLocation, CommandFieldTypes.StoryboardRange : Return True
        Case Else : Return False
      End Select
    End If
    If TypeOf value Is Rectangle Then
      Select Case fieldType
        Case CommandFieldTypes.OffsetXY, CommandFieldTypes.Position, CommandFieldTypes.Size, CommandFieldTypes.Dimensions, CommandFieldTypes.CoordinatePair : Return True
        Case Else : Return False
      End Select
    End If
    If TypeOf value Is String Then
      Select Case fieldType
        Case CommandFieldTypes.SingleLineText, CommandFieldTypes.SingleLineTextSpellcheck, CommandFieldTypes.MultilineText, CommandFieldTypes.MultilineTextSpellcheck, CommandFieldTypes.ListMultiselect, CommandFieldTypes.ListSingleSelect
          Return True
        Case CommandFieldTypes.LargeMultilineText, CommandFieldTypes.LargeMultilineTextSpellcheck
          Return True
      End Select
      Return False
    End If
    Return True
  End Function
  ''' <summary>
  ''' Looks up the first FieldDefinition element whose PropertyName equals propertyName, ignoring
  ''' case; the ElementType test itself is case-sensitive. Returns Unknown for a Nothing collection,
  ''' NotAvailable for an empty one or for no match, and otherwise the stored PropertyType, or
  ''' Unknown when that is absent. A stored number outside the enum, such as 99, is returned
  ''' unchanged and fits no type family in doesPropertyMatchType. Only values that function accepts
  ''' without a family check still match it.
  ''' </summary>
  Protected Shared Function getFieldType(fields As ChildElementCollection, propertyName As String) As CommandFieldTypes
    If fields Is Nothing Then Return CommandFieldTypes.Unknown
    For i As Integer = 0 To fields.Count - 1
      If fields(i).ElementType = "FieldDefinition" Then
        If fields(i).GetString("PropertyName", "").ToLower = propertyName.ToLower Then
          Return fields(i).GetInt("PropertyType", CommandFieldTypes.Unknown)
        End If
      End If
    Next
    Return CommandFieldTypes.NotAvailable
  End Function
  ''' <summary>
  ''' Passes a new empty collection as the default when projectProperties is Nothing or the
  ''' requested section is absent, so callers can chain GetPPC and GetCEC without Nothing checks.
  ''' The two readers below follow the same rule.
  ''' </summary>
  Protected Shared Function getGeneralProperties(projectProperties As PersistedPropertiesCollection) As PersistedPropertiesCollection
    If projectProperties Is Nothing Then Return New PersistedPropertiesCollection("properties")
    Return projectProperties.GetPPC("general", New PersistedPropertiesCollection("properties"))
  End Function
  Protected Shared Function getGeneralSBProperties(projectProperties As PersistedPropertiesCollection) As PersistedPropertiesCollection
    If projectProperties Is Nothing Then Return New PersistedPropertiesCollection("properties")
    Return projectProperties.GetPPC("sbGeneral", New PersistedPropertiesCollection("properties"))
  End Function
  ''' <summary>
  ''' Two-level lookup: the sbTypeSpecific section, then the entry named by storyboardType, such as
  ''' 'audioSequencer' or 'command'.
  ''' </summary>
  Protected Shared Function getSBTypeSpecificProperties(projectProperties As PersistedPropertiesCollection, storyboardType As String) As PersistedPropertiesCollection
    If projectProperties Is Nothing Then Return New PersistedPropertiesCollection("properties")
    Return projectProperties.GetPPC("sbTypeSpecific", New PersistedPropertiesCollection("properties")).GetPPC(storyboardType, New PersistedPropertiesCollection("properties"))
  End Function
  ''' <summary>
  ''' Retrieves the command definition from the command definitions collection
  ''' </summary>
  ''' <param name="commands">Command definitions collection (element type: CommandDefinition)</param>
  ''' <param name="commandName">Name of command to retrieve; otherwise nothing is returned</param>
  Protected Shared Function getCommandDefinition(commands As ChildElementCollection, commandName As String) As ChildElement
    If commands Is Nothing Then Return Nothing
    ' Both names are lowered, so matching ignores case. If several definitions share a name, the
    ' first in collection order is returned.
    For i As Integer = 0 To commands.Count - 1
      If LCase(commands(i).ElementType) = LCase("CommandDefinition") Then  'verifies the element is a command definition element
        If LCase(commands(i).GetString("CommandName", "")) = LCase(commandName) Then  'verifies the command name
          Return commands(i)
        End If
      End If
    Next
    Return Nothing
  End Function
  ''' <summary>
  ''' Gets the fields that minimally must be reserved for the storyboard type such as IsQuestion, CommandType, AudioFile, etc.
  ''' </summary>
  ''' <param name="sb">The storyboard</param>
  ''' <returns>Collection of field child elements pre-populated with field definitions for minimally reserved fields</returns>
  Protected Shared Function getReservedPropertyFields(sb As Storyboard, commandDefinition As PersistedPropertiesCollection) As ChildElementCollection
    ' Builds FieldDefinition elements in memory so removeUndefinedProperties keeps these
    ' properties even when the definition's own Fields omit them. commandDefinition must not be
    ' Nothing, and both callers pass a non-Nothing collection.
    Dim result As New ChildElementCollection("children")
    Dim ce As ChildElement
    'Reserve certain field names based upon sb type
    Select Case LCase(commandDefinition.GetString("IsQuestion", ""))
      Case "yes", "ask"
        ce = New ChildElement("element", "")
        ce.ElementType = "FieldDefinition"
        ce.SetString("PropertyName", "IsQuestion", EncodingTypes.None)
        ce.SetInt("PropertyType", Optimizer.CommandFieldTypes.BooleanValue, EncodingTypes.None)
        result.Add(ce)
    End Select
    'Reserve certain field names based upon sb type
    Select Case LCase(sb.SBType)
      Case "command"
        ce = New ChildElement("element", "")
        ce.ElementType = "FieldDefinition"
        ce.SetString("PropertyName", "CommandType", EncodingTypes.None)
        ce.SetInt("PropertyType", Optimizer.CommandFieldTypes.SingleLineText, EncodingTypes.None)
        result.Add(ce)
      Case "audio sequencer", "audiosequencer"
        ce = New ChildElement("element", "")
        ce.ElementType = "FieldDefinition"
        ce.SetString("PropertyName", "AudioFile", EncodingTypes.None)
        ce.SetInt("PropertyType", Optimizer.CommandFieldTypes.Sound, EncodingTypes.None)
        result.Add(ce)
      Case "time sequencer", "timesequencer"
      Case "command sequencer", "commandsequencer"
    End Select
    Return result
  End Function
  ''' <summary>
  ''' Get the command field types that are reserved for the children elements
  ''' </summary>
  ''' <param name="sb">Storyboard</param>
  ''' <param name="commandDefinition">Command definition</param>
  Protected Shared Function getReservedChildrenFields(sb As Storyboard, commandDefinition As PersistedPropertiesCollection) As ChildElementCollection
    ' Only audio and time sequencer children reserve a field: Position, kept when its value is one
    ' of the numeric types that doesPropertyMatchType ties to Number. All other storyboard types
    ' get an empty collection.
    Dim result As New ChildElementCollection("children")
    Select Case LCase(sb.SBType)
      Case "command", "command sequencer", "commandsequencer"
      Case "audio sequencer", "audiosequencer", "time sequencer", "timesequencer"
        Dim ce As New ChildElement("element", "")
        ce.ElementType = "FieldDefinition"
        ce.SetString("PropertyName", "Position", EncodingTypes.None)
        ce.SetInt("PropertyType", Optimizer.CommandFieldTypes.Number, EncodingTypes.None)
        result.Add(ce)
    End Select
    Return result
  End Function
End Class
