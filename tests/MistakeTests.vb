''' <summary>Harmless mistakes that the programs check for: they end and write nothing.</summary>
Public Class MistakeTests
    <Fact>
    Sub OnlyTheInputPathWritesNothing()
        ' Each program is given only "in", and Run still expects exit code 0 and no file besides
        ' c:, in and out.
        For Each name In {"SXBH3", "SUBH3", "Alfbw2dbf", "SUBR3", "SURH3"}
            Assert.Null(Run(name, SlotConfig, Utf16("TI:x", "@@:"), withOutput:=False))
        Next
    End Sub

    <Fact>
    Sub ConfigWithFewerThanTwentySlotsWritesNothing()
        ' Cuts the config just before slot20, leaving slots 1 to 19.
        Dim shortConfig = SlotConfig.Substring(0, SlotConfig.LastIndexOf("slot20"))
        Assert.Null(Run("SXBH3", shortConfig, Encoding.UTF8.GetBytes("<root><CopyData><itemNo>1</itemNo></CopyData></root>")))
        For Each name In {"SUBH3", "SUBR3"}
            Assert.Null(Run(name, shortConfig, Utf16("TI:x", "@@:")))
        Next
    End Sub
End Class
