Imports BelneRex

' The panel library the Run reads first (HF.ReadCalculationParameters, LoadCalculationLibraryAsync's step).
Public Class CalculationLibraryTests
    <Fact>
    Public Sub PanelsAreSortedIntoTheirGroupsByType()
        ' Each panel: a blank section line, then its name, shape and type.
        Dim text = String.Join(vbLf, {"", "ZB", "K", "Body", "", "AB", "NoDiaK", "Body", "", "A1", "X", "CrossArm",
                                      "", "E1", "X", "Extension", "", "H1", "X", "Beam", "", "I1", "X", "InclinedPeak"})
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, text)
        Try
            Dim result = HF.ReadCalculationParameters(path)
            Assert.Equal({"AB", "ZB"}, result.Body.ToArray())
            Assert.Equal({"AB"}, result.NonDia.ToArray())
            Assert.Equal({"A1"}, result.Arms.ToArray())
            Assert.Equal({"E1"}, result.Ext.ToArray())
            Assert.Equal({"H1"}, result.Beam.ToArray())
            Assert.Equal({"I1"}, result.Inclined.ToArray())
            Assert.Equal(6, result.PanelCount)
        Finally
            AlreTor.PanelLibraryCache.Clear(path)
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub AMissingLibraryIsAnError()
        Assert.Throws(Of IO.FileNotFoundException)(Sub() HF.ReadCalculationParameters(IO.Path.Combine(IO.Path.GetTempPath(), "no-such-library.txt")))
    End Sub
End Class
