''' <summary>
''' A small INI file: [section] lines followed by key=value lines. Keys and sections match
''' without regard to case. Calls take the key first, then the section.
''' </summary>
Public Class CustomIniFile

    Public ReadOnly fileName As String

    Public Sub New(ByVal sFile As String)
        fileName = sFile
    End Sub

    'Value of key in section, or sDefault when missing; bWriteDefault also stores the default
    Public Function settingsGetString(ByVal key As String, ByVal section As String, ByVal sDefault As String, Optional ByVal bWriteDefault As Boolean = False) As String
        Dim value As String = ReadINI(key, section)
        If value Is Nothing Then
            value = sDefault
            If bWriteDefault Then WriteINI(key, section, sDefault)
        End If
        Return value
    End Function

    'Value of key in section, or Nothing when the file, the section or the key is missing
    Public Function ReadINI(ByVal key As String, ByVal section As String) As String
        Try
            If Not System.IO.File.Exists(fileName) Then Return Nothing
            Dim inSection As Boolean = False
            For Each line As String In System.IO.File.ReadAllLines(fileName)
                Dim l As String = line.Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    inSection = String.Equals(l.Substring(1, l.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso l.Contains("=") AndAlso Not l.StartsWith(";") Then
                    Dim i As Integer = l.IndexOf("="c)
                    If String.Equals(l.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return l.Substring(i + 1).Trim()
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    'Sets key in section, adding the section and the key when missing
    Public Sub WriteINI(ByVal key As String, ByVal section As String, ByVal value As String)
        Try
            Dim lines As New List(Of String)
            If System.IO.File.Exists(fileName) Then lines.AddRange(System.IO.File.ReadAllLines(fileName))

            Dim sectionStart As Integer = -1
            Dim sectionEnd As Integer = lines.Count
            For i As Integer = 0 To lines.Count - 1
                Dim l As String = lines(i).Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    If sectionStart >= 0 Then
                        sectionEnd = i
                        Exit For
                    End If
                    If String.Equals(l.Substring(1, l.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase) Then sectionStart = i
                ElseIf sectionStart >= 0 AndAlso l.Contains("=") AndAlso Not l.StartsWith(";") Then
                    If String.Equals(l.Substring(0, l.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        lines(i) = key & "=" & value
                        System.IO.File.WriteAllLines(fileName, lines)
                        Return
                    End If
                End If
            Next

            If sectionStart < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            Else
                ' New key goes after the last non-empty line of its section.
                Dim insertAt As Integer = sectionEnd
                While insertAt > sectionStart + 1 AndAlso lines(insertAt - 1).Trim() = ""
                    insertAt -= 1
                End While
                lines.Insert(insertAt, key & "=" & value)
            End If

            Dim dir As String = System.IO.Path.GetDirectoryName(fileName)
            If dir <> "" AndAlso Not System.IO.Directory.Exists(dir) Then System.IO.Directory.CreateDirectory(dir)
            System.IO.File.WriteAllLines(fileName, lines)
        Catch ex As Exception
            SomeNativeCalls.debugMsg("Error writing " & fileName & ": " & ex.Message, 5000, False, True)
        End Try
    End Sub

End Class
