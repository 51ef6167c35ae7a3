' Stand-in for the Windows API: kernel32's private-profile (INI file) functions and ole32's
' CoUninitialize. Those DLLs don't exist on this machine, so the functions are written here in
' Visual Basic, following the Windows ANSI versions as far as the callers rely on them.

''' <summary>
''' kernel32 GetPrivateProfile* funktsioonid: INI-fail loetakse igal kutsel uuesti. Tulemus
''' kirjutatakse puhvrisse (NUL-iga lõpetatult), puhvri pikkus jääb nSize.
''' </summary>
Public Module Kernel32

    ''' <summary>
    ''' Reads the file into (section name, lines) pairs. Blank and ';' lines are skipped, key=value
    ''' lines come back as "key=value" with blanks around key and value trimmed, other lines as-is.
    ''' A missing file gives an empty list.
    ''' </summary>
    Private Function ReadSections(lpFileName As String) As List(Of KeyValuePair(Of String, List(Of String)))
        Dim sections As New List(Of KeyValuePair(Of String, List(Of String)))
        If String.IsNullOrEmpty(lpFileName) OrElse Not File.Exists(lpFileName) Then Return sections
        For Each raw In File.ReadAllLines(lpFileName, Encoding.UTF8)
            Dim line = raw.Trim()
            If line = "" OrElse line.StartsWith(";") Then Continue For
            If line.StartsWith("[") AndAlso line.IndexOf("]"c) > 0 Then
                sections.Add(New KeyValuePair(Of String, List(Of String))(line.Substring(1, line.IndexOf("]"c) - 1).Trim(), New List(Of String)))
            ElseIf sections.Count > 0 Then
                Dim eq = line.IndexOf("="c)
                If eq >= 0 Then line = line.Substring(0, eq).Trim() & "=" & line.Substring(eq + 1).Trim()
                sections(sections.Count - 1).Value.Add(line)
            End If
        Next
        Return sections
    End Function

    ''' <summary> Lines of the first section with this name (case-insensitive), or Nothing. </summary>
    Private Function FindSection(lpFileName As String, name As String) As List(Of String)
        Return ReadSections(lpFileName).Where(Function(s) String.Equals(s.Key, name, StringComparison.OrdinalIgnoreCase)).Select(Function(s) s.Value).FirstOrDefault()
    End Function

    ''' <summary> Text cut or padded with NULs to exactly nSize chars. </summary>
    Private Function Fill(text As String, nSize As Integer) As String
        Return Left(text, nSize).PadRight(nSize, ChrW(0))
    End Function

    ''' <summary>
    ''' Writes items as "a\0b\0\0" and returns the count without the last NUL. If it doesn't fit,
    ''' as much as fits plus two NULs, and nSize - 2 is returned.
    ''' </summary>
    Private Function CopyList(items As IEnumerable(Of String), ByRef buffer As String, nSize As Integer) As Integer
        Dim text = String.Concat(items.Select(Function(s) s & vbNullChar)) & vbNullChar
        If text.Length <= nSize Then
            buffer = Fill(text, nSize)
            Return text.Length - 1
        End If
        Dim n = Math.Max(nSize - 2, 0)
        buffer = Fill(Left(text, n) & vbNullChar & vbNullChar, nSize)
        Return n
    End Function

    ''' <summary> Value of the key (or the default), NUL-terminated; returns its length. </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim value As String = Nothing
        Dim lines = FindSection(lpFileName, lpApplicationName)
        If lines IsNot Nothing Then
            For Each line In lines
                Dim eq = line.IndexOf("="c)
                If eq >= 0 AndAlso String.Equals(line.Substring(0, eq), lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                    value = line.Substring(eq + 1)
                    Exit For
                End If
            Next
        End If
        If value Is Nothing Then value = If(lpDefault, "").TrimEnd(" "c)
        ' Liiga pikk väärtus lõigatakse: nSize - 1 märki ja NUL.
        Dim n = Math.Max(Math.Min(value.Length, nSize - 1), 0)
        lpReturnedString = Fill(Left(value, n) & vbNullChar, nSize)
        Return n
    End Function

    ''' <summary> Lines of a section as a NUL list; 0 for a missing file or section. </summary>
    Public Function GetPrivateProfileSection(ByVal lpApplicationName As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Return CopyList(If(FindSection(lpFileName, lpApplicationName), New List(Of String)), lpReturnedString, nSize)
    End Function

    ''' <summary> All section names as a NUL list; 0 for a missing file. </summary>
    Public Function GetPrivateProfileSectionNames(ByRef lpReturnBuffer As String, ByVal nSize As Integer, ByVal lpName As String) As Integer
        Return CopyList(ReadSections(lpName).Select(Function(s) s.Key), lpReturnBuffer, nSize)
    End Function
End Module

''' <summary> ole32 asendus. </summary>
Public Module Ole32
    ''' <summary> Does nothing: there is no COM here. </summary>
    Public Sub CoUninitialize()
    End Sub
End Module
