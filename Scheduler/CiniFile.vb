''' <summary>
''' Reads and writes one INI file: "[section]" lines, then "key=value" lines. Sections and keys
''' match in any case. The console and the core share it for config\settings.ini.
''' </summary>
Public Class CiniFile
    Public INIFile As String = ""

    ''' <summary>
    ''' One lock for every file, so the console and the core never interleave a read and a write.
    ''' </summary>
    Private Shared FileLock As New Object

    ''' <summary>
    ''' Returns the value of key in section, or "" when the file, section or key is missing.
    ''' </summary>
    Public Function GetFile(ByVal section As String, ByVal key As String) As String
        Dim lines() As String = ReadLines()
        Dim i As Integer = FindKey(lines, section, key)

        If i < 0 Then Return ""
        Return Mid$(lines(i), InStr(lines(i), "=") + 1).Trim
    End Function

    ''' <summary>
    ''' Sets key in section to value, adding the key, the section or the file (and its folder) as
    ''' needed.
    ''' </summary>
    Public Sub WriteFile(ByVal section As String, ByVal key As String, ByVal value As String)
        SyncLock FileLock
            Dim lines As New List(Of String)(ReadLines())
            Dim i As Integer = FindKey(lines.ToArray, section, key)

            If i >= 0 Then
                lines(i) = key & "=" & value
            Else
                i = FindSection(lines.ToArray, section)
                If i < 0 Then
                    lines.Add("[" & section & "]")
                    i = lines.Count - 1
                End If
                ' The new key goes after the section's last line that is not blank.
                Dim last As Integer = i
                For j As Integer = i + 1 To lines.Count - 1
                    If lines(j).Trim.StartsWith("[") Then Exit For
                    If lines(j).Trim <> "" Then last = j
                Next
                lines.Insert(last + 1, key & "=" & value)
            End If

            Dim folder As String = IO.Path.GetDirectoryName(INIFile)
            If folder <> "" AndAlso Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllLines(INIFile, lines.ToArray)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The key=value lines of section, in file order.
    ''' </summary>
    Public Function GetSection(ByVal section As String) As List(Of KeyValuePair(Of String, String))
        Dim lines() As String = ReadLines()
        Dim found As New List(Of KeyValuePair(Of String, String))

        For i As Integer = FindSection(lines, section) + 1 To lines.Length - 1
            If i = 0 OrElse lines(i).Trim.StartsWith("[") Then Exit For
            If InStr(lines(i), "=") > 1 Then found.Add(New KeyValuePair(Of String, String)(Left(lines(i), InStr(lines(i), "=") - 1).Trim, Mid$(lines(i), InStr(lines(i), "=") + 1).Trim))
        Next
        Return found
    End Function

    Private Function ReadLines() As String()
        SyncLock FileLock
            If Not IO.File.Exists(INIFile) Then Return New String() {}
            Return IO.File.ReadAllLines(INIFile)
        End SyncLock
    End Function

    Private Shared Function FindSection(ByVal lines() As String, ByVal section As String) As Integer
        For i As Integer = 0 To lines.Length - 1
            If String.Compare(lines(i).Trim, "[" & section & "]", True) = 0 Then Return i
        Next
        Return -1
    End Function

    Private Shared Function FindKey(ByVal lines() As String, ByVal section As String, ByVal key As String) As Integer
        Dim i As Integer = FindSection(lines, section)

        If i < 0 Then Return -1
        For i = i + 1 To lines.Length - 1
            Dim l As String = lines(i).Trim
            If l.StartsWith("[") Then Exit For
            If InStr(l, "=") > 1 AndAlso String.Compare(Left(l, InStr(l, "=") - 1).Trim, key, True) = 0 Then Return i
        Next
        Return -1
    End Function
End Class
