' Converts a UTF-16 text file of "KEY:value" lines into a single-byte output file of column
' definitions followed by records, one field per line. Main takes the input and output paths from
' the command line and writes the header block. It then streams the input, filling module-level
' fields until a line starting "@@:" closes a record. At that point print_rec writes the record
' and init_rec clears the fields for the next one. Every output line goes through writeLineToFile,
' which reopens the output in append mode and converts each character to one byte.
Option Explicit On

Module Module1
    ''' <summary>
    ''' Fields of the record being assembled, shared by Main, init_rec and print_rec; they persist
    ''' between input lines until the record is written.
    ''' </summary>
    Dim RFN As String, RLN As String, RGR As String, RID As String
    Dim barc As String, barc1 As String, RREM As String
    Dim RPH As String, RPH2 As String, RFAX As String, RSTR As String, RHN As String
    Dim RADR As String, RCT As String, RCNTRY As String, RZP As String
    Dim RWRKAD As String
    ''' <summary>
    ''' Holds the command-line elements: index 1 is the input path and index 2 the output path,
    ''' which print_rec also reads.
    ''' </summary>
    Dim cmds() As String
    ''' <summary>
    ''' Clears every field so values from one record never carry into the next; a key absent from a
    ''' record then prints as an empty line.
    ''' </summary>
    Sub init_rec()
        RFN = ""
        RLN = ""
        RGR = ""
        RID = ""
        barc = ""
        barc1 = ""
        RREM = ""
        RPH = ""
        RPH2 = ""
        RFAX = ""
        RSTR = ""
        RHN = ""
        RADR = ""
        RCT = ""
        RCNTRY = ""
        RZP = ""
        RWRKAD = ""
    End Sub
    Sub Main()
        Dim i As Integer = 0
        cmds = System.Environment.GetCommandLineArgs()
        ' Counts the elements; the program path is element 0, so "prog in.txt out.txt" gives i =
        ' 3.
        For Each s As String In cmds
            cmds(i) = s
            i = i + 1
        Next
        If i < 3 Then
            Application.Exit()
            Exit Sub
        End If
        ' writeLineToFile only appends, so the old output must be removed or this run would be
        ' added after it.
        If IO.File.Exists(cmds(2)) Then IO.File.Delete(cmds(2))
        Dim sr As New IO.StreamReader(cmds(1), System.Text.Encoding.Unicode)
        ' Header: the Chr(179) line starts the block, then one "C<width>;NAME" line per column, in
        ' the same order print_rec writes values.
        writeLineToFile(Chr(179) & "C30;" & "RFN", cmds(2))
        writeLineToFile("C30;" & "RLN", cmds(2))
        writeLineToFile("C30;" & "RGR", cmds(2))
        writeLineToFile("C15;" & "RID", cmds(2))
        writeLineToFile("C30;" & "barc", cmds(2))
        writeLineToFile("C30;" & "barc1", cmds(2))
        writeLineToFile("C30;" & "REM", cmds(2))
        writeLineToFile("C30;" & "RPH", cmds(2))
        writeLineToFile("C30;" & "RPH2", cmds(2))
        writeLineToFile("C30;" & "RFAX", cmds(2))
        writeLineToFile("C30;" & "RSTR", cmds(2))
        writeLineToFile("C30;" & "RHN", cmds(2))
        writeLineToFile("C30;" & "RADR", cmds(2))
        writeLineToFile("C30;" & "RCT", cmds(2))
        writeLineToFile("C30;" & "RCNTRY", cmds(2))
        writeLineToFile("C30;" & "RZP", cmds(2))
        writeLineToFile("C50;" & "RWRKAD", cmds(2))
        ' No record field feeds this column; print_rec fills it with the literal "F".
        writeLineToFile("C10;" & "BR_CONTROL", cmds(2))
        init_rec()
        Dim s1 As String
        Dim sn As String
        Dim ap As Integer
        Do
            s1 = sr.ReadLine
            ' The "@@:" line ends a record and is checked before the colon split. Example: RFN
            ' "A", RLN "B", RSTR "Main", RHN "5" give barc "A B", barc1 "B A" and RADR "Main 5".
            If Mid(s1, 1, 3) = "@@:" Then
                barc = RFN & " " & RLN
                barc1 = RLN & " " & RFN
                RADR = RSTR & " " & RHN
                print_rec()
                init_rec()
                GoTo more_loop
            End If
            ' The key is the text before the first colon; lines with no colon, unknown keys, and
            ' the computed names barc, barc1 and RADR are ignored.
            ap = InStr(s1, ":")
            If ap <= 0 Then GoTo more_loop
            sn = Mid(s1, 1, ap - 1)
            If sn = "RFN" Then
                ' The value is everything after the first colon, so "RSTR:a:b" stores "a:b"; a
                ' repeated key overwrites the earlier value.
                RFN = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RLN" Then
                RLN = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RGR" Then
                RGR = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RID" Then
                RID = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            ' The input key "REM" fills RREM.
            If sn = "REM" Then
                RREM = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RPH" Then
                RPH = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RPH2" Then
                RPH2 = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RFAX" Then
                RFAX = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RSTR" Then
                RSTR = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RHN" Then
                RHN = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RCT" Then
                RCT = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RCNTRY" Then
                RCNTRY = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RZP" Then
                RZP = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If
            If sn = "RWRKAD" Then
                RWRKAD = Mid(s1, ap + 1, Len(s1))
                GoTo more_loop
            End If

