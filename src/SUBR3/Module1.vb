''' <summary>
''' Converts a UTF-16 text file of "KEY:value" lines into a byte-encoded output file with one field
''' per line; records in the input are separated by lines starting with "@@:". Main takes the input
''' path as the first command-line argument and the output path as the second. It loads a code table
''' through readconf, deletes the old output and writes an 18-line header. It then collects
''' recognised keys into the module-level fields until a separator arrives. At each separator it
''' builds the two composite values, has print_rec append the record through writeLineToFile, and
''' clears the fields with init_rec.
''' </summary>
Module Module1

    ''' <summary>
    ''' State of the record being assembled. Main stores the value of each recognised key here,
    ''' print_rec writes them in this order, and init_rec empties them between records, so a key
    ''' missing from a record yields an empty line.
    ''' </summary>
    Private TI As String
    Private AU As String
    Private CA As String
    Private CN1 As String
    Private CN As String
    Private SN As String
    Private CNC As String
    Private CLO As String
    Private CLOPIC As String
    Private CCL As String
    Private CBR As String
    Private CVO As String
    Private TY As String
    Private ISNO As String
    Private ISDS As String

    ''' <summary>
    ''' Composite values that Main builds from SN, ISNO and CNC just before a record is written;
    ''' they are never read from the input.
    ''' </summary>
    Private barc As String
    Private barcis As String

    ''' <summary>
    ''' Command line as returned by GetCommandLineArgs: index 0 is the program, 1 the input file,
    ''' and 2 the output file that every write goes to.
    ''' </summary>
    Private cmds() As String
    ''' <summary>
    ''' Codes loaded by readconf; only indices 1 to 20 are filled and searched, and the index of a
    ''' matching code names the picture file for CLO.
    ''' </summary>
    Private cc(22) As Integer

    ''' <summary>
    ''' Called before the first record and again after each record is written, so no value carries
    ''' over from one record to the next.
    ''' </summary>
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

    ' подпрограммка 3 запись mks
    'подпрограмма форматирует запись и вызывает процедуру печати записи
    'предполагается, что в входном файле записи, разделенные записью "@@:"

    Sub Main()

        'выбор файлов.

        ' *******************************************************************

        Dim c As Integer = 0

        ' GetCommandLineArgs includes the program path, so after the loop c is the argument count
        ' plus one.
        cmds = System.Environment.GetCommandLineArgs()
        For Each arg As String In cmds
            cmds(c) = arg
            c += 1
        Next arg

        ' With fewer than two real arguments there is no input or output path, so the program
        ' quits without touching any file.
        If c < 3 Then
            Application.Exit()
            Exit Sub
        End If

        Dim st, ch As String
        Dim k, i As Integer

        ' The code table must load before any record is parsed, since the CLO handling reads cc;
        ' if readconf returns False, nothing is written.
        If readconf() = True Then

            ' *******************************************************************

            If System.IO.File.Exists(cmds(2)) = True Then
                ' The output is removed first because writeLineToFile only appends; otherwise a
                ' rerun would add to the old file.
                System.IO.File.Delete(cmds(2))
            End If

            ' The input is read as UTF-16, while the output is written as one byte per character.
            Dim fs As New System.IO.StreamReader(cmds(1), System.Text.Encoding.Unicode)

            ' Header of 18 lines, one for each line of a written record. Its order must match
            ' print_rec exactly, with BR_CONTROL standing for the closing "F" line. The Chr(179)
            ' marker also opens each record.
            writeLineToFile(Chr(179) & "C30;TI", cmds(2))
            writeLineToFile("C30;AU", cmds(2))
            writeLineToFile("C15;CA", cmds(2))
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

            Call init_rec()

            Do
                ' ReadLine returns Nothing at end of file, and Mid and InStr then give an empty
                ' string and 0, so that pass does nothing and the loop ends. Fields read after the
                ' last "@@:" line are never written, so the input must end with a separator for
                ' its last record to appear.
                st = fs.ReadLine

                'ИНИЦИАЛИЗИРУЕМ переменные при приходе
                ' новой записи.

                If Mid(st, 1, 3) = "@@:" Then

                    ' Example: SN "123", ISNO "9" and CNC "A1" give barc "123$MA1" and barcis
                    ' "123$M9$MA1"; empty parts still leave the "$M" separators in place.
                    barc = SN & "$M" & CNC
                    barcis = SN & "$M" & ISNO & "$M" & CNC

                    ' Writing must come before clearing; in the other order an empty record would
                    ' be written.
                    Call print_rec()
                    init_rec()
                Else
                    'иначе
                    'выполняем общую процедуру проверок
                    'поиск двоеточия
                    i = InStr(st, ":")
                    ' Lines without a colon are ignored. The key is the text before the first
                    ' colon and is compared case-sensitively; unknown keys are dropped, and a
                    ' repeated key overwrites the earlier value.
                    If i > 0 Then
                        'если найдено
                        'целая строка находится в переменной st
                        'до двоеточия название поля
                        ch = Mid(st, 1, i - 1)
                        ' после двоеточия его значение
                        If ch = "TI" Then
                            ' The value is everything after the first colon, including further
                            ' colons, e.g. "TI:a:b" stores "a:b".
                            TI = Mid(st, i + 1, Len(st))
                        Else
                            If ch = "AU" Then
                                AU = Mid(st, i + 1, Len(st))
                            Else
                                If ch = "CA" Then
                                    CA = Mid(st, i + 1, Len(st))
                                    ' Only CA is passed through dropRTLTR; the other fields keep
                                    ' their characters as read.
                                    CA = dropRTLTR(CA)
                                Else
                                    If ch = "CN1" Then
                                        CN1 = Mid(st, i + 1, Len(st))
                                    Else
                                        If ch = "CN" Then
                                            CN = Mid(st, i + 1, Len(st))
                                        Else
                                            If ch = "SN" Then
                                                SN = Mid(st, i + 1, Len(st))
                                            Else
                                                If ch = "CNC" Then
                                                    CNC = Mid(st, i + 1, Len(st))
                                                Else
                                                    If ch = "CLO" Then
                                                        CLO = Mid(st, i + 1, Len(st))
                                                        Dim ic As Object
                                                        ' The code is taken from the one or two leading
                                                        ' digits of CLO: "12abc" gives 12, "7x" gives 7, and
                                                        ' a non-digit start gives 0, which skips the lookup.
                                                        If IsNumeric(Mid(CLO, 1, 1)) = True Then
                                                            If IsNumeric(Mid(CLO, 2, 1)) Then
                                                                ic = Mid(CLO, 1, 2)
                                                            Else
                                                                ic = Mid(CLO, 1, 1)
                                                            End If
                                                        Else
                                                            ic = "0"
                                                        End If
                                                        If CInt(ic) > 0 Then
                                                            ' Finds the first slot of cc holding the code; e.g.
                                                            ' if cc(3) = 12, CLO "12abc" sets CLOPIC to "3.jpg".
                                                            ' With no match, CLOPIC keeps its current value,
                                                            ' which is empty unless an earlier CLO line in the
                                                            ' same record set it.
                                                            For k = 1 To 20
                                                                If cc(k) = CInt(ic) Then
                                                                    CLOPIC = k & ".jpg"
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                    Else
                                                        If ch = "CCL" Then
                                                            CCL = Mid(st, i + 1, Len(st))
                                                        Else
                                                            If ch = "CBR" Then
                                                                CBR = Mid(st, i + 1, Len(st))
                                                            Else
                                                                If ch = "CVO" Then
                                                                    CVO = Mid(st, i + 1, Len(st))
                                                                Else
                                                                    If ch = "TY" Then
                                                                        TY = Mid(st, i + 1, Len(st))
                                                                    Else
                                                                        If ch = "ISNO" Then
                                                                            ISNO = Mid(st, i + 1, Len(st))
                                                                        Else
                                                                            If ch = "ISDS" Then
                                                                                ISDS = Mid(st, i + 1, Len(st))
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Loop While st IsNot Nothing
            ' - корректно закрываем файлы.
            fs.Close()

        End If

        Application.Exit()

    End Sub


    ''' <summary>
    ''' Appends the current record as 18 lines in header order: the 17 field values, the first
    ''' prefixed with Chr(179), then the constant "F". Each writeLineToFile call reopens the output
    ''' file.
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
    ''' Appends outLine to file fn as bytes followed by CR and LF, creating the file if it does not
    ''' exist; the file is opened and closed on every call.
    ''' </summary>
    Sub writeLineToFile(ByVal outLine As String, ByVal fn As String)
        Dim s
        Dim fs As New System.IO.FileStream(fn, IO.FileMode.Append)

        Dim bw As New System.IO.BinaryWriter(fs)

        Dim b As Byte

        ' An empty outLine skips the loop and writes only the line break, which keeps empty fields
        ' in their positional slot.
        For i As Integer = 1 To Len(outLine)

            s = Mid(outLine, i, 1)
            ' Each character becomes exactly one byte. Hebrew letters map to 224 through 250,
            ' upper-case Cyrillic to 192 through 223 and lower-case Cyrillic to 224 through 255,
            ' so Hebrew and lower-case Cyrillic letters share values.
            Select Case s
                Case "א"
                    b = 224
                Case "ב"
                    b = 225
                Case "ג"
                    b = 226
                Case "ד"
                    b = 227
                Case "ה"
                    b = 228
                Case "ו"
                    b = 229
                Case "ז"
                    b = 230
                Case "ח"
                    b = 231
                Case "ט"
                    b = 232
                Case "י"
                    b = 233
                Case "ך"
                    b = 234
                Case "כ"
                    b = 235
                Case "ל"
                    b = 236
                Case "ם"
                    b = 237
                Case "מ"
                    b = 238
                Case "ן"
                    b = 239
                Case "נ"
                    b = 240
                Case "ס"
                    b = 241
                Case "ע"
                    b = 242
                Case "ף"
                    b = 243
                Case "פ"
                    b = 244
                Case "ץ"
                    b = 245
                Case "צ"
                    b = 246
                Case "ק"
                    b = 247
                Case "ר"
                    b = 248
                Case "ש"
                    b = 249
                Case "ת"
                    b = 250
                Case "А"
                    b = 192
                Case "Б"
                    b = 193
                Case "В"
                    b = 194
                Case "Г"
                    b = 195
                Case "Д"
                    b = 196
                Case "Е"
                    b = 197
                Case "Ж"
                    b = 198
                Case "З"
                    b = 199
                Case "И"
                    b = 200
                Case "Й"
                    b = 201
                Case "К"
                    b = 202
                Case "Л"
                    b = 203
                Case "М"
                    b = 204
                Case "Н"
                    b = 205
                Case "О"
                    b = 206
                Case "П"
                    b = 207
                Case "Р"
                    b = 208
                Case "С"
                    b = 209
                Case "Т"
                    b = 210
                Case "У"
                    b = 211
                Case "Ф"
                    b = 212
                Case "Х"
                    b = 213
                Case "Ц"
                    b = 214
                Case "Ч"
                    b = 215
                Case "Ш"
                    b = 216
                Case "Щ"
                    b = 217
                Case "Ъ"
                    b = 218
                Case "Ы"
                    b = 219
                Case "Ь"
                    b = 220
                Case "Э"
                    b = 221
                Case "Ю"
                    b = 222
                Case "Я"
                    b = 223
                Case "а"
                    b = 224
                Case "б"
                    b = 225

                Case "в"
                    b = 226
                Case "г"
                    b = 227
                Case "д"
                    b = 228
                Case "е"
                    b = 229
                Case "ж"
                    b = 230
                Case "з"
                    b = 231
                Case "и"
                    b = 232
                Case "й"
                    b = 233
                Case "к"
                    b = 234
                Case "л"
                    b = 235
                Case "м"
                    b = 236

                Case "н"
                    b = 237
                Case "о"
                    b = 238
                Case "п"
                    b = 239
                Case "р"
                    b = 240
                Case "с"
                    b = 241
                Case "т"
                    b = 242
                Case "у"
                    b = 243
                Case "ф"
                    b = 244

                Case "х"
                    b = 245
                Case "ц"
                    b = 246
                Case "ч"
                    b = 247
                Case "ш"
                    b = 248

                Case "щ"
                    b = 249
                Case "ъ"
                    b = 250
                Case "ы"
                    b = 251
                Case "ь"
                    b = 252

                Case "э"
                    b = 253
                Case "ю"
                    b = 254
                Case "я"
                    b = 255

                Case Else
                    ' Every other character takes its Asc value, which has to fit in a Byte for
                    ' the assignment to succeed.
                    b = Asc(s)

            End Select

            bw.Write(b)

        Next

        ' Line ends are written as the raw bytes 13 and 10 rather than through a text writer.
        b = 13
        bw.Write(b)

        b = 10
        bw.Write(b)
        ' Closing the BinaryWriter also closes the underlying stream, so the bytes are on disk
        ' before the next call reopens the file.
        bw.Close()
        fs.Close()

    End Sub


    ''' <summary>
    ''' Returns s without trailing spaces by scanning back to the last non-space character: "ab  "
    ''' gives "ab", and an all-space or empty string gives "", since p ends at 0.
    ''' </summary>
    Function cut_blanks(ByVal s As String) As String
        Dim p As Integer
        cut_blanks = s
        For p = Len(s) To 1 Step -1
            If Mid(s, p, 1) <> " " Then
                Exit For
            End If
        Next
        cut_blanks = Mid(s, 1, p)
    End Function

    ''' <summary>
    ''' Loads cc from a fixed-path ASCII file and reports whether all 20 entries were present. After
    ''' five skipped lines, each of the next 20 lines must contain a colon. The text after the first
    ''' colon, up to 100 characters, becomes cc(i) when numeric; e.g. "x:12" sets 12.
    ''' </summary>
    Function readconf() As Boolean
        Dim i As Integer
        ' Cleared first so that a non-numeric entry leaves 0, which never matches the positive
        ' code Main looks up.
        For i = 1 To 20
            cc(i) = 0
        Next

        Dim s As String
        Dim fs As New System.IO.StreamReader("c:\yaafcon3.txt", System.Text.Encoding.ASCII)
        For i = 1 To 5
            s = fs.ReadLine
        Next

        For i = 1 To 20

            s = fs.ReadLine

            ' An empty line fails the whole load, and so does end of file, where ReadLine returns
            ' Nothing, which equals "" in this comparison. Entries already stored stay in cc.
            If s = "" Then
                fs.Close()
                Return False
            End If
            Dim k As Integer
            k = InStr(s, ":")
            If k > 0 Then
                Dim s1 As String
                s1 = Mid(s, k + 1, 100)
                If IsNumeric(s1) = True Then
                    cc(i) = CInt(s1)
                End If
            Else
                ' A line without a colon also fails the load, so the file needs at least 25 lines.
                fs.Close()
                Return False
            End If

        Next
        fs.Close()
        Return True
    End Function


    ''' <summary>
    ''' Returns str with every U+202C and U+202D character removed and the other characters kept in
    ''' order; e.g. "ab" followed by U+202D and "c" gives "abc", and an empty string gives "".
    ''' </summary>
    Public Function dropRTLTR(ByVal str As String) As String
        Dim i As Integer
        dropRTLTR = ""
        For i = 1 To Len(str)
            If AscW(Mid(str, i, 1)) <> &H202C And AscW(Mid(str, i, 1)) <> &H202D Then
                dropRTLTR = dropRTLTR & Mid(str, i, 1)
            End If

        Next

    End Function


End Module
