''' <summary>
''' Converts a text file of "KEY:value" records, each closed by a "@@:" line, into an output file of
''' field lines in a fixed order, after loading settings from a configuration file. Main checks the
''' arguments and calls readconf to fill the cc table and CLOFiled. It then writes a header, gathers
''' each record's values into the module-level strings, and hands them to print_rec, after which
''' init_rec clears them. Every output line passes through writeLineToFile, which appends it as
''' single bytes, so readconf must succeed before any record is parsed.
''' </summary>
Module Module1
    ''' <summary>
    ''' These hold the record being parsed. init_rec clears them after each print_rec so no value
    ''' carries into the next record.
    ''' </summary>
    Dim TI, AU, CA, CN1, CN, SN, CNC, CLO, CLOPIC, CCL, CBR, CVO, TY, ISNO, ISDS, barc, barcis As String
    Dim cmds() As String
    ''' <summary>
    ''' readconf fills slots 1 to 20 with the number read from each table line, or 0; slots 0, 21
    ''' and 22 are never set or read.
    ''' </summary>
    Dim cc(22) As Integer
    ''' <summary>
    ''' Chooses whether CLO or TY drives the picture lookup; after readconf it holds only "CLO" or
    ''' "TY".
    ''' </summary>
    Dim CLOFiled As String = "CLO"

    Sub init_rec()
        TI = ""
        AU = ""
        CA = ""
        CN1 = ""
        CN = ""
        SN = ""
        CNC = ""
        CLO = ""
        CLOPIC = ""
        CCL = ""
        CBR = ""
        CVO = ""
        TY = ""
        ISNO = ""
        ISDS = ""
        barc = ""
        barcis = ""
    End Sub
    Sub Main()
        Dim s As String
        Dim i, n, j As Integer
        Dim c As Integer = 0
        Dim Temp As Object

        ' cmds(0) is the program path, cmds(1) the input file and cmds(2) the output file; the
        ' loop leaves c equal to the argument count.
        cmds = System.Environment.GetCommandLineArgs()
        For Each s In cmds
            cmds(c) = s
            c = c + 1
        Next
        ' Without both file names nothing is read or written.
        If c < 3 Then
            Application.Exit()
            Exit Sub
        End If
        ' If readconf returns False all work is skipped, so an existing output file is left as it
        ' was.
        If (readconf()) Then
        ' The output is built only by appends, so an earlier file must be removed first.
        If System.IO.File.Exists(cmds(2)) Then
            System.IO.File.Delete(cmds(2))
        End If
        Dim f As System.IO.StreamReader
        f = New System.IO.StreamReader(cmds(1), System.Text.Encoding.Unicode)
        ' The header block starts with the Chr(179) marker and has one descriptor per output line,
        ' in the order print_rec writes values; BR_CONTROL sits where each record writes "F".
        writeLineToFile(Chr(179) & "C50;TI", cmds(2))
        writeLineToFile("C50;AU", cmds(2))
        writeLineToFile("C50;CA", cmds(2))
        writeLineToFile("C15;CN1", cmds(2))
        writeLineToFile("C15;CN", cmds(2))
        writeLineToFile("C15;SN", cmds(2))
        writeLineToFile("C15;CNC", cmds(2))
        writeLineToFile("C15;CLO", cmds(2))
        writeLineToFile("C30;CLOPIC", cmds(2))
        writeLineToFile("C15;CCl", cmds(2))
        writeLineToFile("C9;CBR", cmds(2))
        writeLineToFile("C15;CVO", cmds(2))
        writeLineToFile("C15;TY", cmds(2))
        writeLineToFile("C30;ISNO", cmds(2))
        writeLineToFile("C30;ISDS", cmds(2))
        writeLineToFile("C30;barc", cmds(2))
        writeLineToFile("C30;barcis", cmds(2))
        writeLineToFile("C10;BR_CONTROL", cmds(2))
        Dim buff As String
        init_rec()
        ' At end of input ReadLine returns Nothing, which matches neither the "@@:" test nor any
        ' key, so the last pass does nothing. Fields read after the final "@@:" line are never
        ' written.
        Do
            buff = f.ReadLine()
            ' A "@@:" line closes a record: the derived barcodes are built from the fields read so
            ' far, CA is cleaned, and the record is written.
            If Mid(buff, 1, 3) = "@@:" Then
                ' Example: SN "12", ISNO "5" and CNC "A" give barc "12$MA" and barcis "12$M5$MA".
                barc = SN & "$M" & CNC
                barcis = SN & "$M" & ISNO & "$M" & CNC
                Dim l_bad As Integer = 0
                Dim l_temp As String = ""
                ' When CA is longer than one character, one leading and one trailing "?" are
                ' dropped. If any "?" remains, CA becomes its other characters in reverse order:
                ' "?ab?c" becomes "ab?c", then "cba". A CA with no inner "?" keeps its order.
                If Len(CA) > 1 Then
                    If Chr(Asc(Mid(CA, 1, 1))) = "?" Then
                        ' Length 100 also limits CA to the 100 characters after the first.
                        CA = Mid(CA, 2, 100)
                    End If
                End If
                If Len(CA) > 1 Then
                    If Chr(Asc(Mid(CA, Len(CA), 1))) = "?" Then
                        CA = Mid(CA, 1, Len(CA) - 1)
                    End If
                End If
                For i = 1 To Len(CA)
                    If Chr(Asc(Mid(CA, i, 1))) = "?" Then
                        l_bad = l_bad + 1
                    Else
                        ' Putting each kept character in front builds the reversed text.
                        l_temp = Mid(CA, i, 1) & l_temp
                    End If
                Next
                If l_bad > 0 Then
                    CA = l_temp
                End If
                print_rec()
                init_rec()
            Else
                ' The value is everything after the first ":"; lines without ":" and keys not
                ' listed are ignored.
                n = InStr(buff, ":")
                If n > 0 Then
                    Select Case Mid(buff, 1, n - 1)
                        Case "TI"
                            TI = Mid(buff, n + 1, Len(buff))
                        Case "AU"
                            AU = Mid(buff, n + 1, Len(buff))
                        Case "CA"
                            CA = Mid(buff, n + 1, Len(buff))
                        Case "CN1"
                            CN1 = Mid(buff, n + 1, Len(buff))
                        Case "CN"
                            CN = Mid(buff, n + 1, Len(buff))
                        Case "SN"
                            SN = Mid(buff, n + 1, Len(buff))
                        Case "CNC"
                            CNC = Mid(buff, n + 1, Len(buff))
                        Case "CLO"
                            CLO = Mid(buff, n + 1, Len(buff))
                            ' The check reads CN1 as it stands at this point, so CN1 must come
                            ' before CLO in a record for its colour values to apply.
                            If CLOFiled = "CLO" Then
                                ' Four CN1 values pick a named picture; any other value falls back
                                ' to the number at the start of CLO.
                                Select Case CN1
                                    Case "אדום"
                                        CLOPIC = "red.jpg"
                                    Case "כתום"
                                        CLOPIC = "orange.jpg"
                                    Case "כחול"
                                        CLOPIC = "blue.jpg"
                                    Case "אפור"
                                        CLOPIC = "gray.jpg"
                                    Case Else
                                        ' At most two leading digits are taken: "12A" gives 12,
                                        ' "7B" gives 7, and "X1" gives 0, which picks nothing.
                                        If IsNumeric(Mid(CLO, 1, 1)) Then
                                            If IsNumeric(Mid(CLO, 2, 1)) Then
                                                Temp = Mid(CLO, 1, 2)
                                            Else
                                                Temp = Mid(CLO, 1, 1)
                                            End If
                                        Else
                                            Temp = "0"
                                        End If
                                        If (CInt(Temp) > 0) Then
                                            ' The first slot whose configured number matches names
                                            ' the picture: with cc(3) = 12, CLO "12A" gives
                                            ' "3.jpg". Without a match CLOPIC keeps its previous
                                            ' value.
                                            For j = 1 To 20
                                                If (cc(j) = CInt(Temp)) Then
                                                    CLOPIC = j & ".jpg"
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                End Select
                            End If
                        Case "CCL"
                            CCL = Mid(buff, n + 1, Len(buff))
                        Case "CBR"
                            CBR = Mid(buff, n + 1, Len(buff))
                        Case "CVO"
                            CVO = Mid(buff, n + 1, Len(buff))
                        Case "TY"
                            TY = Mid(buff, n + 1, Len(buff))
                            ' This is the same leading-number lookup as for CLO, used when the
                            ' configuration selects TY, but without the colour-name step.
                            If CLOFiled = "TY" Then
                                If IsNumeric(Mid(TY, 1, 1)) Then
                                    If IsNumeric(Mid(TY, 2, 1)) Then
                                        Temp = Mid(TY, 1, 2)
                                    Else
                                        Temp = Mid(TY, 1, 1)
                                    End If
                                Else
                                    Temp = "0"
                                End If
                                If (CInt(Temp) > 0) Then
                                    For j = 1 To 20
                                        If (cc(j) = CInt(Temp)) Then
                                            CLOPIC = j & ".jpg"
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Case "ISNO"
                            ISNO = Mid(buff, n + 1, Len(buff))
                        Case "ISDS"
                            ISDS = Mid(buff, n + 1, Len(buff))
                    End Select

                End If
            End If
        Loop While (Not buff Is Nothing)
        f.Close()
        End If
        ' Reached whether or not the configuration loaded.
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Writes a record as 18 lines in header order: TI carries the Chr(179) marker that opens each
    ''' block, and "F" fills the BR_CONTROL position.
    ''' </summary>
    Sub print_rec()
        writeLineToFile(Chr(179) & TI, cmds(2))
        writeLineToFile(AU, cmds(2))
        writeLineToFile(CA, cmds(2))
        writeLineToFile(CN1, cmds(2))
        writeLineToFile(CN, cmds(2))
        writeLineToFile(SN, cmds(2))
        writeLineToFile(CNC, cmds(2))
        writeLineToFile(CLO, cmds(2))
        writeLineToFile(CLOPIC, cmds(2))
        writeLineToFile(CCL, cmds(2))
        writeLineToFile(CBR, cmds(2))
        writeLineToFile(CVO, cmds(2))
        writeLineToFile(TY, cmds(2))
        writeLineToFile(ISNO, cmds(2))
        writeLineToFile(ISDS, cmds(2))
        writeLineToFile(barc, cmds(2))
        writeLineToFile(barcis, cmds(2))
        writeLineToFile("F", cmds(2))

    End Sub

    ''' <summary>
    ''' Opens the file in append mode for every line and closes it afterwards, so lines land in call
    ''' order and the file is created when absent. Each character becomes one byte: the 27 Hebrew
    ''' letters, alef to tav, map in order to 224 through 250. Every line ends with bytes 13 and 10.
    ''' </summary>
    Sub writeLineToFile(ByVal outLine As String, ByVal fn As String)
        Dim fileOutStream As New System.IO.FileStream(fn, IO.FileMode.Append)
        Dim out As New System.IO.BinaryWriter(fileOutStream)
        Dim i As Integer
        Dim B As Byte
        Dim c As Object
        For i = 1 To Len(outLine)
            c = Mid(outLine, i, 1)
            Select Case c
                Case "א"
                    B = 224
                Case "ב"
                    B = 225
                Case "ג"
                    B = 226
                Case "ד"
                    B = 227
                Case "ה"
                    B = 228
                Case "ו"
                    B = 229
                Case "ז"
                    B = 230
                Case "ח"
                    B = 231
                Case "ט"
                    B = 232
                Case "י"
                    B = 233
                Case "ך"
                    B = 234
                Case "כ"
                    B = 235
                Case "ל"
                    B = 236
                Case "ם"
                    B = 237
                Case "מ"
                    B = 238
                Case "ן"
                    B = 239
                Case "נ"
                    B = 240
                Case "ס"
                    B = 241
                Case "ע"
                    B = 242
                Case "ף"
                    B = 243
                Case "פ"
                    B = 244
                Case "ץ"
                    B = 245
                Case "צ"
                    B = 246
                Case "ק"
                    B = 247
                Case "ר"
                    B = 248
                Case "ש"
                    B = 249
                Case "ת"
                    B = 250
                Case Else
                    ' Asc returns the character's code in the system's ANSI code page.
                    B = Asc(c)
            End Select
            out.Write(B)
        Next
        B = 13
        out.Write(B)
        B = 10
        out.Write(B)
        out.Close()
        fileOutStream.Close()

    End Sub

    ''' <summary>
    ''' Scans back from the end to the last non-space character, so "ab  " gives "ab". An empty or
    ''' all-space string leaves i at 0, and the result is "".
    ''' </summary>
    Function cut_blanks(ByVal s As String) As String
        Dim i As Integer
        cut_blanks = s
        For i = Len(s) To 1 Step -1
            If Mid(s, i, 1) <> " " Then
                Exit For
            End If
        Next
        cut_blanks = Mid(s, 1, i)
    End Function

    ''' <summary>
    ''' Reads a fixed path. It returns False, with cc only partly filled, when any of the sixth to
    ''' twenty-fifth lines of the file is empty, missing or has no ":".
    ''' </summary>
    Function readconf() As Boolean
        Dim l_counter As Integer
        ' Clearing first means a non-numeric value leaves 0, which Main never matches because it
        ' only looks up numbers above 0.
        For l_counter = 1 To 20
            cc(l_counter) = 0
        Next
        Dim sr As New System.IO.StreamReader("c:\yaafcon3.txt", System.Text.Encoding.ASCII)
        Dim l_str As String
        ' The first five lines are skipped.
        For l_counter = 1 To 5
            l_str = sr.ReadLine
        Next l_counter
        For l_counter = 1 To 20
            l_str = sr.ReadLine
            ' At end of file ReadLine returns Nothing, which VB string comparison treats as equal
            ' to "", so a short file also fails here.
            If l_str = "" Then
                sr.Close()
                readconf = False
                Exit Function
            End If
            Dim l_ind As Integer
            l_ind = InStr(l_str, ":")
            If l_ind > 0 Then
                ' A non-numeric value after the ":" leaves the slot at 0 without failing the load.
                Dim l_color As String = Mid(l_str, l_ind + 1, 100)
                If IsNumeric(l_color) Then
                    cc(l_counter) = CInt(l_color)
                End If
            Else
                sr.Close()
                readconf = False
                Exit Function
            End If
        Next l_counter


        ' After the table, lines are scanned up to the first empty line or end of file for a
        ' SYSTEM_NUMBER entry.
        Do
            l_str = sr.ReadLine
            If Len(l_str) = 0 Then
                Exit Do
            End If
            If (Mid(l_str, 1, 13) = "SYSTEM_NUMBER") Then
                ' Takes up to five characters after the 13-character key and one separator, so
                ' "SYSTEM_NUMBER=TY" gives "TY". A value such as "TY   " with trailing spaces
                ' matches neither choice and falls back to CLO below.
                CLOFiled = Mid(l_str, 15, 5)
                Exit Do
            End If
        Loop While Not l_str Is Nothing
        If (CLOFiled <> "CLO") And (CLOFiled <> "TY") Then
            CLOFiled = "CLO"
        End If
        sr.Close()
        readconf = True
    End Function


End Module
