' Produces manifest and metadata XML by filling token templates through Detokenizer objects and
' then pretty-printing the result, returning the unformatted text whenever formatting throws. For
' a whole course, GetManifestSectionList splits the template at BEGIN/END EACH_LESSON markers into
' plain and repeating sections. Each repeating section is emitted once per lesson in the range its
' marker selects, and the joined text then gets a course-level pass. DetokenizeManifestSection
' fills each copy, including PREV_, NEXT_, FIRST_ and LAST_ variants that read another lesson's
' detokenizer, while DetokenizeItem decides how each token value is converted. The order of the
' detokenizer array defines lesson order and which lessons are neighbors.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Impression.Persistence

Friend Class ManifestGenerator
    ''' <summary>
    ''' Single-template path: the template is detokenized with DetokenizeManifest. If XmlFormatter
    ''' cannot format the text, the detokenized string is returned unchanged.
    ''' </summary>
    Public Shared Function GenerateManifest(manifestTemplate As String, detokenizer As Detokenizer) As String
        Dim mfString As String = detokenizer.DetokenizeManifest(manifestTemplate)
        Try
            Return XmlFormatter.GetFormattedXml(mfString, XMLOutputFlags.prettyPrint).OuterXml.Trim
        Catch ex As Exception
            Return mfString
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GenerateManifest, but it uses the metadata detokenization.
    ''' </summary>
    Public Shared Function GenerateMetadata(manifestTemplate As String, detokenizer As Detokenizer) As String
        Dim mfString As String = detokenizer.DetokenizeMetadata(manifestTemplate)
        Try
            Return XmlFormatter.GetFormattedXml(mfString, XMLOutputFlags.prettyPrint).OuterXml.Trim
        Catch ex As Exception
            Return mfString
        End Try
    End Function
#Region " Unified manifest generator "
    ''' <summary>
    ''' Wraps one detokenizer in a one-element array. In the unified path, that also triggers the
    ''' whole-document DetokenizeManifest pass reserved for a single detokenizer.
    ''' </summary>
    Public Shared Function GenerateUnifiedManifest(manifestTemplate As String, detokenizer As Detokenizer) As String
        Dim dtArray(0) As Detokenizer
        dtArray(0) = detokenizer
        Return GenerateUnifiedManifest(manifestTemplate, dtArray)
    End Function
    Public Shared Function GenerateUnifiedManifest(manifestTemplate As String, detokenizers As Detokenizer()) As String
        ' EACH_LESSON sections are handled first, secondarily to course level tokens. This allows us to handle %PREV_ and friends
        ' INITIAL STEP: Create a list of sections initialized with raw template string
        Dim manifestSections As List(Of ManifestSection) = New List(Of ManifestSection)
        Dim sb As New StringBuilder
        Dim detokenizedManifest As String = ""
        ' The detokenizer check comes before the template check. With no detokenizers the template
        ' is returned as is, even if it is Nothing; otherwise an empty or Nothing template yields
        ' an empty string.
        If detokenizers Is Nothing OrElse detokenizers.Length = 0 Then Return manifestTemplate
        If manifestTemplate Is Nothing OrElse manifestTemplate = "" Then Return ""
        ' STEP ONE: Divide the manifest into sections
        manifestSections = GetManifestSectionList(manifestTemplate)
        ' STEP TWO: Generate output for each section in the list, and concatenate into a single string
        For Each section As ManifestSection In manifestSections
            If (Not section.IterationType = ManifestSectionIterationTypes.none) Then
                ' STEP TWO A: DetokenizeManifestSection sections marked with iteration types
                Dim initialIndex As Integer = 0
                Dim finalIndex As Integer = 0
                ' With three detokenizers, BUTFIRST covers indexes 1 to 2, BUTLAST 0 to 1, and
                ' BUTFIRSTANDLAST only 1. With one detokenizer all three ranges are empty (1 to 0,
                ' 0 to -1, 1 to -1), so those sections emit nothing.
                Select Case section.IterationType
                    Case ManifestSectionIterationTypes.eachLessonButFirst
                        initialIndex = 1
                        finalIndex = detokenizers.Length - 1
                    Case ManifestSectionIterationTypes.eachLessonButLast
                        initialIndex = 0
                        finalIndex = detokenizers.Length - 2
                    Case ManifestSectionIterationTypes.eachLessonButFirstAndLast
                        initialIndex = 1
                        finalIndex = detokenizers.Length - 2
                    Case Else
                        initialIndex = 0
                        finalIndex = detokenizers.Length - 1
                End Select
                For i As Integer = initialIndex To finalIndex
                    ' Each copy is filled with its own lesson's tokens, and its neighbors are
                    ' found by position in the full array.
                    sb.Append(DetokenizeManifestSection(section.Text, detokenizers(i), detokenizers))
                Next
            Else
                ' STEP TWO B: Concatenate these directly into the string builder
                sb.Append(section.Text)
            End If
        Next
        detokenizedManifest = sb.ToString
        ' STEP FOUR: If there is only one detokenizer, detokenize the final result directly
        If detokenizers.Length = 1 Then
            ' Only the single-lesson case gets this whole-document DetokenizeManifest pass. With
            ' several lessons, the master pass below is all that remains.
            detokenizedManifest = detokenizers(0).DetokenizeManifest(detokenizedManifest)
        End If
        ' STEP FIVE: Convert the master tokens (like %COURSE_TITLE% tokens)
        detokenizedManifest = DetokenizeManifestSection(detokenizedManifest, Nothing, detokenizers)
        ' Course-wide values come from the first detokenizer's Tokens and default to an empty
        ' string. One new GUID serves every %NEW_GUID% still left at this point.
        detokenizedManifest = Replace(detokenizedManifest, "%COURSE_TITLE%", detokenizers(0).Tokens.GetString("%COURSE_TITLE%", ""), True)
        detokenizedManifest = Replace(detokenizedManifest, "%COURSE_IDENTIFIER%", detokenizers(0).Tokens.GetString("%COURSE_IDENTIFIER%", ""), True)
        detokenizedManifest = Replace(detokenizedManifest, "%COURSE_CLASSIFICATION%", detokenizers(0).Tokens.GetString("%COURSE_CLASSIFICATION%", ""), True)
        detokenizedManifest = Replace(detokenizedManifest, "%NEW_GUID%", System.Guid.NewGuid().ToString("D"), True)
        detokenizedManifest = Replace(detokenizedManifest, "%DATABASE_TITLE%", detokenizers(0).Tokens.GetString("%DATABASE_TITLE%", ""), True)
        detokenizedManifest = Replace(detokenizedManifest, "%DATABASE_CATALOG%", detokenizers(0).Tokens.GetString("%DATABASE_CATALOG%", ""), True)
        Try
            Return XmlFormatter.GetFormattedXml(detokenizedManifest, XMLOutputFlags.prettyPrint).OuterXml.Trim
        Catch ex As Exception
            Return detokenizedManifest
        End Try
    End Function
    ''' <summary>
    ''' For example, A%BEGIN_EACH_LESSON%B%END_EACH_LESSON%C yields A as none, B as eachLesson, then
    ''' C as none. A repeating section with no END marker runs to the end of the template. A
    ''' template that starts with a marker begins with an empty plain section.
    ''' </summary>
    Protected Shared Function GetManifestSectionList(manifestTemplate As String) As List(Of ManifestSection)
        Dim manifestSections As List(Of ManifestSection) = New List(Of ManifestSection)
        Dim sectionIter As ManifestSection = Nothing
        Dim thisTemplate As String = ""
        Dim nextTemplate As String = ""
        Dim nextTokenIn As String = ""
        Dim eachLessonMarkers As String() = {"%BEGIN_EACH_LESSON%", "%BEGIN_EACH_LESSON_BUTFIRST%", "%BEGIN_EACH_LESSON_BUTLAST%", "%BEGIN_EACH_LESSON_BUTFIRSTANDLAST%"}
        If String.IsNullOrEmpty(manifestTemplate) Then Return manifestSections
        For Each thisToken As String In eachLessonMarkers
            ' Each BEGIN marker is rewritten to its listed spelling before splitting.
            ' NextTokenFound ignores case, but the Split in GetSplitResult matches exact
            ' characters.
            manifestTemplate = Replace(manifestTemplate, thisToken, thisToken, True)
        Next
        ' Get the sections divided by the iteration markers
        While manifestTemplate <> "" ' EITHER LOCATE the next BEGIN_ or the next END_ token
            ' Finds the earliest BEGIN marker. If none remains, the result is empty,
            ' GetSplitResult puts all remaining text into the plain section, and the loop ends.
            nextTokenIn = NextTokenFound(manifestTemplate, eachLessonMarkers)
            ' Whether it's an iteration section or not, we grab everything up to the next token
            GetSplitResult(manifestTemplate, nextTokenIn, thisTemplate, nextTemplate)
            sectionIter = New ManifestSection(thisTemplate, ManifestSectionIterationTypes.none)
            manifestSections.Add(sectionIter)
            manifestTemplate = nextTemplate
            If manifestTemplate <> "" Then
                ' We just need to figure out where the iteration section is over. NOTE: nested sections not yet supported.
                nextTokenIn = nextTokenIn.Replace("%BEGIN_", "%END_")
                GetSplitResult(manifestTemplate, nextTokenIn, thisTemplate, nextTemplate)
                ' The END marker is passed here, and the ManifestSection constructor maps END
                ' markers to the same iteration types as BEGIN ones.
                sectionIter = New ManifestSection(thisTemplate, nextTokenIn)
                manifestSections.Add(sectionIter)
                manifestTemplate = nextTemplate
            End If
        End While
        Return manifestSections
    End Function
    ''' <summary>
    ''' Returns the marker with the smallest case-insensitive match position. Returns an empty
    ''' string when the source is blank or contains none of the markers.
    ''' </summary>
    Protected Shared Function NextTokenFound(source As String, tokens As String()) As String
        Dim output As String = ""
        Dim earliestIndex As Integer = Integer.MaxValue
        If String.IsNullOrWhiteSpace(source) Then Return ""
        For i As Integer = 0 To tokens.Length - 1
            Dim thisIndex As Integer = source.IndexOf(tokens(i), StringComparison.CurrentCultureIgnoreCase)
            If thisIndex > -1 Then
                If thisIndex < earliestIndex Then
                    earliestIndex = thisIndex
                    output = tokens(i)
                End If
            End If
        Next
        Return output
    End Function
    ''' <summary>
    ''' Splits at the first occurrence only, with ordinal case-sensitive matching. If the token is
    ''' absent, everything goes to beforeResult and afterResult is empty.
    ''' </summary>
    Protected Shared Sub GetSplitResult(source As String, splitToken As String, ByRef beforeResult As String, ByRef afterResult As String)
        If source = "" Then beforeResult = "" : afterResult = "" : Return
        If splitToken = "" Then beforeResult = source : afterResult = "" : Return
        Dim delimiter As String() = {splitToken}
        Dim result As String() = source.Split(delimiter, 2, StringSplitOptions.None)
        beforeResult = result(0)
        If result.Length = 1 Then afterResult = "" Else afterResult = result(1)
    End Sub
    ''' <summary>
    ''' Runs in two modes. Given a detokenizer, it fills that lesson's plain tokens plus the
    ''' PREV_/PREVIOUS_ and NEXT_ forms from its array neighbors. Given Nothing, it fills only the
    ''' FIRST_ and LAST_ forms from the array ends. Token names come from the prime detokenizer's
    ''' Tokens, so names it lacks stay in the text.
    ''' </summary>
    Protected Shared Function DetokenizeManifestSection(manifestSection As String, detokenizer As Detokenizer, detokenizers As Detokenizer()) As String
        If String.IsNullOrWhiteSpace(manifestSection) Then Return manifestSection
        If detokenizer Is Nothing AndAlso (detokenizers Is Nothing OrElse detokenizers.Length = 0) Then Return manifestSection
        Dim primeDetokenizer As Detokenizer = Nothing
        Dim thisToken As String = ""
        Dim prevDetokenizer As Detokenizer = Nothing
        Dim nextDetokenizer As Detokenizer = Nothing
        Dim firstDetokenizer As Detokenizer = Nothing
        Dim lastDetokenizer As Detokenizer = Nothing
        Dim passedIndex As Integer = -1
        If detokenizer Is Nothing Then
            firstDetokenizer = detokenizers(0)
            lastDetokenizer = detokenizers(detokenizers.Length - 1)
            primeDetokenizer = firstDetokenizer
        Else
            ' Neighbors are found by position, so the first lesson gets no PREV_ values and the
            ' last gets no NEXT_ values; those tokens stay in that copy.
            passedIndex = Array.IndexOf(detokenizers, detokenizer)
            If passedIndex > 0 Then prevDetokenizer = detokenizers(passedIndex - 1)
            If passedIndex < detokenizers.Length - 1 Then nextDetokenizer = detokenizers(passedIndex + 1)
            primeDetokenizer = detokenizer
        End If

        For Each propName As String In primeDetokenizer.Tokens.PropertyNames
            If (Not detokenizer Is Nothing) Then
                thisToken = propName
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(detokenizer, propName), True)
            End If
            If (Not prevDetokenizer Is Nothing) Then
                ' Prefixed names are built by dropping the first character of the property name,
                ' so %LESSON_TITLE% becomes %PREV_LESSON_TITLE%. Replacing the plain token first
                ' does not disturb them, since %LESSON_TITLE% is not a substring of
                ' %PREV_LESSON_TITLE%.
                thisToken = "%PREV_" & propName.Remove(0, 1)
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(prevDetokenizer, propName), True)
                thisToken = "%PREVIOUS_" & propName.Remove(0, 1)
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(prevDetokenizer, propName), True)
            End If
            If (Not nextDetokenizer Is Nothing) Then
                thisToken = "%NEXT_" & propName.Remove(0, 1)
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(nextDetokenizer, propName), True)
            End If
            If (Not firstDetokenizer Is Nothing) Then
                thisToken = "%FIRST_" & propName.Remove(0, 1)
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(firstDetokenizer, propName), True)
            End If
            If (Not lastDetokenizer Is Nothing) Then
                thisToken = "%LAST_" & propName.Remove(0, 1)
                manifestSection = Replace(manifestSection, thisToken, DetokenizeItem(lastDetokenizer, propName), True)
            End If
        Next
        Return manifestSection
    End Function
    ''' <summary>
    ''' A missing token starts as an empty string. Tokens whose names contain _PATH% or _FILENAME%
    ''' go through DetokenizeWebReference, and all others through DetokenizeString.
    ''' </summary>
    Protected Shared Function DetokenizeItem(detokenizer As Detokenizer, token As String) As String
        Dim result As String = detokenizer.Tokens.GetString(token, "")
        If Contains(token, "_PATH%", True) Then
            result = detokenizer.DetokenizeWebReference(result)
        ElseIf Contains(token, "_FILENAME%", True) Then
            result = detokenizer.DetokenizeWebReference(result)
        Else
            result = detokenizer.DetokenizeString(result)
        End If
        Return result
    End Function
