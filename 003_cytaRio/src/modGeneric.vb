Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Linq

Friend Module modGeneric
    ''' <summary>
    ''' Used as both the StringBuilder capacity and the starting buffer length passed to UrlEscape.
    ''' </summary>
    Const INTERNET_MAX_URL_LENGTH As Integer = 2083
    Private Declare Unicode Function UrlCreateFromPath Lib "shlwapi.dll" Alias "UrlCreateFromPathW" (ByVal path As String, _
          ByVal url As StringBuilder, ByRef urlLength As UInteger, ByVal reserved As Integer) As Integer
    Private Declare Unicode Function UrlEscape Lib "shlwapi.dll" Alias "UrlEscapeW" (ByVal url As String, _
      ByVal escaped As StringBuilder, ByRef length As UInteger, ByVal flags As Integer) As Integer

    ''' <summary>
    ''' strips the invalid characters from a filename.
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SafeFilename(ByVal filename As String) As String
        Return SafeFilename(filename, "")
    End Function

    ''' <summary>
    ''' strips the invalid characters from a file name.  Braces are added
    ''' to "N" characters, so avoid doing that!  The substitution charater is also
    ''' subjected to a safe filename check, it it is invalid then it is inserted
    ''' without a change.
    ''' </summary>
    ''' <param name="filename">The filename to check</param>
    ''' <param name="substitutionChar">the character to replace the invalid character with (remove if empty or invalid substitutionchar)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SafeFilename(ByVal filename As String, ByVal substitutionChar As String) As String
        ' "a:b?.txt" with "_" gives "a_b_.txt". An empty substitution removes the characters
        ' instead.
        filename = filename.Replace("\", substitutionChar)
        filename = filename.Replace("/", substitutionChar)
        filename = filename.Replace(":", substitutionChar)
        filename = filename.Replace("*", substitutionChar)
        filename = filename.Replace("?", substitutionChar)
        filename = filename.Replace("<", substitutionChar)
        filename = filename.Replace(">", substitutionChar)
        filename = filename.Replace("|", substitutionChar)
        filename = filename.Replace("""", substitutionChar)
        ' RTrim removes trailing spaces only.
        filename = RTrim(filename)

        Return filename
    End Function

    ''' <summary>
    ''' removes invalid characters, leaves valid paths alone. Keeps "..", toh.
    ''' and while it isn't invalid, "." is converted to ".", which will return 
    ''' the executable path name (since System.IO.Path.Combine() is used)
    ''' </summary>
    ''' <param name="pathname"></param>
    ''' <returns></returns>
    ''' <remarks>DOES NOT REMOVE RELATIVE PATH VALUES LIKE"..", but does remove "."</remarks>
    Public Function SafePathname(ByVal pathname As String) As String
        ' The root is split off first because SafePartialPathname removes ':' and leading
        ' backslashes, which would turn "C:\x" into "C\x" and "\\srv\a" into "srv\a".
        Dim head As String
        head = ""

        'process the root, if it exists
        If pathname.IndexOf("\\") = 0 Then
            ' This check must come before the single-backslash case below, since a UNC path also
            ' starts with one backslash.
            head = "\\"
            pathname = pathname.Substring(2)
        ElseIf pathname.IndexOf(":\") = 1 Then
            head = pathname.Substring(0, 3)
            pathname = pathname.Substring(3)
        ElseIf pathname.IndexOf("/") = 0 AndAlso IO.Path.DirectorySeparatorChar = "/"c Then
            ' Where "/" is the separator, a leading "/" is the root.
            head = "/"
            pathname = pathname.Substring(1)
        ElseIf pathname.IndexOf("\") = 0 Then
            ' A leading single backslash becomes ".", so Path.Combine gives ".\rest".
            head = "."
            pathname = pathname.Substring(1)
        End If


        'remove any invalid characters relating to path names
        pathname = SafePartialPathname(pathname)

        'put the path back together
        pathname = Path.Combine(head, pathname)


        'remove sneky leading whitespace character before slash BS
        While pathname.IndexOf(" \") > -1
            ' The loop handles runs of spaces: "a  \b" becomes "a \b" on the first pass and "a\b"
            ' on the second.
            pathname = pathname.Replace(" \", "\")
        End While


        'remove the evil white spaces, toh.
        Return NativePath(RTrim(pathname))

    End Function


    ''' <summary>
    ''' helper function for SafePathname(). no support for root folders, removes leading backslashes and backslash double ups, no change to . or ..
    ''' </summary>
    ''' <param name="pathname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SafePartialPathname(ByVal pathname As String) As String
        'convert / to \
        pathname = pathname.Replace("/", "\")

        ' Removing ':' here is why drive letters must be split off by the caller.
        pathname = pathname.Replace(":", "")
        pathname = pathname.Replace("*", "")
        pathname = pathname.Replace("?", "")
        pathname = pathname.Replace("<", "")
        pathname = pathname.Replace(">", "")
        pathname = pathname.Replace("|", "")
        pathname = pathname.Replace("""", "")


        'fix backslash if present
        While pathname.IndexOf("\") = 0
            ' Every leading backslash is removed, so the result is never rooted.
            pathname = pathname.Substring(1)
        End While


        'fix strings with double backslashes
        While pathname.Contains("\\")
            ' Replace works on non-overlapping pairs, so "a\\\\b" becomes "a\\b" on one pass. The
            ' loop repeats until a single backslash is left.
            pathname = pathname.Replace("\\", "\")
        End While

        Return pathname
    End Function

    ''' <summary>
    ''' Handles conversion between this:
    ''' C:\projects\tmp content\somthin\piwig.html to this:
    ''' C:/projects/tmp%20content/somthin/piwig.html
    ''' Converts the directory separator characters from backslashes to forward slashes
    ''' but preserves the drive letter separator.
    ''' </summary>
    ''' <remarks>
    ''' works with the prefixes:
    ''' http - unencrypted internet
    ''' https - encrypted internet
    ''' ftp - file transfer
    ''' file - local file
    ''' mailto - mail program launch
    ''' news - outline reader
    ''' </remarks>
    Public Function WebifyPath(ByVal relativePath As String) As String
        'change backslashes to forward slashes, do not change drive colon

        relativePath = relativePath.Replace("\", "/")

        Dim size As UInteger
        Dim sb As StringBuilder
        Dim returnValue As Integer
        Dim flags As Integer

        'Create a StringBuilder for the output Url.
        size = INTERNET_MAX_URL_LENGTH
        ' size is in/out: UrlEscape reads the buffer length and writes back the escaped length.
        sb = New StringBuilder(INTERNET_MAX_URL_LENGTH)

        '  Flags must be set to 0 to make the method convert all special 
        '  characters to their equivalent hexadecimal escape sequence.
        flags = 0
        If IO.Path.DirectorySeparatorChar = "\"c Then returnValue = UrlEscape(relativePath, sb, size, flags) Else sb.Append(EscapeUrlPath(relativePath))

        ' ' and + are escaped explicitly. A form-style decoder would read '+' back as a space.
        Return sb.ToString().Replace("'", "%27").Replace("+", "%2B")
    End Function

    Public Function PathnameValid(ByVal pathname As String) As Boolean
        Try
            ' The existence result is discarded, so only an exception yields False.
            My.Computer.FileSystem.DirectoryExists(pathname)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FilenameValid(ByVal filename As String) As Boolean
        Try
            My.Computer.FileSystem.FileExists(filename)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Add final backslash to paths that lack one; account for empty paths.
    ''' </summary>
    ''' <param name="path">source path string</param>
    ''' <returns>normalized path string</returns>
    ''' <remarks>returns an empty string for an empty input string.</remarks>
    Public Function NormalizePath(ByVal path As String) As String
        Dim result As String

        ' "C:/proj" becomes "C:\proj\". Whitespace-only input returns "", and Nothing throws.
        path = path.Replace("/", "\")
        If path.Trim = String.Empty Then
            result = ""
        ElseIf path.EndsWith("\") = True Then
            result = path
        Else
            result = path & "\"
        End If

        Return NativePath(result)
    End Function

    ''' <summary>
    ''' removes the trailing backslash from the path if present
    ''' </summary>
    ''' <param name="path">The path to denormalize</param>
    ''' <returns>a denormalized path</returns>
    ''' <remarks></remarks>
    Public Function DenormalizePath(ByVal path As String) As String
        Dim result As String
        path = path.Replace("/", "\")
        If path.Trim = String.Empty Then
            result = ""
        ElseIf path.EndsWith("\") = True Then
            ' Only one trailing backslash is removed, and "C:\" becomes "C:".
            result = path.Remove(path.Length - 1, 1)
        Else
            result = path
        End If
        Return NativePath(result)
    End Function

    ''' <summary>
    ''' Resolves two paths into a new path, accounts for full or relative 
    ''' paths in the parameters.  ONLY WORKS WITH BACKSLASHES.  Also, do NOT
    ''' end the last path segment with a backslash, otherwise you get empty
    ''' paths.  'tis easiest to include the trailing backslash for the rootpath
    ''' and not for the relativepath.  Infer that the final folder in relative
    ''' path with no filename ending with a backslash.
    ''' </summary>
    ''' <param name="rootPath">The base path, assume that this is the folder you are currently in</param>
    ''' <param name="relativePath">Either a subfolder path, a parent folder path (with ..), or a complete path to anywhere</param>
    ''' <returns>A complete path to the deestination folder, including the destination folder itself.</returns>
    ''' <remarks>final slash for directories is cleaned up, although you should still probably add it in there to be nice.</remarks>
    Public Function CombinePaths(ByVal rootPath As String, ByVal relativePath As String) As String
        ' ".." is not resolved: ("C:\a\", "..\b") gives "C:\a\..\b\".
        Dim result As String = String.Empty

        'standardize
        rootPath = rootPath.Replace("/", "\").Trim
        relativePath = relativePath.Replace("/", "\").Trim

        If rootPath = "" Then
            'if the root path is empty return an empty string
            result = ""
        ElseIf relativePath = "." OrElse relativePath = "\" OrElse relativePath = "" OrElse relativePath = ".\" Then
            'simple case, return the root
            result = rootPath
        ElseIf relativePath.IndexOf(":") = 1 OrElse relativePath.IndexOf("\\") = 0 _
         OrElse (relativePath.IndexOf("\") = 0 AndAlso IO.Path.DirectorySeparatorChar = "/"c) Then
            'short circuit any relative path that contains the volume designation (C:)
            'or a double backslash at the start (\\pooter\folder\file.txt)
            'just return the relative if a full path anywhere is given to us.
            result = relativePath
        Else
            'root path must have a backslash to work. 
            If rootPath.EndsWith("\") = False Then rootPath &= "\"

            'remove beggining slash chars from relative path
            If relativePath.StartsWith("\") Then
                ' Path.Combine would return a rooted second argument on its own, dropping
                ' rootPath. A leading "\\" was already returned above as a UNC path.
                relativePath = relativePath.Remove(0, 1)
            End If


            'the actual call, temporarily use the system function
            result = IO.Path.Combine(NativePath(rootPath), NativePath(relativePath))
        End If

        'add final backslash for directories, infer that if final segment is not a filename,
        'it is a folder.
        If result <> "" Then
            ' Every non-empty result gets a trailing backslash, file names included, so ("C:\a",
            ' "f.txt") gives "C:\a\f.txt\".
            If result.EndsWith("\") = False Then
                result &= "\"
            End If
        End If


        Return NativePath(result)
    End Function

    ''' <summary>
    ''' The path functions above work with "\"; this gives their result with this system's
    ''' separator. On Windows it only turns "/" into "\"; where "/" is the separator, every "\"
    ''' becomes "/", so "\data\x\" is "/data/x/".
    ''' </summary>
    Public Function NativePath(ByVal path As String) As String
        Return path.Replace("/", "\").Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Where shlwapi's UrlEscape is not to be had: escapes as it does with no flags, that is every
    ''' character outside the printable ASCII range and " &lt; &gt; { } | \ ^ `, as UTF-8 bytes,
    ''' up to the first "#" or "?", after which the text is left as it is. "%" is not escaped.
    ''' </summary>
    Private Function EscapeUrlPath(ByVal url As String) As String
        Dim sb As New StringBuilder
        Dim cut As Integer = url.IndexOfAny("#?".ToCharArray())
        If cut < 0 Then cut = url.Length
        For Each c As Char In url.Substring(0, cut)
            If c > " "c AndAlso c < ChrW(127) AndAlso """<>{}|\^`".IndexOf(c) < 0 Then
                sb.Append(c)
            Else
                For Each b As Byte In Encoding.UTF8.GetBytes(c.ToString())
                    sb.Append("%" & b.ToString("X2"))
                Next
            End If
        Next
        Return sb.Append(url.Substring(cut)).ToString()
    End Function


    Public Function GetXMLFileHrefString(ByVal relativePath As String, _
                                         ByVal filename As String) As String

        Return String.Format("<file href=""{0}""/>", WebifyPath(relativePath & filename))
    End Function


    ''' <summary>
    ''' wrapper for code to replace the ignore case parameter for .NET string.contains method
    ''' </summary>
    ''' <param name="source">source string</param>
    ''' <param name="item">item substring to check for</param>
    ''' <param name="ignoreCase">boolean indicating case-insensitive search</param>
    ''' <returns>true if item is in source, false if not.</returns>
    ''' <remarks></remarks>
    Public Function Contains(ByVal source As String, ByVal item As String, ByVal ignoreCase As Boolean) As Boolean
        If ignoreCase = True Then
            ' The match uses the current culture, so results can differ between machine locales.
            Return source.IndexOf(item, 0, StringComparison.CurrentCultureIgnoreCase) > -1
        Else
            Return source.Contains(item)
        End If
    End Function

    ''' <summary>
    ''' wrapper for code to replace the ignore case parameter the replace method for .NET strings
    ''' </summary>
    ''' <param name="source">source string that contains content</param>
    ''' <param name="oldValue">substring to search for</param>
    ''' <param name="newValue">string to replace substring occurences with</param>
    ''' <param name="ignoreCase">boolean to indicate case-insenstitive search</param>
    ''' <returns>new string with substring replacements</returns>
    ''' <remarks></remarks>
    Public Function Replace(ByVal source As String, ByVal oldValue As String, ByVal newValue As String, ByVal ignoreCase As Boolean) As String
        If ignoreCase = True Then
            ' Strings.Replace returns Nothing for an empty source, and the If keeps the result
            ' non-null.
            Return If(Strings.Replace(source, oldValue, newValue, 1, -1, CompareMethod.Text), "")
        Else
            ' oldValue must not be empty here, because String.Replace throws on an empty search
            ' string.
            Return source.Replace(oldValue, newValue)
        End If
    End Function

    ''' <summary>
    ''' wrapper for the replace first method of strings that handles case insensitivity
    ''' </summary>
    ''' <param name="source">source string that contains content</param>
    ''' <param name="oldValue">substring to search for</param>
    ''' <param name="newValue">string to replace substring occurences with</param>
    ''' <param name="ignoreCase">boolean to indicate case-insenstitive search</param>
    ''' <returns>new source string with first substring replacement</returns>
    ''' <remarks></remarks>
    Public Function ReplaceFirst(ByVal source As String, ByVal oldValue As String, ByVal newValue As String, ByVal ignoreCase As Boolean) As String
        Dim result As String
        If ignoreCase = True Then
            ' Start must stay 1, because Strings.Replace drops the characters before Start from
            ' its result.
            result = Strings.Replace(source, oldValue, newValue, 1, 1, CompareMethod.Text)
        Else
            result = Strings.Replace(source, oldValue, newValue, 1, 1, CompareMethod.Binary)
        End If

        Return If(result, "")
    End Function

End Module
