''' <summary>The rules the jobs rest on: peak and plateau detection, the hand and side rule, the pairs.</summary>
Public Class RuleTests
    Inherits FormTest

    <Fact>
    Public Sub PlateausCountOnceBetweenTheOuterValleys()
        ' Width 9 with period 18 gives flat plateaus, which the expected line counts once each.
        Open(Stripes("1234567_R2.bmp", width:=9, period:=18))
        F.ComboBox2.Text = "1"
        Mark(New Point(94, 40), New Point(22, 45))
        F.Button3.PerformClick()
        ' The file name's two parts, 1234567 and R2, lead the line, followed by the marked points
        ' in click order.
        Assert.Equal("1234567,R2,U,3,94,40,22,45,3,2,2,1", F.TextBox1.Lines(0))
    End Sub

    <Fact>
    Public Sub LeftHandMirrorsUAndRAndEachPairGetsItsAddition()
        Open(Stripes("1234567_L2.bmp"))
        F.CRight.Text = "10"
        F.CLeft.Text = "20"
        Mark(New Point(51, 40), New Point(21, 45), New Point(91, 45))
        F.Button3.PerformClick()
        ' The expected 12 and 23 carry the 10 and 20 additions on the R and U pairs.
        Assert.Equal({"1234567,L2,R,12,51,40,21,45,3,2,2,1", "1234567,L2,U,23,51,40,91,45,3,2,2,1"}, File.ReadAllLines("count_" & Today))
    End Sub

    <Fact>
    Public Sub TwoClickCountNamesTheBatchImage()
        Stripes("1234567_R2.bmp")
        BatchOpen()
        ClickAt(91, 40)
        ClickAt(21, 45)
        ' Two clicks produce one line, framed by line breaks.
        Assert.Equal(vbCrLf & "1234567,R2,U,8,91,40,21,45,3,4" & vbCrLf, F.TextBox1.Text)
    End Sub
End Class
