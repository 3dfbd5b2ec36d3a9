Option Strict Off
Option Explicit On
Imports System.IO

''' <summary>
''' Reads and writes a binary file of database connection settings in which each name and value is
''' XOR-scrambled with a fixed key. Also converts between that file and a delimited name=value
''' string.
''' </summary>
Friend NotInheritable Class VDFUtils

    Private Sub New()

    End Sub

    Friend Const CLASSNAME As String = "CalrevelConfigUtility."
    Friend Const THIS_APP_NAME As String = "CalrevelConfigUtility"

    'Encrypt Configuration Data
    Friend Shared Function Encrypt(ByVal sourceData As String) As String
        ' Each character code is XORed with the key character at the same position, and the key
        ' repeats. Applying it twice restores the input, which is why Decrypt simply calls this
        ' method. With a 14-character key, the 15th input character reuses the key's first
        ' character.
        Dim data As String
        Dim I, J As Integer
        Dim key As String
        Dim output As String

        key = "CalrevelConfig"

        ' The result is pre-sized with spaces and filled in place by the Mid statement; empty
        ' input returns an empty string.
        data = Space(Len(sourceData))

        If Len(data) = 0 Then Return ""

        For I = 1 To Len(data)
            J = J + 1
            If J > Len(key) Then J = 1
            output = Chr(Asc(Mid(sourceData, I, 1)) Xor Asc(Mid(key, J, 1)))
            Mid(data, I, 1) = output
        Next

        Return data

    End Function

    Friend Shared Function Decrypt(ByVal encryptedData As String) As String
        Return Encrypt(encryptedData)
    End Function

    ''' <summary>
    ''' Reverses EncryptH: it reads two characters at a time as a hex number, rebuilds the scrambled
    ''' string, then unscrambles it. Input shorter than two characters yields an empty result.
    ''' </summary>
    Friend Shared Function DecryptH(ByVal encryptedData As String) As String
        Dim data As String
        Dim I As Integer
        Dim testHex As String
        Dim tempChar As String

        data = ""
        testHex = ""
        I = 0
        tempChar = ""

        If Len(encryptedData) > 1 Then
            I = 1
            Do
                ' TrimEnd handles a single hex digit followed by the padding space that EncryptH
                ' leaves for character codes below 16.
                testHex = "&H" & Mid(encryptedData, I, 2).TrimEnd()
                data = data & Chr(CInt(testHex))
                I = I + 2
            Loop Until I >= Len(encryptedData)
        End If

        Return Decrypt(data)

    End Function

    ''' <summary>
    ''' Scrambles the input, then writes each character code as hex into a string twice as long, two
    ''' positions per character. A code of 65 becomes "41", and a code of 10 becomes "A" followed by
    ''' the untouched padding space.
    ''' </summary>
    Friend Shared Function EncryptH(ByVal sourceData As String) As String
        Dim data As String
        Dim I, J As Integer

        data = Encrypt(sourceData)

        EncryptH = Space(Len(data) * 2)

        I = 1
        For J = 1 To Len(data)
            Mid(EncryptH, I, 2) = Hex(Asc(Mid(data, J, 1)))
            I = I + 2
        Next J

        Return EncryptH
    End Function

    ''' <summary>
    ''' Looks in filePath for appName.vdf, then for a default .vdf name. Returns only the file name
    ''' that was found, or an empty string when neither exists or the check throws.
    ''' </summary>
    Friend Shared Function GetOverrideVDFName(ByVal filePath As String, ByVal appName As String) As String
        Dim vdfName As String
        Dim vdfFileName As String

        vdfName = appName & ".vdf"
        vdfFileName = IOUtils.AppendFolderSeparator(filePath) & vdfName

        Try
            If Not File.Exists(vdfFileName) Then
                vdfName = "CALREVEL.vdf" 'Default VDF name
                vdfFileName = IOUtils.AppendFolderSeparator(filePath) & vdfName
                'Default VDF name
                If Not File.Exists(vdfFileName) Then
                    vdfName = ""
                End If
            End If
        Catch ex As Exception
            vdfName = ""
        End Try

        Return vdfName
    End Function

    Friend Shared Function ParseDBOutput(ByVal inputData As String, ByRef dbServer As String, ByRef dbName As String, ByRef dbUser As String, ByRef dbPassword As String, ByRef dbProvider As String, ByRef integratedSecurity As Boolean) As Boolean
        Dim commaPos, EqualPos As Integer
        Dim nameValueSeparator As String
        Dim nameString, valueString As String
        Dim remainingData As String 'used to store the part of the string not yet parsed.

        If Len(inputData) < 2 Then
            Return False
        End If

        'The first character is the Name/Value Pair separator
        nameValueSeparator = Left(inputData, 1)

        nameString = ""
        valueString = ""
        remainingData = Mid(inputData, 2)
        commaPos = InStr(1, remainingData, nameValueSeparator)
        EqualPos = InStr(1, remainingData, "=")
        Do
            If EqualPos > 0 Then
                nameString = Mid(remainingData, 1, EqualPos - 1)
                ' The value runs from after "=" up to the next separator. For remainingData
                ' "S=srv|D=db|", EqualPos is 2 and commaPos is 6, so the value is
                ' Mid(remainingData, 3, 3), which gives "srv".
                valueString = Mid(remainingData, EqualPos + 1, commaPos - EqualPos - 1)
                Select Case nameString
                    Case "S"
                        dbServer = valueString
                    Case "P"
                        dbPassword = valueString
                    Case "D"
                        dbName = valueString
                    Case "U"
                        dbUser = valueString
                    Case "R"
                        dbProvider = valueString
                    Case "I"
                        integratedSecurity = (valueString = "Y")
                End Select
            End If
            remainingData = Mid(remainingData, commaPos + 1)
            commaPos = InStr(1, remainingData, nameValueSeparator)
            EqualPos = InStr(1, remainingData, "=")
        Loop While commaPos > 0

        Return True

    End Function

    ''' <summary>
    ''' Builds the string that ParseDBOutput and WriteConfig expect, with "|" as the leading
    ''' separator and closing each pair with it. The provider is always written as SQLOLEDB.
    ''' </summary>
    Friend Shared Function WrapConfigData(ByVal dbServer As String, ByVal dbName As String, ByVal dbUser As String, ByVal dbPassword As String, ByVal integratedSecurity As Boolean) As String
        Dim outputValue As String

        outputValue = "|" 'This is the field separator.

        outputValue = outputValue & "S=" & dbServer & "|"
        outputValue = outputValue & "D=" & dbName & "|"
        outputValue = outputValue & "R=SQLOLEDB|"
        outputValue = outputValue & "U=" & dbUser & "|"
        outputValue = outputValue & "P=" & dbPassword & "|"
        outputValue = outputValue & "I=" & CStr(IIf(integratedSecurity, "Y", "N")) & "|"

        Return outputValue
    End Function

    ''' <summary>
    ''' Parses inputData the same way as ParseDBOutput and writes each pair to overrideFile as a
    ''' scrambled name and value, each preceded by its length as a 16-bit integer; ReadConfig reads
    ''' this layout back. Returns False for short input or an empty file name, and exceptions
    ''' propagate after the writer is closed.
    ''' </summary>
    Friend Shared Function WriteConfig(ByVal appName As String, ByVal inputData As String, ByVal overrideFile As String) As Boolean
        Dim commaPos, EqualPos As Integer
        Dim nameValueSeparator As String
        Dim nameString, valueString As String
        Dim remainingData As String 'used to store the part of the string not yet parsed.

        Dim fileName As String
        Dim bw As BinaryWriter
        bw = Nothing
        fileName = String.Empty
        Dim c As ConfigInfo
        Dim nameLength As Short
        Dim valueLength As Short

        Try
            If Len(inputData) < 2 Then
                Return False
            End If

            'The first character is the Name/Value Pair separator
            nameValueSeparator = Left(inputData, 1)

            remainingData = Mid(inputData, 2)
            commaPos = InStr(1, remainingData, nameValueSeparator)
            EqualPos = InStr(1, remainingData, "=")
            If overrideFile = "" Then
                Return False
            End If
            fileName = overrideFile

            If Not File.Exists(fileName) Then

                If IOUtils.CreateFileSafe(fileName) = False Then
                    Return False
                End If
            Else
                ' Truncating an existing file empties it, so no old pairs remain after new content
                ' that may be shorter.
                Dim fs As New FileStream(fileName, FileMode.Truncate, FileAccess.ReadWrite, FileShare.None)
                fs.Close()
            End If

            bw = New BinaryWriter(File.Open(fileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read))

            Do
                If EqualPos > 0 Then
                    nameString = Mid(remainingData, 1, EqualPos - 1)
                    valueString = Mid(remainingData, EqualPos + 1, commaPos - EqualPos - 1)


                    'Important!!!
                    'Note that the format bieng written here MUST remain in sync with the
                    'format that is being read by the ReadConfig routine!!

                    c = New ConfigInfo
                    c.Name = Encrypt(nameString)
                    c.Value = Encrypt(valueString)

                    ' The prefix counts characters, not bytes, which matches ReadChars on the
                    ' reading side. CShort limits each item to 32767 characters.
                    nameLength = CShort(c.Name.Length)
                    bw.Write(nameLength)
                    bw.Write(c.Name.ToCharArray())

                    valueLength = CShort(c.Value.Length)
                    bw.Write(valueLength)
                    bw.Write(c.Value.ToCharArray())

                End If
                remainingData = Mid(remainingData, commaPos + 1)
                commaPos = InStr(1, remainingData, nameValueSeparator)
                EqualPos = InStr(1, remainingData, "=")
            Loop While commaPos > 0

            Return True

        Finally
            ' Flushing and closing in Finally releases the file even when a write throws.
            If bw IsNot Nothing Then
                bw.Flush()
                bw.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads length-prefixed pairs until the end of the stream and rebuilds "|name=value|..." with
    ''' names and values unscrambled; an empty file gives empty output. Returns False when the file
    ''' is missing or reading throws, and the reader is closed in either case.
    ''' </summary>
    Friend Shared Function ReadConfig(ByVal configFile As String, ByRef output As String) As Boolean
        Dim br As BinaryReader
        br = Nothing
        Dim c As ConfigInfo
        c = New ConfigInfo
        Dim itemLength As Short
        output = ""

        Try
            '-Read the configuration file for this application
            Try
                ReadConfig = False
                If Not File.Exists(configFile) Then
                    Return False
                End If
                br = New BinaryReader(File.Open(configFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Do While br.BaseStream.Position < br.BaseStream.Length
                    itemLength = br.ReadInt16()
                    c.Name = New String(br.ReadChars(itemLength))

                    itemLength = br.ReadInt16()
                    c.Value = New String(br.ReadChars(itemLength))

                    ' The leading separator is added once, before the first pair, so the output
                    ' matches the format ParseDBOutput parses.
                    If Len(output) = 0 Then
                        output = "|"
                    End If
                    ' Entries with an empty name are skipped and contribute nothing to the output.
                    If c.Name <> "" Then
                        output = output & Decrypt(c.Name) & "=" & Decrypt(c.Value) & "|"
                    End If
                Loop

                Return True
            Catch ex As Exception
                Return False
            End Try
        Finally
            If br IsNot Nothing Then
                br.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' A refresh is needed when the local file is missing, the cached data is empty, or the file
    ''' was last written 24 hours ago or more. At 10:00, a file last written at 09:59 the previous
    ''' day needs refreshing.
    ''' </summary>
    Friend Shared Function IsLocalConfigRefreshRequired(ByVal localFilePath As String, ByVal localConfigData As String) As Boolean

        Dim now As Date = Date.Now

        If Not File.Exists(localFilePath) OrElse localConfigData = "" Then
            Return True
        End If

        If Date.Compare(File.GetLastWriteTime(localFilePath), now.AddHours(-24)) <= 0 Then
            Return True
        End If

        Return False

    End Function

End Class