more_loop:
        Loop Until s1 Is Nothing
        sr.Close()
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Writes 18 lines per record, matching the 18 header columns one for one, with the Chr(179)
    ''' prefix marking the record start.
    ''' </summary>
    Sub print_rec()
        writeLineToFile(Chr(179) & RFN, cmds(2))
        writeLineToFile(RLN, cmds(2))
        writeLineToFile(RGR, cmds(2))
        writeLineToFile(RID, cmds(2))
        writeLineToFile(barc, cmds(2))
        writeLineToFile(barc1, cmds(2))
        writeLineToFile(RREM, cmds(2))
        writeLineToFile(RPH, cmds(2))
        writeLineToFile(RPH2, cmds(2))
        writeLineToFile(RFAX, cmds(2))
        writeLineToFile(RSTR, cmds(2))
        writeLineToFile(RHN, cmds(2))
        writeLineToFile(RADR, cmds(2))
        writeLineToFile(RCT, cmds(2))
        writeLineToFile(RCNTRY, cmds(2))
        writeLineToFile(RZP, cmds(2))
        writeLineToFile(RWRKAD, cmds(2))
        writeLineToFile("F", cmds(2))
    End Sub
    ''' <summary>
    ''' Opens, writes and closes the file for each line, so every call adds bytes at the end of
    ''' whatever the file already holds.
    ''' </summary>
    Sub writeLineToFile(ByVal outLine As String, ByVal fn As String)
        Dim fs As New System.IO.FileStream(fn, System.IO.FileMode.Append)
        Dim bw As New System.IO.BinaryWriter(fs)
        Dim i As Integer
        Dim c As Byte
        Dim ch
        For i = 1 To Len(outLine)
            ch = Mid(outLine, i, 1)
            Select Case ch
                ' The Hebrew letters map to bytes 224 to 250 in alphabet order, final forms
                ' included.
                Case "א" : c = 224
                Case "ב" : c = 225
                Case "ג" : c = 226
                Case "ד" : c = 227
                Case "ה" : c = 228
                Case "ו" : c = 229
                Case "ז" : c = 230
                Case "ח" : c = 231
                Case "ט" : c = 232
                Case "י" : c = 233
                Case "ך" : c = 234
                Case "כ" : c = 235
                Case "ל" : c = 236
                Case "ם" : c = 237
                Case "מ" : c = 238
                Case "ן" : c = 239
                Case "נ" : c = 240
                Case "ס" : c = 241
                Case "ע" : c = 242
                Case "ף" : c = 243
                Case "פ" : c = 244
                Case "ץ" : c = 245
                Case "צ" : c = 246
                Case "ק" : c = 247
                Case "ר" : c = 248
                Case "ש" : c = 249
                Case "ת" : c = 250
                Case Else
                    ' Any other character is written as its Asc code, truncated to one byte
                    ' position in the output.
                    c = Asc(ch)
            End Select
            bw.Write(c)
        Next i
        ' Each line ends with bytes 13 and 10.
        c = 13
        bw.Write(c)
        c = 10
        bw.Write(c)
        bw.Close()
        fs.Close()
    End Sub
    ''' <summary>
    ''' Drops trailing spaces only: for "ab  " i stops at 2, giving "ab"; an all-space string gives
    ''' i = 0 and an empty result.
    ''' </summary>
    Function cut_blanks(ByVal s As String) As String
        cut_blanks = s
        Dim i = Len(s)
        Do While i >= 1
            If Mid(s, i, 1) <> " " Then Exit Do
            i = i - 1
        Loop
        cut_blanks = Mid(s, 1, i)
    End Function

End Module
