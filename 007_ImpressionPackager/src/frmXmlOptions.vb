''' <summary>
''' Dialog that lets the user edit two integer bit masks, optimize flags and XML output flags,
''' through two checked list boxes. The constructor fills each list with FlagInfo entries, so
''' callers should set OptimizeFlags and OutputFlags after construction and read them back once the
''' dialog closes. Setting a property stores the mask and ticks each entry whose bit is present.
''' When the user ticks or unticks an entry, an ItemCheck handler sets or clears that entry's bit in
''' the stored mask. Selecting an entry shows its description in a label.
''' </summary>
Public Class frmXmlOptions
    ''' <summary>
    ''' True only while a property setter ticks entries itself, so the ItemCheck handlers leave the
    ''' stored masks alone during that work.
    ''' </summary>
    Private _suppressItemChecked As Boolean = False
    ''' <summary>
    ''' Masks are made by combining flag values with Or; zero means no entry is ticked.
    ''' </summary>
    Private _optimizeFlags As Integer = 0
    Private _outputFlags As Integer = 0

    Public Property OptimizeFlags As Integer
        Get
            Return _optimizeFlags
        End Get
        Set(value As Integer)
            _optimizeFlags = value
            ' Raised before the loop because SetItemChecked fires ItemCheck, which would otherwise
            ' edit the mask that is being applied.
            _suppressItemChecked = True
            With lstOptimizeFlags
                For i As Integer = 0 To .Items.Count - 1
                    ' An entry is ticked when its bit overlaps the mask; e.g. Flag 4 with mask 6
                    ' gives 4 And 6 = 4, which is nonzero, so it is ticked. Bits in the mask that
                    ' match no entry are kept as they are.
                    .SetItemChecked(i, (DirectCast(.Items(i), FlagInfo).Flag And _optimizeFlags) <> 0)
                Next
            End With
            _suppressItemChecked = False
        End Set
    End Property

    Public Property OutputFlags As Integer
        Get
            Return _outputFlags
        End Get
        Set(value As Integer)
            _outputFlags = value
            _suppressItemChecked = True
            With lstOutputFlags
                For i As Integer = 0 To .Items.Count - 1
                    .SetItemChecked(i, (DirectCast(.Items(i), FlagInfo).Flag And _outputFlags) <> 0)
                Next
            End With
            _suppressItemChecked = False
        End Set
    End Property

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Each entry pairs the shown title, the flag bit it controls and the text shown in the
        ' description label.
        Dim opts As New ArrayList
        With opts
            .Add(New FlagInfo("Remove Blank Properties", cytaRio.LessonOptimizeFlags.removeBlankProps, _
                              "Removes blank string properties and assets with no assigned filename."))
            .Add(New FlagInfo("Remove Empty Maps", cytaRio.LessonOptimizeFlags.removeEmptyMaps, _
                              "Removes maps with no storyboards."))
            .Add(New FlagInfo("Remove ""Last Modified"" Property", cytaRio.LessonOptimizeFlags.removeLastModified, _
                              "Removes the LastModified property from each storyboard."))
            .Add(New FlagInfo("Remove Deleted/Orphaned Storyboards", cytaRio.LessonOptimizeFlags.removeOrphanedStoryboards, _
                              "Removes storyboards not found in any map, including deleted items."))
        End With
        With lstOptimizeFlags
            ' Binding makes every list item a FlagInfo, which the handlers cast back to read Flag
            ' and Description.
            .DataSource = opts
            .DisplayMember = "Title"
            .SelectedIndex = 0
        End With

        Dim outputOpts As New ArrayList
        With outputOpts
            .Add(New FlagInfo("PrettyPrint Output", cytaRio.XMLOutputFlags.prettyPrint, _
                              "Format XML output for readability."))
            .Add(New FlagInfo("Include Processing Instructions", cytaRio.XMLOutputFlags.includeProcessingInstructions, _
                              "Add the UTF-8 XML processing instruction to the beginning of the document."))
            .Add(New FlagInfo("Don't Base64 Encode Properties", cytaRio.XMLOutputFlags.dontEncodeProperties, _
                              "Don't Base64-encode question-related properties."))
            .Add(New FlagInfo("Include Lesson Tokens", cytaRio.XMLOutputFlags.includeLessonTokens, _
                              "Add token values to the lesson's properties collection."))
        End With
        With lstOutputFlags
            .DataSource = outputOpts
            .DisplayMember = "Title"
            .SelectedIndex = 0
        End With
    End Sub

    ''' <summary>
    ''' Plain holder for one option; the lists show Title through DisplayMember.
    ''' </summary>
    Private Class FlagInfo
        Public Property Title As String
        Public Property Flag As Integer
        Public Property Description As String

        Public Sub New(ByVal title As String, ByVal flag As Integer, ByVal description As String)
            Me.Title = title
            Me.Flag = flag
            Me.Description = description
        End Sub
    End Class

    ''' <summary>
    ''' Wired to SelectedIndexChanged, not Click; it shows the selected entry's description.
    ''' </summary>
    Private Sub lstOptimizeFlags_Click(sender As Object, e As EventArgs) Handles lstOptimizeFlags.SelectedIndexChanged
        lblOptDescription.Text = DirectCast(lstOptimizeFlags.SelectedItem, FlagInfo).Description
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the state changes, so the handler reads e.NewValue. Or adds the bit,
    ''' and And Not clears only that bit; e.g. mask 6 And Not 2 gives 4. An indeterminate state
    ''' leaves the mask unchanged.
    ''' </summary>
    Private Sub lstOptimizeFlags_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstOptimizeFlags.ItemCheck
        If Not _suppressItemChecked Then
            Dim fi As FlagInfo = DirectCast(lstOptimizeFlags.SelectedItem, FlagInfo)
            If e.NewValue = CheckState.Checked Then
                _optimizeFlags = _optimizeFlags Or fi.Flag
            ElseIf e.NewValue = CheckState.Unchecked Then
                _optimizeFlags = _optimizeFlags And Not fi.Flag
            End If
        End If
    End Sub

    Private Sub lstOutputFlags_Click(sender As Object, e As EventArgs) Handles lstOutputFlags.SelectedIndexChanged
        lblXmlDescription.Text = DirectCast(lstOutputFlags.SelectedItem, FlagInfo).Description
    End Sub

    ''' <summary>
    ''' Same logic as the optimize list, applied to _outputFlags.
    ''' </summary>
    Private Sub lstOutputFlags_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstOutputFlags.ItemCheck
        If Not _suppressItemChecked Then
            Dim fi As FlagInfo = DirectCast(lstOutputFlags.SelectedItem, FlagInfo)
            If e.NewValue = CheckState.Checked Then
                _outputFlags = _outputFlags Or fi.Flag
            ElseIf e.NewValue = CheckState.Unchecked Then
                _outputFlags = _outputFlags And Not fi.Flag
            End If
        End If
    End Sub
End Class
