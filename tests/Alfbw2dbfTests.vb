''' <summary>
''' Checks that Alfbw2dbf turns records of 21 "~~~"-ended fields into label lines. Each line holds
''' the 26-column header, then each record's 21 fields cut to 40 characters, four space-separated
''' parts of one chosen field, and FALSE. The chosen field is 15 unless the config written by
''' WriteConfig names another with SYSTEM_NUMBER.
''' </summary>
Public Class Alfbw2dbfTests
    Private Shared ReadOnly Header As String() = {Mark & "C30;BARCODE", "C5;SUB_LIBRARY", "C40;COLLECTION", "C5;COPY_ID", "C40;SysNUM1",
        "C40;DESCRIPTION", "C9;System_M", "C20;Year", "C40;EDITION", "C40;AUTHOR", "C40;TITLE", "C3;LANGUAGE", "C30;PAGES", "C40;SysNUM2",
        "C30;SysNUM3", "C30;SysNUM4", "C30;ENUM-A", "C30;ENUM-B", "C30;SysNUM5", "C20;INVENTORY", "C40;NOTE", "C50;LINE1", "C50;LINE2",
        "C50;LINE3", "C50;LINE4", "C10;BR_CONTROL"}

    ''' <summary>Writes the config at the root of the drive, as the program reads it under Mono.</summary>
    Private Shared Sub WriteConfig(text As String)
        ' WriteAllText needs the folder to exist before it can create the file.
        Directory.CreateDirectory("/:")
        File.WriteAllText("/:/yaafcon3.txt", text)
    End Sub

    Private Shared Function Record(fields As String()) As String
        ' Every field, the last one included, is followed by the separator, so a record ends in
        ' "~~~" before its line feed.
        Return String.Concat(fields.Select(Function(f) f & "~~~"))
    End Function

    Private Shared Function Fields(ParamArray changes As String()) As String()
        ' Field k holds "f<k>" unless a change "k=value" is given.
        Dim result = Enumerable.Range(1, 21).Select(Function(k) "f" & k).ToArray()
        For Each change In changes
            ' Only the first "=" splits, so a value may itself hold "=".
            Dim parts = change.Split("="c, 2)
            ' Field numbers are 1-based, so "15=..." sets index 14.
            result(CInt(parts(0)) - 1) = parts(1)
        Next
        Return result
    End Function

    <Fact>
    Sub ConvertsRecordsAndSplitsField15ByDefault()
        WriteConfig("heading" & vbLf)
        Dim first = Fields("1=ספר", "10=כהן", "15=QA 76 .73 X")
        Dim second = Fields("1=שני", "15=892.4")
        Dim output = Run("Alfbw2dbf", SlotConfig, Encoding.UTF8.GetBytes(Record(first) & vbLf & Record(second) & vbLf))
        ' The 21 fields plus four parts and FALSE fill the 26 header columns. "892.4" has no
        ' space, so its last three parts stay empty.
        AssertLabel(output, Header.Concat(
            {Mark & first(0)}).Concat(first.Skip(1)).Concat({"QA", "76", ".73", "X", "FALSE",
             Mark & second(0)}).Concat(second.Skip(1)).Concat({"892.4", "", "", "", "FALSE"}).ToArray())
    End Sub

    <Fact>
    Sub CutsFieldsTo40AndSplitsTheConfiguredField()
        WriteConfig("heading" & vbLf & "SYSTEM_NUMBER=5" & vbLf)
        ' This value is 7 + 33 + 4 = 44 characters, four past the cut.
        Dim long5 = "QA  76 " & New String("x"c, 33) & "yyyy"
        Dim output = Run("Alfbw2dbf", SlotConfig, Encoding.UTF8.GetBytes(
            Record(Fields("5=" & long5, "11=A:" & New String("t"c, 50), "21=" & New String("n"c, 45))) & vbLf))
        ' Field 11 loses its colon after the cut, field 5 is split after it.
        Dim expected = Fields("5=" & long5.Substring(0, 40), "11=A" & New String("t"c, 38), "21=" & New String("n"c, 40))
        ' The 44-character field 5 is split only after the cut to 40, so "yyyy" is gone and the
        ' double space yields an empty part.
        AssertLabel(output, Header.Concat({Mark & expected(0)}).Concat(expected.Skip(1)).
            Concat({"QA", "", "76", New String("x"c, 33), "FALSE"}).ToArray())
    End Sub
End Class
