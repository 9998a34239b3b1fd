''' <summary>
''' Checks GetMinDbl and GetMaxDbl, including the ±1e30 they return with no arguments, and the line
''' format WriteTextLine appends to a fixed file.
''' </summary>
Public Class SharedFunctionsTests
    <Fact>
    Public Sub MinAndMax()
        Assert.Equal(-2.0, GetMinDbl(3, -2, 7))
        Assert.Equal(7.0, GetMaxDbl(3, -2, 7))
        Assert.Equal(1.0E+30, GetMinDbl())
        Assert.Equal(-1.0E+30, GetMaxDbl())
    End Sub

    <Fact>
    Public Sub WriteTextLine_AppendsLines()
        Const Path As String = "C:\ABC.txt"
        ' The file is deleted first because WriteTextLine appends, so lines left from an earlier
        ' run would spoil the two expected lines.
        IO.File.Delete(Path)
        Try
            WriteTextLine("a", 1, 2.5)
            WriteTextLine()
            Assert.Equal({"a,  1,  2.5", ""}, IO.File.ReadAllLines(Path))
        Finally
            IO.File.Delete(Path)
        End Try
    End Sub
End Class
