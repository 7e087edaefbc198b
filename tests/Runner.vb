''' <summary>
''' Starts a built converter the way the README does: mono with MONO_IOMAP=all, in a new working
''' folder that holds c:/yaafcon3.txt and the input file.
''' </summary>
Module Runner
    ''' <summary>Byte 179 starts the header and each record.</summary>
    Public ReadOnly Mark As String = ChrW(179)

    ''' <summary>Five heading lines, then slot k holding location code k + 10.</summary>
    Public ReadOnly SlotConfig As String = "1" & vbLf & "2" & vbLf & "3" & vbLf & "4" & vbLf & "5" & vbLf &
        String.Join(vbLf, Enumerable.Range(1, 20).Select(Function(k) "slot" & k & ":" & (k + 10))) & vbLf

    ''' <summary>Path of a program built in the same configuration as this test assembly.</summary>
    Function ExePath(name As String) As String
        ' This assembly lies in tests/bin/<configuration>/net10.0/.
        Dim here As New DirectoryInfo(AppContext.BaseDirectory.TrimEnd("/"c))
        Dim root = here.Parent.Parent.Parent.Parent.FullName
        Return Path.Combine(root, "src", name, "bin", here.Parent.Name, "net48", name & ".exe")
    End Function

    ''' <summary>
    ''' Runs the program on the given input (no "in" file when it is Nothing) with "in" and "out" as
    ''' arguments (or "in" alone) and returns the output file's bytes, or Nothing when it wrote no
    ''' file. It must end with an error exactly when fails is set. The folder must hold nothing else
    ''' afterwards.
    ''' </summary>
    Function Run(name As String, config As String, input As Byte(), Optional withOutput As Boolean = True, Optional fails As Boolean = False) As Byte()
        Dim work = Directory.CreateTempSubdirectory("conv").FullName
        Try
            Directory.CreateDirectory(Path.Combine(work, "c:"))
            File.WriteAllText(Path.Combine(work, "c:", "yaafcon3.txt"), config)
            If input IsNot Nothing Then File.WriteAllBytes(Path.Combine(work, "in"), input)
            Dim start As New ProcessStartInfo("mono") With {.WorkingDirectory = work, .RedirectStandardError = True}
            start.Environment("MONO_IOMAP") = "all"
            start.ArgumentList.Add(ExePath(name))
            start.ArgumentList.Add("in")
            If withOutput Then start.ArgumentList.Add("out")
            Using p = Process.Start(start)
                Dim errors = p.StandardError.ReadToEndAsync()
                ' A message box would wait for a click, so a run that hangs fails.
                If Not p.WaitForExit(60000) Then
                    p.Kill(True)
                    Throw New TimeoutException(name & " did not end")
                End If
                Assert.True((p.ExitCode <> 0) = fails, name & " ended with " & p.ExitCode & ": " & errors.Result)
            End Using
            Dim written = Directory.GetFileSystemEntries(work).Select(AddressOf Path.GetFileName).Except({"c:", "in", "out"})
            Assert.Empty(written)
            Dim outPath = Path.Combine(work, "out")
            Return If(File.Exists(outPath), File.ReadAllBytes(outPath), Nothing)
        Finally
            Directory.Delete(work, True)
        End Try
    End Function

    ''' <summary>UTF-16 input, the form that SUBH3, SUBR3 and SURH3 read.</summary>
    Function Utf16(ParamArray lines As String()) As Byte()
        Return Encoding.Unicode.GetBytes(String.Join(vbCrLf, lines) & vbCrLf)
    End Function

    ''' <summary>
    ''' The label file's bytes for these lines: Hebrew alef to tav as 224 to 250, Russian А to я as
    ''' 192 to 255, every other character as its own code below 256, each line ending in CR LF.
    ''' </summary>
    Function Label(ParamArray lines As String()) As Byte()
        Dim bytes As New List(Of Byte)
        For Each line In lines
            For Each c In line
                Select Case AscW(c)
                    Case &H5D0 To &H5EA : bytes.Add(CByte(AscW(c) - &H5D0 + 224))
                    Case &H410 To &H44F : bytes.Add(CByte(AscW(c) - &H410 + 192))
                    Case Else : bytes.Add(CByte(AscW(c)))
                End Select
            Next
            bytes.Add(13)
            bytes.Add(10)
        Next
        Return bytes.ToArray()
    End Function

    ''' <summary>Compares the output with the label file of these lines, one character a byte.</summary>
    Sub AssertLabel(actual As Byte(), ParamArray expected As String())
        Assert.Equal(Encoding.Latin1.GetString(Label(expected)), Encoding.Latin1.GetString(actual))
    End Sub
End Module
