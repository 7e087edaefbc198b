' Converts the XML file named by the first command-line argument into the output file named by the
' second, writing one field per line as single-byte text. Main first has readconf load twenty
' numbers into cc, and writes nothing if that fails. It then reads the XML into a DataSet and
' writes a header block of "C40;" name lines. After that it writes one block per row of the first
' table: its column values, the "_Text" values of its child rows padded to MaxChild lines by
' PrintRowValues, two keys joined by "$M", and an image name found by matching copyLocation's
' leading digits against cc. Every line goes through writeLineToFile, which reopens the output in
' append mode, maps Hebrew letters to single bytes and ends the line with CR LF.
Imports System.IO

Module Module1
    ''' <summary>
    ''' Numbers loaded by readconf; slot n (1 to 20) holds the value whose match on copyLocation
    ''' gives image n.jpg. Slot 0 and slots 21 and 22 are never set or read.
    ''' </summary>
    Dim cc(22) As Integer

    ''' <summary>
    ''' Largest count of child rows that any parent row has under any one relation, never below 1.
    ''' Main sets it before any record is written, and it drives both the child header count and the
    ''' padding in PrintRowValues.
    ''' </summary>
    Private MaxChild As Integer

    Sub Main()


        Dim inputfn As String
        Dim corp As String
        Dim issueNumber As String
        Dim rc As Integer

        Try
            ''standard params needed to run VB program

            Dim arg_count As Integer
            arg_count = 0

            Dim cmd_list(4) As String
            Dim c As Integer

            c = 1

            ' create comand line dataset vars

            If c = 1 Then 'if run from command line 
                Dim sInput As String
                ' GetCommandLineArgs puts the program path at index 0, so index 1 is the input XML
                ' and index 2 the output file; the array is replaced, so its declared size does
                ' not matter.
                cmd_list = Environment.GetCommandLineArgs()

                'put values into array
                For Each sInput In cmd_list
                    ' Each element is written back onto itself, so the loop only counts the
                    ' arguments, program path included.
                    cmd_list(arg_count) = sInput
                    arg_count = arg_count + 1
                Next

                ' Fewer than three means the input or output path is missing; nothing is written
                ' and any existing output file is left alone.
                If arg_count < 3 Then
                    Application.Exit()
                    Exit Sub
                End If
            Else 'debug in VB
                cmd_list(1) = "c:\bar1012.xml"
                cmd_list(2) = "c:\aa.prn"
            End If

            ''end standard params

            If readconf() = True Then

                ' Reached only when readconf succeeds. writeLineToFile appends, so an old output
                ' file must be removed or the new lines would follow its contents.
                If File.Exists(cmd_list(2)) Then
                    File.Delete(cmd_list(2))
                End If

                inputfn = cmd_list(1)

                Dim ds As New DataSet
                Dim fs As New FileStream(inputfn, FileMode.Open)

                ds.ReadXml(fs, XmlReadMode.Auto)
                fs.Close()

                Dim j As Integer


                'for debugging only
                If c = 2 Then 'run in VB
                    Dim f As New Form1()

                    'sets the datasource to the dataset and datamember to the
                    ' appropriate table.
                    f.DataGrid1.DataSource = ds
                    f.DataGrid1.DataMember = "CopyData"

                    'shows the form
                    f.ShowDialog()
                End If

                ' With no tables, the output holds just one empty line (CR LF).
                If ds.Tables.Count = 0 Then
                    writeLineToFile("", cmd_list(2))
                    Application.Exit()
                    Exit Sub
                End If

                Dim i As Integer
                ' Header for the first table: one line per column, the name cut to 7 characters
                ' with CR and LF removed and "1" appended, e.g. copyLocation gives C40;copyLoc1.
                ' Only the first line carries the Chr(179) prefix.
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    If (i = 0) Then
                        writeLineToFile(Chr(179) & "C40;" & Replace(Replace(Mid(ds.Tables(0).Columns(i).ToString(), 1, 7), vbLf, ""), vbCr, "") & "1", cmd_list(2))
                    Else
                        writeLineToFile("C40;" & Replace(Replace(Mid(ds.Tables(0).Columns(i).ToString(), 1, 7), vbLf, ""), vbCr, "") & "1", cmd_list(2))

                    End If

                Next

                ' Starts at 1 so that each child slot gets at least one line even when no row has
                ' children.
                MaxChild = 1
                If ds.Tables.Count > 1 Then
                    ' Checks every parent row against every relation of CopyData. GetChildRows is
                    ' called on rows of the first table, so this relies on that table being
                    ' CopyData. E.g. rows with 2 and 3 children under one relation give MaxChild
                    ' 3.
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        Dim c_data As DataTable = ds.Tables("CopyData")
                        For Each child As DataRelation In c_data.ChildRelations
                            Dim r_data() As DataRow = ds.Tables(0).Rows(i).GetChildRows(child)

                            If r_data.Length > MaxChild Then
                                MaxChild = r_data.Length
                            End If
                        Next child
                    Next

                    ' For each child table from index 1, writes MaxChild lines for every column
                    ' after the first, all named from the table, not the column: a table bullets
                    ' with 3 columns and MaxChild 2 gives bullets1, bullets2, bullets1, bullets2.
                    For rc = 1 To ds.Tables.Count - 1
                        For i = 1 To ds.Tables(rc).Columns.Count - 1
                            For j = 1 To MaxChild
                                writeLineToFile("C40;" & Replace(Replace(Mid(ds.Tables(rc).TableName, 1, 7), vbLf, ""), vbCr, "") & j, cmd_list(2))
                            Next
                        Next
                    Next
                End If

                ' Fixed header names for the three lines written after each record's child values.
                writeLineToFile("C40;" & "barc", cmd_list(2))
                writeLineToFile("C40;" & "BARCIS", cmd_list(2))
                writeLineToFile("C40;" & "COLPIC", cmd_list(2))



                ' One record per parent row, in the same order as the header: column values, child
                ' values, two keys, image name.
                For ii = 0 To ds.Tables(0).Rows.Count - 1


                    Dim copyLocation As String
                    Dim img As String
                    Dim l_item As String
                    ' All captured values are reset for each row, so a row lacking a column writes
                    ' an empty part rather than the previous row's value.
                    img = ""

                    issueNumber = ""
                    corp = ""
                    l_item = ""

                    For i = 0 To ds.Tables(0).Columns.Count - 1
                        Dim ColName As String
                        If i = 0 Then
                            ' Appending "" turns the cell into text; CR and LF are stripped so a
                            ' value never spans lines.
                            writeLineToFile(Chr(179) & Replace(Replace(ds.Tables(0).Rows(ii)(i) & "", vbLf, ""), vbCr, ""), cmd_list(2))
                        Else
                            writeLineToFile(Replace(Replace(ds.Tables(0).Rows(ii)(i) & "", vbLf, ""), vbCr, ""), cmd_list(2))

                        End If
                        ColName = ds.Tables(0).Columns(i).ToString()
                        ' Names must match exactly, case included; other columns are only written.
                        Select Case ColName

                            Case "itemNo"
                                l_item = ds.Tables(0).Rows(ii)(i) & ""
                            Case "copyNo"
                                corp = ds.Tables(0).Rows(ii)(i) & ""
                            Case "issueNumber"

                                issueNumber = ds.Tables(0).Rows(ii)(i) & ""
                            Case "copyLocation"

                                copyLocation = ds.Tables(0).Rows(ii)(i) & ""
                                Dim numcopy As String

                                ' Takes up to two leading digits: "12A" gives 12 and "7B" gives 7.
                                ' A non-digit or empty start gives 0, which selects no image.
                                If IsNumeric(Mid(copyLocation, 1, 1)) = True Then
                                    If IsNumeric(Mid(copyLocation, 2, 1)) = True Then
                                        numcopy = Mid(copyLocation, 1, 2)
                                    Else
                                        numcopy = Mid(copyLocation, 1, 1)
                                    End If
                                Else
                                    numcopy = "0"
                                End If
                                If CInt(numcopy) > 0 Then
                                    ' Searches the 20 config values and the first matching slot
                                    ' wins, so with cc(5)=12 the value 12 gives 5.jpg. With no
                                    ' match, img stays empty and an empty line is written.
                                    For j = 1 To 20
                                        If cc(j) = CInt(numcopy) Then
                                            img = j & ".jpg"
                                            Exit For
                                        End If
                                    Next
                                End If



                        End Select

                    Next


                    ' Child values are written per relation, and PrintRowValues pads each block to
                    ' MaxChild lines.
                    If ds.Tables.Count > 1 Then
                        Dim c_data As DataTable
                        c_data = ds.Tables("CopyData")
                        For Each child As DataRelation In c_data.ChildRelations
                            Dim d_as() As DataRow
                            d_as = ds.Tables(0).Rows(ii).GetChildRows(child)

                            PrintRowValues(d_as, cmd_list(2))
                        Next
                    End If

                    ' E.g. item 100, issue 3, copy 2 gives 100$M2 and then 100$M3$M2.
                    writeLineToFile(l_item & "$M" & corp, cmd_list(2))
                    writeLineToFile(l_item & "$M" & issueNumber & "$M" & corp, cmd_list(2))
                    writeLineToFile(img, cmd_list(2))
                Next
            End If

        Catch ex As Exception
            ' Any failure ends the run with a message box showing Err.Description, which holds the
            ' caught exception's message; lines already written stay in the output file.
            MsgBox("אירעה התקלה הבאה בזמן ביצוע ההסבה" + vbCr + Err.Description, vbInformation, "selrotia שים-לב")

        End Try


        Application.Exit()
    End Sub

    ''' <summary>
    ''' Writes the "_Text" columns of the child rows, then pads with blank lines up to MaxChild. For
    ''' example, MaxChild 3 and two values written gives one blank line, and no rows gives three.
    ''' </summary>
    Private Sub PrintRowValues(ByVal rows() As DataRow, ByVal filename As String)

        Dim i As Integer
        Dim j As Integer

        i = 0
        'Loop through each row in the dataset.
        Dim row As DataRow
        For Each row In rows
            Dim column As DataColumn
            'Loop through each column in the dataset.
            For Each column In row.Table.Columns
                ' Any column whose name contains _Text is written, and each value adds one to i,
                ' so with several such columns one child row fills several of the MaxChild lines.
                If InStr(column.ColumnName, "_Text") > 0 Then

                    writeLineToFile(Replace(Replace(CStr(row.Item(column)), vbLf, ""), vbCr, ""), filename)
                    i = i + 1
                End If

            Next

        Next row

        'Loop through ButtetRows
        For j = i + 1 To MaxChild
            writeLineToFile("", filename)
        Next

    End Sub

    ''' <summary>
    ''' Appends one line to fn as single-byte text ending in CR LF, opening and closing the file on
    ''' each call.
    ''' </summary>
    Sub writeLineToFile(ByVal outLine As String, ByVal fn As String)

        Dim fsin As FileStream
        Dim swin As BinaryWriter

        Dim index As Integer
        Dim byteToWrite As Byte

        fsin = New FileStream(fn, FileMode.Append)
        swin = New BinaryWriter(fsin)
        For index = 1 To Len(outLine)
            Dim tst As Object
            tst = Mid(outLine, index, 1)
            Select Case (tst)
                ' Each Hebrew letter, final forms included, maps to one byte from 224 to 250 in
                ' alphabetical order.
                Case "א"
                    byteToWrite = 224
                Case "ב"
                    byteToWrite = 225
                Case "ג"
                    byteToWrite = 226
                Case "ד"
                    byteToWrite = 227
                Case "ה"
                    byteToWrite = 228
                Case "ו"
                    byteToWrite = 229
                Case "ז"
                    byteToWrite = 230
                Case "ח"
                    byteToWrite = 231
                Case "ט"
                    byteToWrite = 232
                Case "י"
                    byteToWrite = 233
                Case "ך"
                    byteToWrite = 234
                Case "כ"
                    byteToWrite = 235
                Case "ל"
                    byteToWrite = 236
                Case "ם"
                    byteToWrite = 237
                Case "מ"
                    byteToWrite = 238
                Case "ן"
                    byteToWrite = 239
                Case "נ"
                    byteToWrite = 240
                Case "ס"
                    byteToWrite = 241
                Case "ע"
                    byteToWrite = 242
                Case "ף"
                    byteToWrite = 243
                Case "פ"
                    byteToWrite = 244
                Case "ץ"
                    byteToWrite = 245
                Case "צ"
                    byteToWrite = 246
                Case "ק"
                    byteToWrite = 247
                Case "ר"
                    byteToWrite = 248
                Case "ש"
                    byteToWrite = 249
                Case "ת"
                    byteToWrite = 250
                Case Else
                    ' Other characters take their code from Asc in the system ANSI code page. If
                    ' the line holds any character that code page cannot represent, byte 63 is
                    ' dropped, which also removes literal question marks in that line.
                    byteToWrite = Asc(tst)
                    If Not IsAnsi(outLine) Then
                        If byteToWrite = 63 Then byteToWrite = 0
                    End If
            End Select
            ' Byte 0 is never written, so a NUL character also vanishes; an empty outLine writes
            ' only CR LF.
            If byteToWrite > 0 Then swin.Write(byteToWrite)
        Next
        byteToWrite = 13
        swin.Write(byteToWrite)
        byteToWrite = 10
        swin.Write(byteToWrite)

        swin.Close()
        fsin.Close()


    End Sub
''' <summary>
''' True when every character survives a round trip through Asc and Chr in the system ANSI code
''' page; an empty string gives True.
''' </summary>
Function IsAnsi(ByVal s As String) As Boolean

        For Each c As Char In s
            If Chr(Asc(c)) <> c Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Skips five lines of the fixed config file, then reads twenty lines of the form label:number,
    ''' storing each number in order in cc(1) to cc(20). An empty or missing line, or one without a
    ''' colon, returns False and Main writes nothing.
    ''' </summary>
    Function readconf() As Boolean
        Dim ii As Integer
        For ii = 1 To 20
            ' Cleared first so that a non-numeric entry reads as 0.
            cc(ii) = 0
        Next

        Dim sr As StreamReader = New StreamReader("c:\yaafcon3.txt", System.Text.Encoding.ASCII)
        Dim num As String

        For ii = 1 To 5

           num = sr.ReadLine() 'skip first lines
        Next

        For ii = 1 To 20
            num = sr.ReadLine()
            ' At end of file ReadLine returns Nothing, which VB's = treats as equal to "", so a
            ' short file also fails here.
            If num = "" Then
                sr.Close()
                Return False
            End If
            Dim find As Integer
            find = InStr(num, ":")
            If find > 0 Then
                Dim aa As String
                ' Takes up to 100 characters after the first colon, e.g. "room:12" stores 12; text
                ' that is not numeric leaves the slot at 0.
                aa = Mid(num, find + 1, 100)
                If IsNumeric(aa) Then
                    cc(ii) = CInt(aa)
                End If
            Else
                sr.Close()
                Return False

            End If


        Next

        sr.Close()
        Return True
    End Function
End Module
