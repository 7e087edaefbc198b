''' <summary>
''' Checks SUBR3, which writes the SUBH3 columns with TI, AU and CA narrowed, handles Russian as
''' well as Hebrew text, and drops direction marks from CA.
''' </summary>
Public Class SUBR3Tests
    Private Shared ReadOnly Header As String() = {Mark & "C30;TI", "C30;AU", "C15;CA"}.Concat(SUBH3Tests.Header.Skip(3)).ToArray()

    <Fact>
    Sub ConvertsHebrewAndRussianBookRecords()
        Dim output = Run("SUBR3", SlotConfig, Utf16(
            "TI:Война и мир", "AU:Толстой", "CA:ab", "CN1:cn1", "CN:cn", "SN:1", "CNC:2", "CLO:12", "CCL:c", "CBR:b", "CVO:v", "TY:t", "ISNO:3", "ISDS:d", "@@:",
            "TI:שלום", "AU:כהן", "CLO:x", "@@:"))
        ' CLO 12 gives 2.jpg, the slot holding 12, while CLO x gives no picture.
        AssertLabel(output, Header.Concat({
            Mark & "Война и мир", "Толстой", "ab", "cn1", "cn", "1", "2", "12", "2.jpg", "c", "b", "v", "t", "3", "d", "1$M2", "1$M3$M2", "F",
            Mark & "שלום", "כהן", "", "", "", "", "", "x", "", "", "", "", "", "", "", "$M", "$M$M", "F"}).ToArray())
    End Sub

    <Fact>
    Sub DropsDirectionMarksFromCA()
        ' U+202D and U+202C around "bc" vanish, leaving "abc".
        Dim output = Run("SUBR3", SlotConfig, Utf16("CA:a" & ChrW(&H202D) & "bc" & ChrW(&H202C), "@@:"))
        AssertLabel(output, Header.Concat(SUBH3Tests.OnlyCA("abc")).ToArray())
    End Sub
End Class
