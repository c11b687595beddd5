''' <summary>
''' An INI file read and written by key and section. Sections and keys match case-insensitively.
''' The file is read again on every call, so changes made by another program while the script
''' runs are seen on the next read. Writing keeps every other line of the file, comments included.
''' </summary>
Public Class CustomIniFile
    Private fileName As String

    ''' <summary>
    ''' An empty name stands for the script's own settings file, .\Scripts\(script name).ini. The
    ''' path is used as given; the file does not have to exist yet.
    ''' </summary>
    Public Sub New(pFileName As String)
        If pFileName Is Nothing OrElse pFileName = "" Then
            fileName = ".\Scripts\" & THelper.getScriptname() & ".ini"
        Else
            fileName = pFileName
        End If
    End Sub

#Region "settings getters"
    ''' <summary>
    ''' A present key returns its text, even when it is empty. A missing key returns sDefault, which
    ''' is written to the file first when bWriteDefault is True.
    ''' </summary>
    Public Function settingsGetString(key As String, section As String, sDefault As String, bWriteDefault As Boolean) As String
        Dim value As String = Nothing
        If readValue(key, section, value) Then
            Return value
        End If

        If sDefault Is Nothing Then sDefault = ""
        If bWriteDefault Then writeValue(key, section, sDefault)
        Return sDefault
    End Function

    ''' <summary>
    ''' A value that is not a whole number gives iDefault and is left in the file as it is; only a
    ''' missing key is written back.
    ''' </summary>
    Public Function settingsGetInt32(key As String, section As String, iDefault As Integer, bWriteDefault As Boolean) As Integer
        Dim value As String = Nothing
        If readValue(key, section, value) Then
            Dim result As Integer
            If Integer.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return iDefault
        End If

        If bWriteDefault Then writeValue(key, section, iDefault.ToString(Globalization.CultureInfo.InvariantCulture))
        Return iDefault
    End Function

    ''' <summary>
    ''' Numbers are read and written with a dot as the decimal separator, whatever the system
    ''' culture is.
    ''' </summary>
    Public Function settingsGetDouble(key As String, section As String, dDefault As Double, bWriteDefault As Boolean) As Double
        Dim value As String = Nothing
        If readValue(key, section, value) Then
            Dim result As Double
            If Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return dDefault
        End If

        If bWriteDefault Then writeValue(key, section, dDefault.ToString(Globalization.CultureInfo.InvariantCulture))
        Return dDefault
    End Function

    ''' <summary>
    ''' The value is a key name such as N, LControlKey or None (any case), or the key's number. A
    ''' missing key is written back by name.
    ''' </summary>
    Public Function settingsGetKey(key As String, section As String, kDefault As System.Windows.Forms.Keys, bWriteDefault As Boolean) As System.Windows.Forms.Keys
        Dim value As String = Nothing
        If readValue(key, section, value) Then
            Dim number As Integer
            If Integer.TryParse(value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, number) Then
                Return CType(number, System.Windows.Forms.Keys)
            End If

            Dim result As System.Windows.Forms.Keys
            If value <> "" AndAlso [Enum].TryParse(value, True, result) Then
                Return result
            End If
            Return kDefault
        End If

        If bWriteDefault Then writeValue(key, section, kDefault.ToString())
        Return kDefault
    End Function
#End Region

#Region "writers"
    Public Sub WriteINI(key As String, section As String, value As String)
        If value Is Nothing Then value = ""
        writeValue(key, section, value)
    End Sub

    ''' <summary>
    ''' Numbers are written with a dot as the decimal separator, as the getters read them.
    ''' </summary>
    Public Sub WriteINI(key As String, section As String, value As Single)
        writeValue(key, section, value.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Writes "1" or "0", the only texts the readers compare against.
    ''' </summary>
    Public Sub WriteINIBool(key As String, section As String, bValue As Boolean)
        writeValue(key, section, If(bValue, "1", "0"))
    End Sub
#End Region

#Region "file access"
    ''' <summary>
    ''' Looks the key up in the first section with that name. Lines starting with ; or # are
    ''' comments. Returns False when the file, section or key is missing, or the file cannot be read.
    ''' </summary>
    Private Function readValue(key As String, section As String, ByRef value As String) As Boolean
        Dim content As TFileContent = readFile()
        If content Is Nothing Then
            Return False
        End If

        Dim idx As Integer = findKey(content.lines, findSection(content.lines, section), key)
        If idx < 0 Then
            Return False
        End If

        Dim line As String = content.lines(idx)
        value = line.Substring(line.IndexOf("="c) + 1).Trim()
        Return True
    End Function

    ''' <summary>
    ''' Replaces the key's value in place, or adds the key after the last non-empty line of its
    ''' section, or adds the section at the end of the file. The file and its folder are created
    ''' when missing. A file that exists but cannot be read (for example while another program
    ''' writes it) is left alone, so defaults never replace its content. I/O errors are ignored: the
    ''' setting is then simply not saved.
    ''' </summary>
    Private Sub writeValue(key As String, section As String, value As String)
        Try
            Dim content As TFileContent
            If IO.File.Exists(fileName) Then
                content = readFile()
                If content Is Nothing Then
                    Return
                End If
            Else
                content = New TFileContent()
            End If

            Dim lines As List(Of String) = content.lines
            Dim sectionIdx As Integer = findSection(lines, section)
            Dim keyIdx As Integer = findKey(lines, sectionIdx, key)

            If keyIdx >= 0 Then
                ' The key's spelling and the spacing before the value are kept.
                Dim line As String = lines(keyIdx)
                Dim eq As Integer = line.IndexOf("="c)
                Dim spacing As String = If(eq + 1 < line.Length AndAlso line.Chars(eq + 1) = " "c, " ", "")
                lines(keyIdx) = line.Substring(0, eq + 1) & spacing & value
            ElseIf sectionIdx >= 0 Then
                Dim insertAt As Integer = sectionIdx + 1
                Dim i As Integer = sectionIdx + 1
                While i < lines.Count AndAlso sectionName(lines(i)) Is Nothing
                    If lines(i).Trim() <> "" Then insertAt = i + 1
                    i += 1
                End While
                lines.Insert(insertAt, key & "=" & value)
            Else
                If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then
                    lines.Add("")
                End If
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            End If

            Dim folder As String = IO.Path.GetDirectoryName(fileName)
            If folder <> "" AndAlso Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If

            Dim sContent As String = String.Join(content.newLine, lines) & content.newLine
            Using fs As New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                Using sw As New IO.StreamWriter(fs, New System.Text.UTF8Encoding(content.bBom))
                    sw.Write(sContent)
                End Using
            End Using
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing or cannot be read. The line break and byte order
    ''' mark found are kept for writing the file back.
    ''' </summary>
    Private Function readFile() As TFileContent
        If Not IO.File.Exists(fileName) Then
            Return Nothing
        End If

        Dim bytes As Byte()
        Try
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                Using ms As New IO.MemoryStream()
                    fs.CopyTo(ms)
                    bytes = ms.ToArray()
                End Using
            End Using
        Catch ex As IO.IOException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try

        Dim content As New TFileContent()
        Dim start As Integer = 0
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            content.bBom = True
            start = 3
        End If

        Dim sContent As String = System.Text.Encoding.UTF8.GetString(bytes, start, bytes.Length - start)
        If sContent.Contains(vbCrLf) Then
            content.newLine = vbCrLf
        ElseIf sContent.Contains(vbLf) Then
            content.newLine = vbLf
        End If

        content.lines.AddRange(sContent.Replace(vbCrLf, vbLf).Split(ControlChars.Lf))
        ' The break after the last line is added again on writing.
        If content.lines.Count > 0 AndAlso content.lines(content.lines.Count - 1) = "" Then
            content.lines.RemoveAt(content.lines.Count - 1)
        End If
        Return content
    End Function

    ''' <summary>
    ''' Index of the first header of the section, or -1.
    ''' </summary>
    Private Shared Function findSection(lines As List(Of String), section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            Dim name As String = sectionName(lines(i))
            If name IsNot Nothing AndAlso String.Equals(name, section.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Index of the key's line between the section header and the next header, or -1 (also when
    ''' the section is missing).
    ''' </summary>
    Private Shared Function findKey(lines As List(Of String), sectionIdx As Integer, key As String) As Integer
        If sectionIdx < 0 Then
            Return -1
        End If

        Dim i As Integer = sectionIdx + 1
        While i < lines.Count AndAlso sectionName(lines(i)) Is Nothing
            Dim line As String = lines(i).Trim()
            Dim eq As Integer = line.IndexOf("="c)
            If eq > 0 AndAlso Not line.StartsWith(";") AndAlso Not line.StartsWith("#") Then
                If String.Equals(line.Substring(0, eq).Trim(), key.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            End If
            i += 1
        End While
        Return -1
    End Function

    ''' <summary>
    ''' The name inside [ ] when the line is a section header, otherwise Nothing.
    ''' </summary>
    Private Shared Function sectionName(line As String) As String
        Dim s As String = line.Trim()
        If s.StartsWith("[") Then
            Dim e As Integer = s.IndexOf("]"c)
            If e > 0 Then
                Return s.Substring(1, e - 1).Trim()
            End If
        End If
        Return Nothing
    End Function

    Private Class TFileContent
        Public lines As New List(Of String)
        Public newLine As String = vbCrLf
        Public bBom As Boolean = False
    End Class
#End Region
End Class