#End Region
#Region " Helper sub-classes "
    ''' <summary>
    ''' Sections marked none are copied once. The other values select which lessons a repeating
    ''' section is emitted for.
    ''' </summary>
    Protected Enum ManifestSectionIterationTypes
        none = 0
        eachLesson = 1
        eachLessonButFirst = 2
        eachLessonButLast = 3
        eachLessonButFirstAndLast = 4
    End Enum
    ''' <summary>
    ''' Holds one template piece and its iteration type. The string constructor compares the marker
    ''' upper-cased, and any unrecognized marker gives none.
    ''' </summary>
    Protected Class ManifestSection
        Public Text As String
        Public IterationType As ManifestSectionIterationTypes
        Public Sub New(sectionText As String, sectionIterationType As ManifestSectionIterationTypes)
            Me.Text = sectionText : Me.IterationType = sectionIterationType
        End Sub
        Public Sub New(sectionText As String, iterationToken As String)
            Me.Text = sectionText
            Select Case iterationToken.ToUpper
                Case "%BEGIN_EACH_LESSON%", "%END_EACH_LESSON%"
                    Me.IterationType = ManifestSectionIterationTypes.eachLesson
                Case "%BEGIN_EACH_LESSON_BUTFIRST%", "%END_EACH_LESSON_BUTFIRST%"
                    Me.IterationType = ManifestSectionIterationTypes.eachLessonButFirst
                Case "%BEGIN_EACH_LESSON_BUTLAST%", "%END_EACH_LESSON_BUTLAST%"
                    Me.IterationType = ManifestSectionIterationTypes.eachLessonButLast
                Case "%BEGIN_EACH_LESSON_BUTFIRSTANDLAST%", "%END_EACH_LESSON_BUTFIRSTANDLAST%"
                    Me.IterationType = ManifestSectionIterationTypes.eachLessonButFirstAndLast
                Case Else
                    Me.IterationType = ManifestSectionIterationTypes.none
            End Select
        End Sub
    End Class
#End Region
End Class
