''' <summary>
''' Answers parameter reads for simulated devices from per-device text files instead of a live
''' drive. ReadSimul takes the device's folder from SimulDeviceList and asks FindObjectInFile to
''' search USER_PAR.TXT, then TEMPLATE.TXT, then DRIVEPAR.TXT, stopping at the first file that
''' yields a value. FindObjectInFile scans one file for an "index,subindex=value" line whose numbers
''' match, and turns the value into bytes in Donnees, least significant byte first for numbers.
''' </summary>
Friend Module DeviceSimulation

    Public Sub ReadSimul(ByVal IndexDeviceSimule As Short, ByVal Index As String, ByVal SousIndex As String, ByRef Donnees() As Byte)
        Dim FilePath As String
        Dim UseComment As Boolean = False

        If Len(SousIndex) = 1 Then
            SousIndex = "0" & SousIndex
        End If

        'Recherche d'abord le fichier de ses paramètres personnalisés
        FilePath = SimulDeviceList(IndexDeviceSimule).FilesPath & "\USER_PAR.TXT"
        ' A missing file is skipped. A file with no match, or one whose parsing raises an error,
        ' also falls through to the next file, so user values override template values, which
        ' override DRIVEPAR values.
        If My.Computer.FileSystem.FileExists(FilePath) Then
            UseComment = False
            If FindObjectInFile(FilePath, Index, SousIndex, Donnees, UseComment) Then
                Exit Sub
            End If
        End If

        'Recherche ensuite le fichier template.txt pour les paramètre globaux
        FilePath = SimulDeviceList(IndexDeviceSimule).FilesPath & "\TEMPLATE.TXT"
        If My.Computer.FileSystem.FileExists(FilePath) Then
            UseComment = False
            If FindObjectInFile(FilePath, Index, SousIndex, Donnees, UseComment) Then
                Exit Sub
            End If
        End If

        FilePath = SimulDeviceList(IndexDeviceSimule).FilesPath & "\DRIVEPAR.TXT"

        If My.Computer.FileSystem.FileExists(FilePath) Then
            ' In DRIVEPAR.TXT each line is read from the text after its first ';'. The other two
            ' files drop that text instead.
            UseComment = True
            If FindObjectInFile(FilePath, Index, SousIndex, Donnees, UseComment) Then
                Exit Sub
            End If
        End If

        ' This is the fallback when no file matched: the caller gets one zero byte.
        ReDim Donnees(0)
        Donnees(0) = 0
    End Sub

    ''' <summary>
    ''' Returns True and fills Donnees when a line matches Index and SousIndex, compared as hex
    ''' numbers. Returns False when nothing matches or when any exception occurs, including a file
    ''' that cannot be opened.
    ''' </summary>
    Private Function FindObjectInFile(ByVal FilePath As String, ByVal Index As String, ByVal SousIndex As String, ByRef Donnees() As Byte, ByVal UseComment As Boolean) As Boolean
        Dim FlagStream As Boolean
        Dim LineRead As String
        Dim SdoValueStr As String
        Dim IndexValue As String = ""
        Dim SsIndexValue As String = ""
        Dim SdoDataStr As String = ""
        Dim FirstPos As Integer
        Dim FirstQuotePos As Integer
        Dim SecondPos As Integer
        Dim SearchPos As Integer
        Dim PotentialDataValue As String = ""
        Dim k As Integer

        LineRead = ""
        Dim objReader As System.IO.StreamReader = Nothing
        Try
            objReader = My.Computer.FileSystem.OpenTextFileReader(FilePath)
            FlagStream = False
            ' The loop stops right after the matching line, so LineRead and FirstPos still
            ' describe that line when the value is parsed below.
            While Not objReader.EndOfStream And Not FlagStream
                LineRead = objReader.ReadLine()

                'supprimer les commentaires si on ne cherche pas à récupérer l'info.
                If InStr(1, LineRead, ";") Then
                    SearchPos = InStr(1, LineRead, ";")
                    ' Only the first ';' counts: "a;b;c" becomes "b;c" with UseComment and "a"
                    ' without it.
                    If UseComment Then
                        LineRead = Mid$(LineRead, SearchPos + 1)
                    Else
                        LineRead = Mid$(LineRead, 1, SearchPos - 1)
                    End If
                End If

                ' The index is the text before the first ',' and the subindex is the text between
                ' that ',' and the first '='. If '=' comes first, Mid$ gets a negative length and
                ' throws, and the Catch returns False for the whole file.
                If InStr(1, LineRead, ",") <> 0 And InStr(1, LineRead, "=") <> 0 Then
                    'recherche des index et sous-index
                    SearchPos = InStr(1, LineRead, ",")
                    FirstPos = InStr(1, LineRead, "=")
                    PotentialDataValue = Mid$(LineRead, 1, SearchPos - 1)
                    ' A "0x" or "0X" field gives up to 4 hex digits after the prefix. A plain
                    ' decimal field is converted to hex. A field that is neither reads as 0, not
                    ' as the previous line's value.
                    IndexValue = ""
                    SsIndexValue = ""
                    If InStr(1, PotentialDataValue, "0x") <> 0 Then
                        IndexValue = Mid$(PotentialDataValue, InStr(1, PotentialDataValue, "0x") + 2, 4)
                    ElseIf InStr(1, PotentialDataValue, "0X") <> 0 Then
                        IndexValue = Mid$(PotentialDataValue, InStr(1, PotentialDataValue, "0X") + 2, 4)
                    Else
                        If IsNumeric(Replace(PotentialDataValue, " ", "")) Then
                            IndexValue = Hex(Mid$(PotentialDataValue, 1))
                        End If
                    End If

                    PotentialDataValue = Mid$(LineRead, SearchPos + 1, FirstPos - (SearchPos + 1))
                    If InStr(1, PotentialDataValue, "0x") <> 0 Then
                        SsIndexValue = Mid$(PotentialDataValue, InStr(1, PotentialDataValue, "0x") + 2, 4)
                    ElseIf InStr(1, PotentialDataValue, "0X") <> 0 Then
                        SsIndexValue = Mid$(PotentialDataValue, InStr(1, PotentialDataValue, "0X") + 2, 4)
                    Else
                        If IsNumeric(Replace(PotentialDataValue, " ", "")) Then
                            SsIndexValue = Hex(Mid$(PotentialDataValue, 1))
                        End If
                    End If

                    IndexValue = UCase(IndexValue)
                    SsIndexValue = UCase(SsIndexValue)

                    ' Both sides are read as hex numbers, so case and leading zeros don't matter.
                    ' For example, "0x6040,0x00=..." matches Index "6040" with SousIndex "0"
                    ' (padded to "00"), since both sides give 24640 and 0.
                    If Val("&h" + IndexValue) = Val("&h" + Index) And Val("&h" + SsIndexValue) = Val("&h" + SousIndex) Then
                        FlagStream = True
                    End If
                End If
            End While
            objReader.Close()

            If FlagStream Then
                'Trouvé
                PotentialDataValue = Mid$(LineRead, FirstPos + 1)
                ' After spaces are removed, the first two characters are dropped as the prefix, so
                ' the value must begin with 0x. Bytes are taken from the right: "0x1234" gives
                ' {&H34, &H12}, and "0xABC" is padded to "0ABC", giving {&HBC, &H0A}.
                If InStr(1, PotentialDataValue, "0x") Or InStr(1, PotentialDataValue, "0X") Then
                    SdoValueStr = Replace(PotentialDataValue, " ", "")
                    SdoValueStr = Mid$(SdoValueStr, 3)
                    ' C'est un hexa
                    If Len(SdoValueStr) Mod 2 <> 0 Then
                        'on a un nombre impair de digit --> rajout d'un 0 devant pour faire un nombre d'octets entiers.
                        SdoValueStr = "0" & SdoValueStr
                    End If
                    ReDim Donnees((Len(SdoValueStr) \ 2 - 1))

                    For k = 0 To UBound(Donnees)
                        Donnees(k) = CByte("&h" + Mid$(SdoValueStr, Len(SdoValueStr) - (2 * k) - 1, 2))
                    Next
                ElseIf InStr(1, PotentialDataValue, ControlChars.Quote) Then
                    'c'est une string
                    FirstQuotePos = InStr(1, LineRead, ControlChars.Quote)
                    ' The quotes are searched in the whole line, not only after '='. Each
                    ' character becomes one byte from its code, so "AB" gives {65, 66}. A
                    ' character above 255 makes the Byte assignment throw, and the function
                    ' returns False.
                    SecondPos = InStr(FirstQuotePos + 1, LineRead, ControlChars.Quote)
                    SdoDataStr = Mid$(LineRead, FirstQuotePos + 1, SecondPos - (FirstQuotePos + 1))
                    ' An empty quoted string leaves Donnees as the caller passed it, yet the
                    ' function still returns True.
                    If Len(SdoDataStr) > 0 Then

                        ReDim Donnees(Len(SdoDataStr) - 1)
                        For k = 0 To Len(SdoDataStr) - 1
                            Donnees(k) = AscW(Mid(SdoDataStr, k + 1, 1))
                        Next
                    End If
                Else
                    'peut être un décimal
                    SdoDataStr = Replace(PotentialDataValue, " ", "")
                    'Il faut tester si on a un entier
                    If IsNumeric(PotentialDataValue) Then
                        ' IsNumeric tests the text with its spaces kept. A non-numeric value
                        ' becomes 0, which Hex turns into "0" and padding turns into "00", giving
                        ' one zero byte. As in the hex case, "4660" gives Hex "1234" and Donnees =
                        ' {&H34, &H12}.
                        SdoDataStr = PotentialDataValue
                    Else
                        SdoDataStr = 0
                    End If
                    SdoDataStr = Hex(SdoDataStr)
                    If Len(SdoDataStr) Mod 2 <> 0 Then
                        'on a un nombre impair de digit --> rajout d'un 0 devant pour faire un nombre d'octets entiers.
                        SdoDataStr = "0" & SdoDataStr
                    End If
                    ReDim Donnees((Len(SdoDataStr) \ 2 - 1))

                    For k = 0 To UBound(Donnees)
                        Donnees(k) = CByte("&h" + Mid$(SdoDataStr, Len(SdoDataStr) - (2 * k) - 1, 2))
                    Next

                    'C'est un decimal
                End If
                Return True
            Else
                Return False

            End If

        Catch
            ' Every error, from opening the file to converting a byte, ends here, which lets
            ' ReadSimul move on to the next file.
            If objReader IsNot Nothing Then objReader.Close()
            Return False
        End Try

    End Function


End Module
