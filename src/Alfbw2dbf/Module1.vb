' Converts a text file whose fields are separated by "~~~" into a single-byte output file. The
' output starts with field declarations, followed by one line per field value. Main takes the
' number of the field to split from a configuration file, deletes the old output and writes 26
' header lines. It then parses each input line, trims fields and writes 26 value lines in the same
' order. Every line goes through writeLineToFile, which reopens the output in append mode and
' converts each character to one byte, and cut_blanks trims the field that is split into words.
Option Strict Off
Option Explicit On


Module Module1

    Public Sub Main()
        ' Any runtime error jumps to Err_AFB2DBF, which shows Err.Description and exits. Causes
        ' include a missing file, more fields than the arrays hold, or a character that does not
        ' fit a byte.
        On Error GoTo Err_AFB2DBF
        Dim param As String
        Dim k As Integer : k = 0
        Dim in_file As System.IO.StreamReader
        Dim conf_file As System.IO.StreamReader
        Dim incommandline() As String
        Dim infields() As String
        Dim nextvalue As Object
        Dim outfields() As String
        Dim inline As Object
        Dim nth_field As Integer
        incommandline = System.Environment.GetCommandLineArgs()
        ' Each argument is copied onto its own slot, so the only effect is that k ends as the
        ' argument count. Slot 0 is the program path, 1 the input file and 2 the output file.
        For Each param In incommandline
            incommandline(k) = param
            k = k + 1
        Next param
        If k < 3 Then
            System.Windows.Forms.Application.Exit()
            Exit Sub
        End If
        ' The file is read from the root of the startup drive: a startup path on D: opens
        ' D:\yaafcon3.txt.
        conf_file = New System.IO.StreamReader(Mid(System.Windows.Forms.Application.StartupPath, 1, 1) & ":\yaafcon3.txt")
        k = 0

        Dim sysnum As Integer : sysnum = -1
        Dim confline As Object
        Do
            confline = conf_file.ReadLine
            ' ReadLine returns Nothing at end of file and Len(Nothing) is 0, so end of file and
            ' the first blank line both stop the search and leave the default 15.
            If Len(confline) = 0 Then Exit Do
            If Mid(confline, 1, 13) = "SYSTEM_NUMBER" Then
                ' The number comes from columns 15–19, just after the 13-character key and one
                ' separator: "SYSTEM_NUMBER=7" gives 7.
                sysnum = CInt(Mid(confline, 15, 5))
                Exit Do
            End If
        Loop Until confline Is Nothing
        If sysnum = -1 Then sysnum = 15
        conf_file.Close()
        ' The old output is removed because every write appends.
        If System.IO.File.Exists(incommandline(2)) Then
            System.IO.File.Delete(incommandline(2))
        End If


        in_file = New System.IO.StreamReader(incommandline(1), System.Text.Encoding.UTF8)
        infields = New String(40) {}

        ' Each of the 26 header lines is a width letter and size, then a name. Only the first
        ' carries the &HB3 byte, and each record later writes 26 values in this order.
        writeLineToFile(Chr(&HB3) & "C30;BARCODE", incommandline(2))
        writeLineToFile("C5;SUB_LIBRARY", incommandline(2))
        writeLineToFile("C40;COLLECTION", incommandline(2))
        writeLineToFile("C5;COPY_ID", incommandline(2))
        writeLineToFile("C40;SysNUM1", incommandline(2))
        writeLineToFile("C40;DESCRIPTION", incommandline(2))
        writeLineToFile("C9;System_M", incommandline(2))
        writeLineToFile("C20;Year", incommandline(2))
        writeLineToFile("C40;EDITION", incommandline(2))
        writeLineToFile("C40;AUTHOR", incommandline(2))
        writeLineToFile("C40;TITLE", incommandline(2))
        writeLineToFile("C3;LANGUAGE", incommandline(2))
        writeLineToFile("C30;PAGES", incommandline(2))
        writeLineToFile("C40;SysNUM2", incommandline(2))
        writeLineToFile("C30;SysNUM3", incommandline(2))
        writeLineToFile("C30;SysNUM4", incommandline(2))
        writeLineToFile("C30;ENUM-A", incommandline(2))
        writeLineToFile("C30;ENUM-B", incommandline(2))
        writeLineToFile("C30;SysNUM5", incommandline(2))
        writeLineToFile("C20;INVENTORY", incommandline(2))
        writeLineToFile("C40;NOTE", incommandline(2))
        writeLineToFile("C50;LINE1", incommandline(2))
        writeLineToFile("C50;LINE2", incommandline(2))
        writeLineToFile("C50;LINE3", incommandline(2))
        writeLineToFile("C50;LINE4", incommandline(2))
        writeLineToFile("C10;BR_CONTROL", incommandline(2))
        Do
            inline = in_file.ReadLine
            If Len(inline) = 0 Then Exit Do
            nth_field = 1
            ' Fields 1–39 are cleared so a shorter line does not keep the previous line's values.
            Do While nth_field <= 39
                infields(nth_field) = ""
                nth_field = nth_field + 1
            Loop
            nth_field = 1
            nextvalue = ""
            k = 1
            ' Text is stored only when "~~~" follows it, and the loop stops before the last
            ' character: "A~~~BC~~~" stores "A" and "BC".
            Do While k < Len(inline)
                If Mid(inline, k, 3) = "~~~" Then
                    infields(nth_field) = CStr(nextvalue)
                    nth_field = nth_field + 1
                    nextvalue = ""
                    k = k + 3
                Else
                    nextvalue = nextvalue & Mid(inline, k, 1)
                    k = k + 1
                End If
            Loop
            ' Fields 5, 11 and 21 are cut to 40 characters, matching the C40 widths of SysNUM1,
            ' TITLE and NOTE.
            infields(5) = Mid(infields(5), 1, 40)
            infields(11) = Mid(infields(11), 1, 40)
            infields(11) = Replace(infields(11), ":", "")
            infields(21) = Mid(infields(21), 1, 40)
            ' Fields 1–21 go in order under BARCODE through NOTE, and the first carries the same
            ' marker byte as the first header line.
            writeLineToFile(Chr(&HB3) & infields(1), incommandline(2))
            k = 2
            Do While k <= 21
                writeLineToFile(infields(k), incommandline(2))
                k = k + 1
            Loop

            outfields = New String(15) {}
            nth_field = 1
            nextvalue = ""
            k = 1
            ' Trailing spaces are cut first so they create no empty words, but doubled inner
            ' spaces still do. More than 15 words overflow outfields.
            infields(sysnum) = cut_blanks(infields(sysnum))
            Do While k < Len(infields(sysnum))
                If Mid(infields(sysnum), k, 1) = " " Then
                    outfields(nth_field) = CStr(nextvalue)
                    nth_field = nth_field + 1
                    nextvalue = ""
                    k = k + 1
                Else
                    nextvalue = nextvalue & Mid(infields(sysnum), k, 1)
                    k = k + 1
                End If
            Loop
            ' The loop stops before the last character, so it is added here: "AB CD" stores "AB",
            ' stops at k=5, then appends "D" to make "CD".
            nextvalue = nextvalue & Mid(infields(sysnum), k, 1)
            outfields(nth_field) = CStr(nextvalue)
            ' Only the first four words fill LINE1–LINE4. A missing word is Nothing, whose length
            ' is 0, so it becomes an empty line.
            writeLineToFile(outfields(1), incommandline(2))
            writeLineToFile(outfields(2), incommandline(2))
            writeLineToFile(outfields(3), incommandline(2))
            writeLineToFile(outfields(4), incommandline(2))
            ' BR_CONTROL always gets the constant "FALSE".
            writeLineToFile("FALSE", incommandline(2))
        Loop Until inline Is Nothing
        in_file.Close()
        System.Windows.Forms.Application.Exit()
        Exit Sub

