' Reads and edits ini files directly with stream readers and writers. It also supplies the local
' machine's event log, read-only HKEY_LOCAL_MACHINE keys, a data path passed through
' IOUtils.RemoveFolderSeparator, and a drive list that skips drives that fail. Section headers and
' keys are matched case-insensitively on trimmed text, and a key counts only inside a matching
' section. SetIniSetting first scans for the section header and key line. It then appends a new
' section, inserts the key into the existing section, or rewrites the existing line in place, and
' writes the whole file back.
Imports System.IO

Friend Class ConfigCompactFx
    Inherits ConfigBase

#Region "GetIniSetting functions"

    ''' <summary>
    ''' Scans top to bottom and returns the first matching key in any matching section. For example,
    ''' "  Timeout = 30 " trims to "Timeout = 30", the '=' sits at 8, the key becomes "Timeout" and
    ''' the value "30". A section that appears twice is searched in both places.
    ''' </summary>
    Friend Overrides Function GetIniSetting(ByVal appName As String, ByVal section As String, ByVal setting As String, ByVal defaultValue As String, ByVal fileName As String) As String

        Dim isRightSection As Boolean
        Dim tr As TextReader

        tr = Nothing
        isRightSection = False
        Try
            tr = TextReader.Synchronized(New StreamReader(fileName))
            While tr.Peek <> -1
                Dim line As String
                line = tr.ReadLine.Trim

                Dim separator As Integer
                separator = line.IndexOf("=")
                ' separator > 0 skips lines with no '=' and lines with an empty key such as "=x".
                ' Inside a matching section the key test runs before the header test, so a line
                ' containing '=' there is never taken as a header.
                If isRightSection AndAlso separator > 0 AndAlso separator <= line.Length - 1 Then
                    If String.Compare(setting, line.Substring(0, separator).TrimEnd, True) = 0 Then
                        Return line.Substring(separator + 1, line.Length - (separator + 1)).TrimStart
                    End If
                ElseIf line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                    isRightSection = String.Compare(section, line.Substring(1, line.Length - 2).Trim, True) = 0
                End If
            End While
        Catch ex As FileNotFoundException 'Swallow; return empty
        Catch ex As DirectoryNotFoundException ' Ditto
        Catch ex As IOException ' Ditto
        Finally
            If Not tr Is Nothing Then
                tr.Close()
            End If
        End Try

        ' Setting to set default/null string if not found. Do not remove.
        Return String.Empty

    End Function

#End Region

#Region "GetIniSection functions"

    ''' <summary>
    ''' Collects every non-blank line of each matching section that does not start with ';', each
    ''' followed by a null character; lines need not contain '='. For example, [Db] holding a=1 and
    ''' b=2 yields "a=1", a null, "b=2", a null. A missing section gives String.Empty. IO errors
    ''' other than a missing file or folder reach the caller after the reader is closed.
    ''' </summary>
    Friend Overrides Function GetIniSection(ByRef sectionName As String, ByRef iniFile As String) As String
        Dim isInSection As Boolean = False
        Dim output As String = String.Empty
        Dim tr As StreamReader = Nothing

        Try
            tr = File.OpenText(iniFile)
            While tr.Peek() <> -1
                Dim line As String = tr.ReadLine().Trim()

                If line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                    isInSection = String.Compare(sectionName, line.Substring(1, line.Length - 2).Trim(), True) = 0
                ElseIf isInSection AndAlso Not String.IsNullOrEmpty(line) AndAlso Not line.TrimStart().StartsWith(";") Then
                    output &= line.Trim() & vbNullChar
                End If
            End While
        Catch ex As FileNotFoundException
        Catch ex As DirectoryNotFoundException
        Finally
            If (tr IsNot Nothing) Then tr.Close()
        End Try

        Return output
    End Function

#End Region

    Friend Overrides Function GetDataPath(ByVal subdirectoryName As String) As String

        Return IOUtils.RemoveFolderSeparator(MyBase.GetDataPath(subdirectoryName))

    End Function

    Protected Overrides Function GetEventLog() As Object
        ' Entries go to the local machine's Application log under the source "Calrevel Log".
        Return New System.Diagnostics.EventLog("Application", ".", "Calrevel Log")
    End Function

    Protected Overrides Function OpenRegKey(ByVal key As String) As Microsoft.Win32.RegistryKey
        ' Opens the key under HKEY_LOCAL_MACHINE read-only; OpenSubKey returns Nothing when the
        ' key is absent, so callers must test for it.
        Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
    End Function


#Region "SetIniSetting functions"

    ''' <summary>
    ''' Returns True only after one of the two write paths completes. Every exception, including one
    ''' from IOUtils.ClearFileReadOnly or a failed header search, is swallowed by the outer Catch
    ''' and gives False.
    ''' </summary>
    Friend Overrides Function SetIniSetting(
        ByVal appName As String,
        ByVal section As String,
        ByVal setting As String,
        ByVal value As String,
        ByVal fileName As String) As Boolean

        Try
            ' The read-only flag is cleared before anything else so that both the appending writer
            ' and the overwriting writer can open the file.
            IOUtils.ClearFileReadOnly(fileName)

            Dim isRightSection As Boolean
            isRightSection = False

            Dim line As String
            Dim tr As System.IO.TextReader
            Dim originalSection As String
            Dim originalLine As String
            originalSection = Nothing
            originalLine = Nothing

            tr = Nothing
            Try
                Try
                    tr = TextReader.Synchronized(New StreamReader(fileName))
                    'The first pass through reads the original section the setting is in as well as the original setting.
                    While tr.Peek <> -1
                        line = tr.ReadLine.Trim

                        Dim separator As Integer
                        separator = line.IndexOf("=")
                        If isRightSection AndAlso separator > 0 AndAlso separator <= line.Length - 1 Then
                            If String.Compare(setting, line.Substring(0, separator).TrimEnd, True) = 0 Then
                                ' originalLine keeps the trimmed key line. originalSection is the
                                ' header matched most recently, so once the key is found it is the
                                ' header of the section holding the key.
                                originalLine = line
                                Exit While
                            End If
                        ElseIf line.Length > 2 AndAlso line(0) = "[" AndAlso line(line.Length - 1) = "]" Then
                            isRightSection = String.Compare(section, line.Substring(1, line.Length - 2).Trim, True) = 0
                            If isRightSection Then
                                originalSection = line
                            End If
                        End If
                    End While
                    tr.Close()
                    tr = Nothing 'This is so that, in case of an error in the next block, the open tr handle will be closed. (Avoids keeping the file locked)
                Catch ex As FileNotFoundException 'Swallow; both the original line and the original section are expected to be null
                Catch ex As DirectoryNotFoundException 'Ditto
                End Try

                Dim tw As TextWriter = Nothing
                ' originalSection is empty when the file or its folder was missing or the section
                ' never appears. Appending with StreamWriter(fileName, True) creates a missing
                ' file, so a new file holds just "[Db]" then "Port=81".
                If String.IsNullOrEmpty(originalSection) Then
                    'The section is neither present nor associated with the incoming setting
                    Try
                        tw = TextWriter.Synchronized(New StreamWriter(fileName, True))
                        Dim iniFileInfo As New FileInfo(fileName)
                        ' FileInfo reads the length on disk, and nothing has gone through tw yet,
                        ' so a length above zero means existing content that needs a separating
                        ' blank line.
                        If iniFileInfo.Length > 0 Then tw.WriteLine(String.Empty)
                        tw.WriteLine("[" + section + "]")
                        tw.WriteLine(setting + "=" + value)
                        Return True
                    Finally
                        If tw IsNot Nothing Then
                            tw.Flush()
                            tw.Close()
                        End If
                    End Try
                Else
                    'The section is present
                    tr = TextReader.Synchronized(New StreamReader(fileName))
                    Dim iniContent As String = tr.ReadToEnd
                    tr.Close()
                    tr = Nothing 'This last part is so that tr doesn't try to close again (happens if next portion throws an exception)

                    ' Starting at minus the header length makes the first search begin at index 0.
                    ' A hit is skipped while a ';' follows the last line break before it, meaning
                    ' the header text sits inside a comment. With "; old [Db]", a line break and
                    ' "[Db]", the hit at 6 is skipped and sectionStart lands on 12.
                    Dim sectionStart As Integer = -1 * originalSection.Length
                    Do
                        sectionStart = iniContent.IndexOf(originalSection, sectionStart + originalSection.Length, StringComparison.OrdinalIgnoreCase)
                    Loop While (iniContent.Substring(0, sectionStart).LastIndexOf(";") > iniContent.Substring(0, sectionStart).LastIndexOf(Environment.NewLine))

                    If String.IsNullOrEmpty(originalLine) Then
                        'The section is present but the setting is not

                        'Find the beginning of the next section
                        Dim nextSectionStart As Integer = iniContent.IndexOf(Environment.NewLine + "[", sectionStart + originalSection.Length)

                        ' With no later line starting with '[', the key goes at the end of the
                        ' file. A line break is added first if the content lacks one, and none is
                        ' written after the key.
                        If nextSectionStart = -1 Then
                            'This is the last section in the file
                            If Not iniContent.EndsWith(Environment.NewLine) Then
                                iniContent += Environment.NewLine
                            End If
                            iniContent += setting + "=" + value
                        Else
                            'This section is not the last in the file
                            nextSectionStart += Environment.NewLine.Length
                            ' sectionString is the section body from the end of its header up to
                            ' the next header, including the line break before that header.
                            Dim sectionString As String = iniContent.Substring(sectionStart + originalSection.Length, nextSectionStart - sectionStart - originalSection.Length)
                            Dim sectionEndComments As String = String.Empty
                            ' Peels lines off the end of the body while they are blank or start
                            ' with ';', so trailing comments stay above the next header. For
                            ' "[A]", "x=1", a blank line, ";c", "[B]" with two-character line
                            ' breaks, the loop stops at the piece starting "x=1" and
                            ' newSettingIndex is 10, right after "x=1" and its line break.
                            Do
                                sectionEndComments = sectionString.Substring(sectionString.Substring(0, sectionString.Length - sectionEndComments.Length - Environment.NewLine.Length).LastIndexOf(Environment.NewLine) + Environment.NewLine.Length)
                            Loop While (String.IsNullOrEmpty(sectionEndComments) OrElse sectionEndComments.StartsWith(Environment.NewLine) OrElse sectionEndComments.StartsWith(";"))
                            ' The start of the peeled tail plus the length of its first line and
                            ' line break, which is just past the last real line of the section.
                            Dim newSettingIndex As Integer = nextSectionStart - sectionEndComments.Length + sectionEndComments.IndexOf(Environment.NewLine) + Environment.NewLine.Length
                            iniContent = iniContent.Insert(newSettingIndex, setting + "=" + value + Environment.NewLine)
                        End If
                    Else
                        'The section and the setting both are present

                        ' Replace setting value with incoming value
                        Dim settingStart As Integer = sectionStart

                        Do
                            Dim settingArray() As String
                            ' Splitting at every line start gives an empty piece at index 0 and
                            ' then one piece per line, each with its line break. Summing piece
                            ' lengths from index 1 therefore moves settingStart line by line from
                            ' the header.
                            settingArray = System.Text.RegularExpressions.Regex.Split(iniContent.Substring(sectionStart), ".*^", System.Text.RegularExpressions.RegexOptions.Multiline)

                            Dim loop1 As Integer
                            For loop1 = 1 To settingArray.Length - 1
                                ' Avoiding starting tokens. An indented line matches too, and the
                                ' position moves past its indent.
                                If originalLine = settingArray(loop1).Trim Then
                                    settingStart += settingArray(loop1).Length - settingArray(loop1).TrimStart.Length
                                    Exit For
                                End If

                                settingStart += settingArray(loop1).Length
                            Next

                            ' If the matched line lies past the next header, the first header
                            ' occurrence was another copy of the same section, so the search
                            ' restarts at the next occurrence of that header.
                            Dim nextSectionStart As Integer = iniContent.IndexOf(Environment.NewLine + "[", sectionStart + originalSection.Length)
                            If nextSectionStart <> -1 AndAlso settingStart > nextSectionStart Then
                                sectionStart = iniContent.IndexOf(originalSection, sectionStart + originalSection.Length, StringComparison.OrdinalIgnoreCase)
                                settingStart = sectionStart
                            Else
                                Exit Do
                            End If
                        Loop

                        ' Only the trimmed line is replaced, so the indent and line break stay.
                        ' The key's spelling and the spacing around '=' come from the arguments,
                        ' e.g. "  Port = 80" becomes "  Port=81".
                        iniContent = iniContent.Remove(settingStart, originalLine.Length)
                        iniContent = iniContent.Insert(settingStart, setting + "=" + value)
                    End If

                    Dim newFile As TextWriter

                    newFile = Nothing
                    Try
                        ' The file is overwritten in full. Writing the pieces from index 1 skips
                        ' only the empty leading piece of the split, so the text is written out
                        ' unchanged apart from the edit.
                        newFile = TextWriter.Synchronized(New StreamWriter(fileName, False))
                        Dim settingArray() As String
                        settingArray = System.Text.RegularExpressions.Regex.Split(iniContent, ".*^", System.Text.RegularExpressions.RegexOptions.Multiline)

                        Dim loop1 As Integer
                        For loop1 = 1 To settingArray.Length - 1
                            newFile.Write(settingArray(loop1))
                        Next

                        Return True
                    Finally
                        If Not newFile Is Nothing Then
                            newFile.Flush()
                            newFile.Close()
                        End If
                    End Try
                End If
            Finally
                If tr IsNot Nothing Then
                    tr.Close()
                End If
            End Try
        Catch
        End Try

        Return False

    End Function

#End Region

    ''' <summary>
    ''' Drives whose DriveInfo construction raises Win32Exception are left out; any other exception
    ''' reaches the caller.
    ''' </summary>
    Protected Overrides Function GetLogicalDrives() As DriveInfo()

        Dim logicalDrivesList As New List(Of DriveInfo)
        For Each driveName As String In Environment.GetLogicalDrives()
            Try
                logicalDrivesList.Add(New DriveInfo(driveName))
            Catch e As System.ComponentModel.Win32Exception 'Swallow exceptions while adding drives
            End Try
        Next
        Return logicalDrivesList.ToArray

    End Function


End Class
