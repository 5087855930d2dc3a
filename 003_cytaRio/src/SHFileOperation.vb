' Wraps the Windows shell file-operation API to copy files. It can copy a list of paths into one
' destination folder, or a list of relative names from a source root to matching paths under a
' destination root. The public overloads lead to two CopyFiles bodies, which build null-separated
' path lists, fill the native structure and call RunShellFileOperation. That method picks the
' structure layout that fits the process's pointer size. A nonzero result throws with the code in
' hex, and a user-aborted run throws OperationCanceledException. Where the directory separator
' isn't a backslash, the relative-name copy uses System.IO instead of the shell.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Text

Class SHFileOperation

#Region " Public Interface "

    ''' <summary>
    ''' Each member equals a native FOF_ bit, so casting this enum to SHFileOperationFlags passes
    ''' the bits through unchanged.
    ''' </summary>
    <Flags()> _
    Public Enum SHCopyFlags
        None = 0
        MultipleDestinationFiles = SHFileOperationFlags.FOF_MULTIDESTFILES
        Silent = SHFileOperationFlags.FOF_SILENT
        AllowUndo = SHFileOperationFlags.FOF_ALLOWUNDO
        RenameOnCollision = SHFileOperationFlags.FOF_RENAMEONCOLLISION
        ''' <summary>
        ''' Prevents the display of a dialog with an error message.
        ''' </summary>
        NoErrorUI = SHFileOperationFlags.FOF_NOERRORUI
        FilesOnly = SHFileOperationFlags.FOF_FILESONLY
        ''' <summary>
        ''' Don't display confirmation dialogs when creating new folders.
        ''' </summary>
        DontConfirmNewDirectories = SHFileOperationFlags.FOF_NOCONFIRMMKDIR
        ''' <summary>
        ''' Don't display any confirmation dialogs.
        ''' </summary>
        NoConfirmation = SHFileOperationFlags.FOF_NOCONFIRMATION
        ''' <summary>
        ''' Don't copy security attributes.
        ''' </summary>
        DontCopySecurityAttributes = SHFileOperationFlags.FOF_NOCOPYSECURITYATTRIBS
        NoRecursion = SHFileOperationFlags.FOF_NORECURSION
        WarnOnPermanentDelete = SHFileOperationFlags.FOF_WANTNUKEWARNING

        ''' <summary>
        ''' Combines 0x4, 0x400, 0x200 and 0x10 into 0x614.
        ''' </summary>
        NoUI = Silent Or NoErrorUI Or DontConfirmNewDirectories Or NoConfirmation
    End Enum

    ''' <summary>
    ''' The array overloads copy the array into a List and defer to the matching CopyFiles.
    ''' </summary>
    Public Shared Sub SHCopyFiles(ByVal files() As String, ByVal destinationPath As String)
        CopyFiles(New List(Of String)(files), destinationPath)
    End Sub

    Public Shared Sub SHCopyFiles(ByVal files() As String, ByVal destinationPath As String, ByVal flags As SHCopyFlags)
        CopyFiles(New List(Of String)(files), destinationPath, flags)
    End Sub

    Public Shared Sub CopyFiles(ByVal files As IList(Of String), ByVal destinationPath As String)
        CopyFiles(files, destinationPath, SHCopyFlags.None)
    End Sub

    ''' <summary>
    ''' This body copies every listed path into the single destination folder; it has no branch for
    ''' non-Windows platforms.
    ''' </summary>
    Public Shared Sub CopyFiles(ByVal files As IList(Of String), ByVal destinationPath As String, ByVal flags As SHCopyFlags)
        Dim destinationBuffer As New StringBuilder
        For Each file As String In files
            ' The buffer collects the source paths, each ending in a null; for example
            ' {"a.txt","b.txt"} becomes "a.txt\0b.txt\0".
            destinationBuffer.AppendFormat("{0}" & vbNullChar, file)
        Next
        Dim shcop As New SHFILEOPSTRUCT
        shcop.hwnd = System.IntPtr.Zero
        shcop.wFunc = SHFileOperationTypes.FO_COPY
        ' The extra null makes the list end in two nulls, which is how the API finds the end of a
        ' multi-string.
        shcop.pFrom = destinationBuffer.ToString + vbNullChar
        shcop.pTo = destinationPath & vbNullChar & vbNullChar
        shcop.fFlags = CType(flags, SHFileOperationFlags)
        Dim result As Integer = RunShellFileOperation(shcop)

        ' The error code is checked first; the abort check only matters when the call itself
        ' reported success.
        If result <> 0 Then
            Throw New Exception("SHFileOperation (copy) failed with error code 0x" + result.ToString("X") + ".")
        ElseIf shcop.fAnyOperationsAborted Then
            Throw New OperationCanceledException("SHFileOperation (copy) cancelled by user.")
        End If
    End Sub

    Public Shared Sub SHCopyFiles(ByVal files() As String, ByVal sourcePath As String, _
                                  ByVal destinationPath As String)
        CopyFiles(New List(Of String)(files), sourcePath, destinationPath)
    End Sub

    Public Shared Sub SHCopyFiles(ByVal files() As String, ByVal sourcePath As String, _
                                  ByVal destinationPath As String, ByVal flags As SHCopyFlags)
        CopyFiles(New List(Of String)(files), sourcePath, destinationPath, flags)
    End Sub

    Public Shared Sub CopyFiles(ByVal files As IList(Of String), ByVal sourcePath As String, _
                                ByVal destinationPath As String)
        CopyFiles(files, sourcePath, destinationPath, SHCopyFlags.None)
    End Sub

    Public Shared Sub CopyFiles(ByVal files As IList(Of String), ByVal sourcePath As String, _
                                ByVal destinationPath As String, ByVal flags As SHCopyFlags)
        ' Forced on so pTo is read as one destination per source, paired by position with pFrom.
        flags = flags Or SHCopyFlags.MultipleDestinationFiles
        ' Each root is joined directly to every relative name below, so both pass through
        ' NormalizePath first.
        sourcePath = NormalizePath(sourcePath)
        destinationPath = NormalizePath(destinationPath)
        If IO.Path.DirectorySeparatorChar <> "\"c Then
            ' No Windows shell here: each file is copied under the same relative name, overwriting.
            For Each file As String In files
                ' CreateDirectory also builds any missing parent folders; the flags play no part
                ' in this branch.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinationPath & NativePath(file)))
                IO.File.Copy(sourcePath & NativePath(file), destinationPath & NativePath(file), True)
            Next
            Return
        End If
        Dim sourceBuffer As New StringBuilder
        Dim destinationBuffer As New StringBuilder
        For Each file As String In files
            ' The nth source and nth destination entries are built from the same relative name,
            ' which keeps the pairing that MultipleDestinationFiles needs.
            sourceBuffer.AppendFormat("{0}{1}" & vbNullChar, sourcePath, file)
            destinationBuffer.AppendFormat("{0}{1}" & vbNullChar, destinationPath, file)
        Next
        Dim source As String = sourceBuffer.ToString() & vbNullChar
        Dim destination As String = destinationBuffer.ToString & vbNullChar
        ' Forward slashes in the relative names become backslashes, so "img/a.png" under a root of
        ' C:\src\ is sent as C:\src\img\a.png.
        source = source.Replace("/", "\")
        destination = destination.Replace("/", "\")
        Dim shcop As New SHFILEOPSTRUCT
        shcop.hwnd = System.IntPtr.Zero
        shcop.wFunc = SHFileOperationTypes.FO_COPY
        shcop.pFrom = source
        shcop.pTo = destination
        shcop.fFlags = CType(flags, SHFileOperationFlags)
        Dim result As Integer = RunShellFileOperation(shcop)

        If result <> 0 Then
            Throw New Exception("SHFileOperation (copy) failed with error code 0x" + result.ToString("X") + ".")
        ElseIf shcop.fAnyOperationsAborted Then
            Throw New OperationCanceledException("SHFileOperation (copy) cancelled by user.")
        End If
    End Sub

#End Region

#Region " Private Interface "

    ''' <summary>
    ''' Default-packed layout, passed as-is in 64-bit processes; there the 4-byte flags field spans
    ''' the native 2-byte flags plus the alignment padding before the abort flag.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Protected Structure SHFILEOPSTRUCT
        Public hwnd As System.IntPtr
        Public wFunc As SHFileOperationTypes
        <MarshalAs(UnmanagedType.LPWStr)> Public pFrom As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pTo As String
        Public fFlags As SHFileOperationFlags
        ''' <summary>
        ''' Boolean marshals as a 4-byte Win32 BOOL. Because the structure is passed ByRef, the
        ''' value the shell writes comes back to the caller.
        ''' </summary>
        Public fAnyOperationsAborted As Boolean
        Public hNameMappings As System.IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' Native flag bits; SHCopyFlags exposes a subset under friendlier names.
    ''' </summary>
    <System.FlagsAttribute()> _
    Protected Enum SHFileOperationFlags As Integer
        FOF_MULTIDESTFILES = &H1
        FOF_CONFIRMMOUSE = &H2              'Not implemented.
        FOF_SILENT = &H4
        FOF_RENAMEONCOLLISION = &H8
        FOF_NOCONFIRMATION = &H10
        FOF_WANTMAPPINGHANDLE = &H20        'Fill in SHFILEOPSTRUCT.hNameMappings.
        '                                    Must be freed using SHFreeNameMappings
        FOF_ALLOWUNDO = &H40
        FOF_FILESONLY = &H80                'On *.*, do only files
        FOF_SIMPLEPROGRESS = &H100          'Means don't show names of files
        FOF_NOCONFIRMMKDIR = &H200          'Don't confirm making any needed dirs
        FOF_NOERRORUI = &H400               'Don't put up error UI
        FOF_NOCOPYSECURITYATTRIBS = &H800   'Don't copy NT file Security Attributes
        FOF_NORECURSION = &H1000            'Don't recurse into directories.
        FOF_NO_CONNECTED_ELEMENTS = &H2000  'Don't operate on connected file elements.
        FOF_WANTNUKEWARNING = &H4000        'During delete operation,
        '                                    warn if nuking instead of recycling (partially overrides FOF_NOCONFIRMATION)
        FOF_NORECURSEREPARSE = &H8000       'Treat reparse points as objects 
        '                                     not containers
    End Enum

    ''' <summary>
    ''' Native operation codes; this class only ever sends FO_COPY.
    ''' </summary>
    Protected Enum SHFileOperationTypes As UInteger
        FO_MOVE = &H1
        FO_COPY = &H2
        FO_DELETE = &H3
        FO_RENAME = &H4
    End Enum

    ''' <summary>
    ''' Bound to the Unicode entry point to match CharSet.Unicode and the LPWStr string fields.
    ''' </summary>
    Protected Declare Function ShellFileOperation Lib "shell32.dll" Alias "SHFileOperationW" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    ''' <summary>
    ''' 32-bit layout of the native structure: byte-packed, with a 2-byte WORD for the flags.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=1)> _
    Private Structure SHFILEOPSTRUCT32
        Public hwnd As System.IntPtr
        Public wFunc As SHFileOperationTypes
        <MarshalAs(UnmanagedType.LPWStr)> Public pFrom As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pTo As String
        ''' <summary>
        ''' With Pack:=1 this field sits at offset 16, and the abort flag follows directly at offset
        ''' 18 with no padding.
        ''' </summary>
        Public fFlags As UShort
        Public fAnyOperationsAborted As Boolean
        Public hNameMappings As System.IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' A separate declaration is needed because the parameter type differs from the 64-bit one.
    ''' </summary>
    Private Declare Function ShellFileOperation32 Lib "shell32.dll" Alias "SHFileOperationW" (ByRef lpFileOp As SHFILEOPSTRUCT32) As Integer

    ''' <summary>
    ''' A 4-byte IntPtr means a 32-bit process. The fields are copied into the packed layout, and
    ''' CUShort holds every defined bit, since the highest is 0x8000.
    ''' </summary>
    Private Shared Function RunShellFileOperation(ByRef op As SHFILEOPSTRUCT) As Integer
        If IntPtr.Size <> 4 Then Return ShellFileOperation(op)
        Dim op32 As New SHFILEOPSTRUCT32
        op32.hwnd = op.hwnd
        op32.wFunc = op.wFunc
        op32.pFrom = op.pFrom
        op32.pTo = op.pTo
        op32.fFlags = CUShort(op.fFlags)
        op32.hNameMappings = op.hNameMappings
        op32.lpszProgressTitle = op.lpszProgressTitle
        Dim result As Integer = ShellFileOperation32(op32)
        ' The outputs are copied back; otherwise the abort check in CopyFiles would always read
        ' the initial False.
        op.fAnyOperationsAborted = op32.fAnyOperationsAborted
        op.hNameMappings = op32.hNameMappings
        Return result
    End Function

#End Region

End Class
