''' <summary>
''' Runs Module1.Main against the stub driver with a chosen U2701A_SIGNAL and checks what it prints.
''' Run must set the variable before Main, because the stub reads it in Initialize; passing Nothing
''' makes Initialize throw.
''' </summary>
Public Class Module1Tests

    Private Shared Function Run(signal As String) As String
        Environment.SetEnvironmentVariable("U2701A_SIGNAL", signal)
        Dim output As New IO.StringWriter()
        Console.SetOut(output)
        Console.SetIn(New IO.StringReader(""))
        Module1.Main()
        Return output.ToString()
    End Function

    <Fact>
    Public Sub PrintsIdentityWaveformAndFrequency()
        ' A 1000 Hz, 2 V peak signal: the frequency must be within 1%, and the sampled points must
        ' stay within ±2 V and peak near 2.
        Dim lines = Run("1000 2").Split(Environment.NewLine)
        Assert.Contains("InstrumentModel  : U2701A", lines)
        Assert.Contains("Serial#          : MY00000B12", lines)
        Dim frequency = CDbl(lines.Single(Function(l) l.StartsWith("Frequency -> ")).Substring(13))
        Assert.InRange(frequency, 990, 1010)
        Dim points = lines.Skip(Array.IndexOf(lines, "Waveform Points:") + 1).Take(50).Select(Function(l) CDbl(l)).ToArray()
        Assert.Equal(50, points.Count())
        Assert.All(points, Sub(v) Assert.InRange(v, -2, 2))
        Assert.Equal(2, points.Max(), 0.01)
        Assert.Contains("Closing initialized driver...", lines)
    End Sub

    <Fact>
    Public Sub DrainsTheErrorQueue()
        Dim output = Run("250 5")
        ' If no line reads "0, No error", IndexOf gives -1 and the range's upper bound becomes -2,
        ' so the test fails.
        Assert.InRange(output.IndexOf("ErrorQuery       : "), 0, output.IndexOf("ErrorQuery       : 0, No error") - 1)
    End Sub

    <Fact>
    Public Sub ReportsFailures()
        Dim output = Run(Nothing)
        Assert.Contains("Exception Error:", output)
        Assert.DoesNotContain("Closing initialized driver...", output)

        ' Here Initialize succeeds before the frequency read throws, so the driver is still
        ' closed.
        output = Run("50 2")
        Assert.Contains("Exception Error:" & Environment.NewLine & "  Frequency could not be measured", output)
        Assert.Contains("Closing initialized driver...", output)
    End Sub

End Class
