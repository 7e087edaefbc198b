''' <summary>
''' Checks SXBH3 on UTF-8 XML copy records, each a CopyData element under root. Columns follow the
''' tags found, and CopyDat1 holds each record's 0-based position. Each repeated tag fills a fixed
''' number of columns, two in these tests. barc, BARCIS and COLPIC are built from itemNo,
''' issueNumber, copyNo and copyLocation.
''' </summary>
Public Class SXBH3Tests
    Private Shared Function Xml(ParamArray records As String()) As Byte()
        Return Encoding.UTF8.GetBytes("<root>" & String.Concat(records.Select(Function(r) "<CopyData>" & r & "</CopyData>")) & "</root>")
    End Function

    <Fact>
    Sub ConvertsCopyRecordsWithChildTables()
        ' copyLocation 12A gives 2.jpg and 15C gives 5.jpg, the slots holding 12 and 15.
        Dim output = Run("SXBH3", SlotConfig, Xml(
            "<itemNo>100</itemNo><copyNo>1</copyNo><issueNumber>5</issueNumber><copyLocation>12A</copyLocation><title>ספר ראשון</title><Author>דוד</Author><Author>משה</Author><Keyword>ים</Keyword>",
            "<itemNo>200</itemNo><copyNo>2</copyNo><issueNumber>6</issueNumber><copyLocation>15C</copyLocation><title>שני</title><Author>רות</Author><Keyword>א</Keyword><Keyword>ב</Keyword>"))
        ' Names cut to 7 characters plus "1"; each child table has MaxChild (2) columns.
        AssertLabel(output,
            Mark & "C40;itemNo1", "C40;copyNo1", "C40;issueNu1", "C40;copyLoc1", "C40;title1", "C40;CopyDat1",
            "C40;Author1", "C40;Author2", "C40;Keyword1", "C40;Keyword2", "C40;barc", "C40;BARCIS", "C40;COLPIC",
            Mark & "100", "1", "5", "12A", "ספר ראשון", "0", "דוד", "משה", "ים", "", "100$M1", "100$M5$M1", "2.jpg",
            Mark & "200", "2", "6", "15C", "שני", "1", "רות", "", "א", "ב", "200$M2", "200$M6$M2", "5.jpg")
    End Sub

    <Fact>
    Sub RecordWithoutChildRowsKeepsTheHeaderLength()
        ' Only tags that appear get columns. With no issueNumber, BARCIS keeps an empty middle
        ' part, and with no copyLocation, COLPIC stays empty.
        Dim output = Run("SXBH3", SlotConfig, Xml(
            "<itemNo>1</itemNo><copyNo>2</copyNo><Author>דוד</Author><Author>משה</Author>",
            "<itemNo>3</itemNo><copyNo>4</copyNo>",
            "<itemNo>5</itemNo>"))
        ' The last record lacks copyNo, which is written empty.
        AssertLabel(output,
            Mark & "C40;itemNo1", "C40;copyNo1", "C40;CopyDat1", "C40;Author1", "C40;Author2", "C40;barc", "C40;BARCIS", "C40;COLPIC",
            Mark & "1", "2", "0", "דוד", "משה", "1$M2", "1$M$M2", "",
            Mark & "3", "4", "1", "", "", "3$M4", "3$M$M4", "",
            Mark & "5", "", "2", "", "", "5$M", "5$M$M", "")
    End Sub

    <Fact>
    Sub DropsQuestionMarksOnlyFromLinesOutsideTheAnsiCodePage()
        ' The "?" is dropped from "a?b中c", a line with a character outside the ANSI code page, but
        ' stays in "x?y". barc and BARCIS use the cleaned values.
        Dim output = Run("SXBH3", SlotConfig, Xml("<itemNo>a?b中c</itemNo><copyNo>x?y</copyNo><copyLocation>7</copyLocation>"))
        AssertLabel(output,
            Mark & "C40;itemNo1", "C40;copyNo1", "C40;copyLoc1", "C40;barc", "C40;BARCIS", "C40;COLPIC",
            Mark & "abc", "x?y", "7", "abc$Mxy", "abc$M$Mxy", "")
    End Sub
End Class