Err_AFB2DBF:
        MsgBox("אירעה התקלה הבאה בזמן ביצוע ההסבה" & vbCr & Err.Description, MsgBoxStyle.Information, "זיפל שים-לב")
        System.Windows.Forms.Application.Exit()
    End Sub
    ''' <summary>
    ''' Opens fn in append mode for each line, writes one byte per character, ends the line with
    ''' bytes 13 and 10, and closes both the writer and the stream.
    ''' </summary>
    Public Sub writeLineToFile(ByVal outLine As String, ByVal fn As String)
        Dim buff As Byte
        Dim test As Object
        Dim out_file As New System.IO.FileStream(fn, IO.FileMode.Append)
        Dim writer As New System.IO.BinaryWriter(out_file)
        Dim ind As Integer
        With writer
            For ind = 1 To Len(outLine)
                test = Mid$(outLine, ind, 1)
                'UPGRADE_WARNING: Couldn't resolve default property of object test. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                Select Case test
                    ' The 27 listed letters map in alphabetical order, final forms included, to
                    ' consecutive bytes 224 through 250.
                    Case "א" : buff = 224
                    Case "ב" : buff = 225
                    Case "ג" : buff = 226
                    Case "ד" : buff = 227
                    Case "ה" : buff = 228
                    Case "ו" : buff = 229
                    Case "ז" : buff = 230
                    Case "ח" : buff = 231
                    Case "ט" : buff = 232
                    Case "י" : buff = 233
                    Case "ך" : buff = 234
                    Case "כ" : buff = 235
                    Case "ל" : buff = 236
                    Case "ם" : buff = 237
                    Case "מ" : buff = 238
                    Case "ן" : buff = 239
                    Case "נ" : buff = 240
                    Case "ס" : buff = 241
                    Case "ע" : buff = 242
                    Case "ף" : buff = 243
                    Case "פ" : buff = 244
                    Case "ץ" : buff = 245
                    Case "צ" : buff = 246
                    Case "ק" : buff = 247
                    Case "ר" : buff = 248
                    Case "ש" : buff = 249
                    Case "ת" : buff = 250
                    Case Else
                        ' Other characters are written as their Asc value. A value outside 0–255
                        ' cannot fit in a Byte and raises an error.
                        buff = Asc(test)
                End Select
                .Write(buff)
            Next ind
            buff = 13
            .Write(buff)
            buff = 10
            .Write(buff)
            .Close()
            out_file.Close()
        End With
    End Sub
    ''' <summary>
    ''' Scans backward to the last non-space character. ind ends at 0 for an empty or all-space
    ''' string, giving "", and "AB  " gives "AB".
    ''' </summary>
    Public Function cut_blanks(ByVal s As String) As String
        'gets a string and cuts the last inself blanks.
        Dim ind As Integer
        Dim news As String
        news = s
        For ind = Len(s) To 1 Step -1
            If Mid(s, ind, 1) <> " " Then Exit For
        Next ind
        news = Mid(s, 1, ind)
        cut_blanks = news
    End Function

End Module
