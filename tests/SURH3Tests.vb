''' <summary>
''' Checks SURH3 on reader records, whose output adds built columns: the name in both orders, and
''' RADR made of the street followed by the house number.
''' </summary>
Public Class SURH3Tests
    <Fact>
    Sub ConvertsReaderRecordsWithBuiltFields()
        Dim output = Run("SURH3", SlotConfig, Utf16(
            "RFN:דוד", "RLN:לוי", "RGR:g", "RID:9", "REM:x:y", "RPH:1", "RPH2:2", "RFAX:3", "RSTR:הרצל", "RHN:5", "RCT:חיפה", "RCNTRY:IL", "RZP:7", "RWRKAD:w", "@@:",
            "RFN:A", "RLN:B", "@@:"))
        ' With neither RSTR nor RHN, RADR is just the joining space, and absent tags give empty
        ' columns.
        AssertLabel(output,
            Mark & "C30;RFN", "C30;RLN", "C30;RGR", "C15;RID", "C30;barc", "C30;barc1", "C30;REM", "C30;RPH", "C30;RPH2",
            "C30;RFAX", "C30;RSTR", "C30;RHN", "C30;RADR", "C30;RCT", "C30;RCNTRY", "C30;RZP", "C50;RWRKAD", "C10;BR_CONTROL",
            Mark & "דוד", "לוי", "g", "9", "דוד לוי", "לוי דוד", "x:y", "1", "2", "3", "הרצל", "5", "הרצל 5", "חיפה", "IL", "7", "w", "F",
            Mark & "A", "B", "", "", "A B", "B A", "", "", "", "", "", "", " ", "", "", "", "", "F")
    End Sub
End Class
