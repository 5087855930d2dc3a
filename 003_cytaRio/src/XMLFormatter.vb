' Turns a lesson or storyboard into an XmlDocument whose layout follows XMLOutputFlags. Every
' overload ends in the string overload. That overload parses the XML, rewrites it through an
' XmlWriter with tab indentation when prettyPrint is set, and reloads the result with whitespace
' kept. It then drops any leading declaration and adds a UTF-8 declaration back only when
' includeProcessingInstructions is set. The dontEncodeProperties flag is read before serializing
' and passed to the model's ToXmlString calls.
Imports System.Text
Imports System.Xml

Public Class XmlFormatter

    ''' <summary>
    ''' Shared and writable: every overload without a flags argument uses the current value, so
    ''' changing it affects all callers in the process.
    ''' </summary>
    Public Shared DefaultFlags As XMLOutputFlags = XMLOutputFlags.none

    Public Shared Function GetFormattedXml(ByVal lesson As Impression.Persistence.Lesson) As XmlDocument
        Return GetFormattedXml(lesson, DefaultFlags)
    End Function

    Public Shared Function GetFormattedXml(ByVal lesson As Impression.Persistence.Lesson, _
                                           ByVal flags As XMLOutputFlags) As XmlDocument
        Return GetFormattedXml(lesson.ToXmlString(False, ShouldUseEncodingValues(flags)), flags)
    End Function

    Public Shared Function GetFormattedXml(ByVal sb As Impression.Persistence.Storyboard) As XmlDocument
        Return GetFormattedXml(sb, DefaultFlags)
    End Function

    Public Shared Function GetFormattedXml(ByVal sb As Impression.Persistence.Storyboard, _
                                           ByVal flags As XMLOutputFlags) As XmlDocument
        Return GetFormattedXml(sb, flags, False)
    End Function

    Public Shared Function GetFormattedXml(ByVal sb As Impression.Persistence.Storyboard, _
                                           ByVal createLesson As Boolean) As XmlDocument
        Return GetFormattedXml(sb, DefaultFlags, createLesson)
    End Function


    Public Shared Function GetFormattedXml(ByVal sb As Impression.Persistence.Storyboard, _
                                           ByVal flags As XMLOutputFlags, _
                                           ByVal createLesson As Boolean) As XmlDocument

        ' Wraps the storyboard in a new lesson titled after it, listed in both the default map and
        ' the storyboard list, so the output is a complete lesson document.
        If createLesson Then
            Dim lesson As New Impression.Persistence.Lesson(sb.Title, True)
            lesson.Maps.DefaultMap.Append(sb)
            lesson.Storyboards.Add(sb)
            Return GetFormattedXml(lesson, flags)
        Else
            Return GetFormattedXml(sb.ToXmlString(ShouldUseEncodingValues(flags)), flags)
        End If

    End Function

    Public Shared Function GetFormattedXml(ByVal sourceXml As String, ByVal flags As XMLOutputFlags) As XmlDocument
        Dim lessonDoc As New XmlDocument()
        Dim xmlSettings As New XmlWriterSettings()
        Dim writer As XmlWriter
        Dim sb As New StringBuilder

        lessonDoc.LoadXml(sourceXml)

        ' Indentation happens only in this rewrite; the reload below must keep it.
        xmlSettings.Indent = ShouldPrettyPrint(flags)
        xmlSettings.IndentChars = vbTab
        xmlSettings.Encoding = Encoding.UTF8
        writer = XmlWriter.Create(sb, xmlSettings)
        lessonDoc.WriteTo(writer)
        writer.Flush()
        writer.Close()

        ' Must be set before the reload, because otherwise LoadXml discards the whitespace-only
        ' nodes that hold the indentation.
        lessonDoc.PreserveWhitespace = True
        lessonDoc.LoadXml(sb.ToString())

        If (lessonDoc.FirstChild IsNot Nothing AndAlso TypeOf lessonDoc.FirstChild Is XmlDeclaration) Then
            'The method WriteTo inserts an xml declaration when xmlSettings.OmitXmlDeclaration = False
            'so remove it before resaving lessonDoc.
            lessonDoc.RemoveChild(lessonDoc.FirstChild)
        End If

        ' Inserted before FirstChild so the declaration lands at the very top, ahead of the root
        ' element.
        If ShouldIncludeProcessingInstructions(flags) Then
            Dim pi As XmlProcessingInstruction = lessonDoc.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8""")
            lessonDoc.InsertBefore(pi, lessonDoc.FirstChild)
        End If

        Return lessonDoc
    End Function

    ''' <summary>
    ''' Inverted test: setting dontEncodeProperties makes this return False.
    ''' </summary>
    Protected Shared Function ShouldUseEncodingValues(ByVal flags As XMLOutputFlags) As Boolean
        Return Not CBool(flags And XMLOutputFlags.dontEncodeProperties)
    End Function

    Protected Shared Function ShouldPrettyPrint(ByVal flags As XMLOutputFlags) As Boolean
        Return CBool(flags And XMLOutputFlags.prettyPrint)
    End Function

    Protected Shared Function ShouldIncludeProcessingInstructions(ByVal flags As XMLOutputFlags) As Boolean
        Return CBool(flags And XMLOutputFlags.includeProcessingInstructions)
    End Function

    Protected Shared Function ShouldIncludeLessonTokens(ByVal flags As XMLOutputFlags) As Boolean
        Return CBool(flags And XMLOutputFlags.includeLessonTokens)
    End Function

End Class
