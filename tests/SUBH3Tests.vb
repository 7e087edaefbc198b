''' <summary>
''' Checks SUBH3, which reads UTF-16 "TAG:value" lines and writes one 18-column label line per
''' record closed by "@@:". A record with no closing "@@:" is dropped, and missing tags give empty
''' columns. barc joins SN and CNC with "$M", barcis puts ISNO between them, and BR_CONTROL is F.
''' With SYSTEM_NUMBER=TY, the picture follows TY.
''' </summary>
Public Class SUBH3Tests
    Friend Shared ReadOnly Header As String() = {Mark & "C50;TI", "C50;AU", "C50;CA", "C15;CN1", "C15;CN", "C15;SN", "C15;CNC", "C15;CLO",
        "C30;CLOPIC", "C15;CCl", "C9;CBR", "C15;CVO", "C15;TY", "C30;ISNO", "C30;ISDS", "C30;barc", "C30;barcis", "C10;BR_CONTROL"}

    <Fact>
    Sub ConvertsBookRecords()
        Dim output = Run("SUBH3", SlotConfig, Utf16(
            "TI:ספר טוב", "AU:כהן", "CA:AB12", "CN1:אדום", "CN:cn", "SN:123", "CNC:7", "CLO:12A", "CCL:c", "CBR:b", "CVO:v", "TY:t", "ISNO:45", "ISDS:d", "@@:",
            "TI:שני", "CN1:ירוק", "CLO:13B", "@@:",
            "TI:never written"))
        AssertLabel(output, Header.Concat({
            Mark & "ספר טוב", "כהן", "AB12", "אדום", "cn", "123", "7", "12A", "red.jpg", "c", "b", "v", "t", "45", "d", "123$M7", "123$M45$M7", "F",
            Mark & "שני", "", "", "ירוק", "", "", "", "13B", "3.jpg", "", "", "", "", "", "", "$M", "$M$M", "F"}).ToArray())
    End Sub

    <Fact>
    Sub TakesThePictureFromTyWhenTheConfigSaysSo()
        ' TY 14x gives 4.jpg, the slot holding 14, although CLO is 12.
        Dim output = Run("SUBH3", SlotConfig & "SYSTEM_NUMBER=TY" & vbLf, Utf16("CN1:כחול", "CLO:12", "TY:14x", "@@:"))
        AssertLabel(output, Header.Concat({
            Mark, "", "", "כחול", "", "", "", "12", "4.jpg", "", "", "", "14x", "", "", "$M", "$M$M", "F"}).ToArray())
    End Sub

    <Fact>
    Sub MissingInputEndsWithAnErrorAndNoOutput()
        ' With no input file, the run must end with a nonzero code and write nothing.
        Assert.Null(Run("SUBH3", SlotConfig, Nothing, fails:=True))
    End Sub

    <Fact>
    Sub CleansQuestionMarksOutOfCA()
        ' One leading and one trailing "?" go; one still inside reverses CA without them.
        Dim output = Run("SUBH3", SlotConfig, Utf16("CA:?abc?", "@@:", "CA:?ab中cd?", "@@:"))
        AssertLabel(output, Header.Concat(OnlyCA("abc")).Concat(OnlyCA("dcba")).ToArray())
    End Sub

    ''' <summary>The lines of a record that holds nothing but this CA.</summary>
    Friend Shared Function OnlyCA(ca As String) As String()
        ' Mark with an empty TI, then CA, 12 empty columns and the three built columns make up the
        ' 18 header columns.
        Return {Mark, "", ca}.Concat(Enumerable.Repeat("", 12)).Concat({"$M", "$M$M", "F"}).ToArray()
    End Function
End Class
