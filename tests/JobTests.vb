''' <summary>One short test a job, driving the form through its menus, buttons and picture.</summary>
Public Class JobTests
    Inherits FormTest

    <Fact>
    Public Sub StartShowsMenusButtonsAndIcons()
        ' Cast is needed because MenuItems is a non-generic collection; Assert.Equal then compares
        ' the top-level menu captions in order.
        Assert.Equal({"&File", "Options", "Help"}, F.Menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
        Assert.Equal("Count", F.Button3.Text)
        Assert.NotNull(F.Icon)
        Assert.NotNull(F.StatusBarPanel10.Icon)
        Assert.NotNull(F.StatusBarPanel6.Icon)
        Assert.Equal("Ready", F.StatusBarPanel1.Text)
    End Sub

    <Fact>
    Public Sub OpenNormalizesAndNamesTheImage()
        ' The name fits the pattern manual_btn_Click cuts apart: seven characters, an underscore,
        ' two characters, then ".bmp", 14 characters in all.
        Dim file = Stripes("1234567_R2.bmp")
        Open(file)
        Assert.Equal("Ridge_Count - " & file, F.Text)
        ' Stripes uses 40 for dark, 200 for light and 120 for mid, so these three checks fit a
        ' stretch of 40..200 onto 0..255: 40 gives 0, 200 gives 255, and 120, halfway, gives
        ' 127.5, rounded to 128.
        Assert.Equal(0, Grey(0, 0))
        Assert.Equal(255, Grey(5, 0))
        Assert.Equal(128, Grey(119, 79))
        ' One grey level alone has nothing to stretch: it becomes the darkest.
        Open(Stripes("7654321_L3.bmp", 120, 120, 120))
        Assert.Equal(0, Grey(119, 79))
    End Sub

    <Fact>
    Public Sub OpenCancelledLeavesNothingOpen()
        ' Passing Nothing as reply makes Answer close the dialog instead of accepting it.
        Answer(AddressOf F.MenuItemOpen.PerformClick, Nothing)
        Assert.Null(F.PictureBox1.Image)
        F.MenuItemSave.PerformClick()
        ' Neither Stripes nor Open has run, so Dir starts empty and any file Save wrote would show
        ' up here.
        Assert.Empty(Directory.GetFiles(Dir))
    End Sub

    <Fact>
    Public Sub BatchOpenListsTheFolderAndShowsTheFirst()
        Stripes("1234567_R2.bmp")
        Stripes("7654321_L3.bmp", 100, 150, 125)
        ' other.bmp does not match the seven-underscore-two name form, so the panel count below
        ' expects only two images.
        Stripes("other.bmp")
        BatchOpen()
        Assert.Equal("1", F.StatusBarPanel9.Text)
        Assert.Equal("2", F.StatusBarPanel7.Text)
        Assert.Equal("Ridge_Count - " & Path.GetFileName(Directory.GetFiles(Dir, "???????_??.bmp")(0)), F.Text)
        ' Both matching images have the same stripe layout, so 0 and 255 hold whichever of them is
        ' first.
        Assert.Equal(0, Grey(0, 0))
        Assert.Equal(255, Grey(5, 0))
    End Sub

    <Fact>
    Public Sub BatchPanelsStepThroughTheImages()
        Stripes("1234567_R2.bmp")
        ' A flat image of one grey, which opening turns all to 0.
        Stripes("7654321_L3.bmp", 120, 120, 120)
        BatchOpen()
        Dim names = Directory.GetFiles(Dir, "???????_??.bmp")
        ' Going back from the first image shows a message box, whose text Answer returns.
        Assert.Equal("At first image", ClickPanel(F.StatusBarPanel10))
        F.CLeft.Text = "5"
        ' Null means no message box came; moving on is also expected to reset CLeft from 5 to 0.
        Assert.Null(ClickPanel(F.StatusBarPanel6))
        Assert.Equal("2", F.StatusBarPanel9.Text)
        Assert.Equal("Ridge_Count - " & Path.GetFileName(names(1)), F.Text)
        Assert.Equal("0", F.CLeft.Text)
        Assert.Equal("At last image", ClickPanel(F.StatusBarPanel6))
        ClickPanel(F.StatusBarPanel10)
        Assert.Equal("1", F.StatusBarPanel9.Text)
    End Sub

    <Fact>
    Public Sub SaveWritesNumberedPngs()
        Open(Stripes("1234567_R2.bmp"))
        F.MenuItemSave.PerformClick()
        F.MenuItemSave.PerformClick()
        Using saved As New Bitmap("output001.png")
            ' Two saves give output000.png and output001.png; x = 5 is a light column, so the
            ' saved copy holds the opened, stretched image.
            Assert.Equal(255, saved.GetPixel(5, 0).R)
        End Using
        Assert.True(File.Exists("output000.png"))
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               F.MenuItemExit.PerformClick()
                           End Sub
        t.Start()
        ' The timer ticks inside the message loop that Run starts, so Exit is clicked while the
        ' form is running and Run returns once it closes.
        Application.Run(F)
        Assert.False(F.Visible)
    End Sub

    <Fact>
    Public Sub DefineMarksCoresAndDeltasAsTheBoxesSay()
        Open(Stripes("1234567_R2.bmp"))
        F.ComboBox1.Text = "2" : F.ComboBox2.Text = "1"
        ' Two cores with one delta is refused; two with two is then accepted.
        Assert.Equal("Please select Cores=1 and Delta=1", Answer(AddressOf F.Button2.PerformClick))
        F.ComboBox2.Text = "2"
        F.Button2.PerformClick()
        Dim asked As New List(Of String) From {F.StatusBarPanel1.Text}
        For Each pt In {New Point(91, 20), New Point(91, 60), New Point(21, 20), New Point(21, 60)}
            ClickAt(pt.X, pt.Y)
            asked.Add(F.StatusBarPanel1.Text)
            ' The mark is expected in red 5 pixels to the right of each click.
            Assert.Equal(Color.Red.ToArgb(), CType(F.PictureBox1.Image, Bitmap).GetPixel(pt.X + 5, pt.Y).ToArgb())
        Next
        Assert.Equal({"Define Core 1", "Define Core 2", "Define Delta 1", "Define Delta 2", "Ready"}, asked)
        ' (56, 60) lies halfway between core 2 at (91, 60) and delta 2 at (21, 60).
        Assert.Equal(Color.Red.ToArgb(), CType(F.PictureBox1.Image, Bitmap).GetPixel(56, 60).ToArgb())
    End Sub

    <Fact>
    Public Sub CountLogsTheRidgesBetweenCoreAndDelta()
        Open(Stripes("1234567_R2.bmp"))
        F.ComboBox2.Text = "1"
        F.CLeft.Text = "2"
        Mark(New Point(91, 40), New Point(21, 45))
        F.Button3.PerformClick()
        ' The 8 fits the dark stripes the line from x = 91 to x = 21 touches, 20-22 through 90-92;
        ' the second row, direction R, carries -1 for every coordinate.
        Dim rows = {"1234567,R2,U,8,91,40,21,45,3,2,2,1", "1234567,R2,R,0,-1,-1,-1,-1,3,2,2,1"}
        Assert.Equal(rows, File.ReadAllLines("count_" & Today))
        Assert.Equal(String.Join(vbCrLf, rows) & vbCrLf, F.TextBox1.Text)
        Assert.True(File.Exists("1234567_R2.bmp_r_U.png"))
        Assert.False(File.Exists("1234567_R2.bmp_w_U.png"))
    End Sub

    <Fact>
    Public Sub CountRefusesMarksResetByBatchNavigation()
        Stripes("1234567_R2.bmp")
        Stripes("7654321_L3.bmp")
        BatchOpen()
        F.ComboBox2.Text = "1"
        Mark(New Point(91, 40), New Point(21, 45))
        ClickPanel(F.StatusBarPanel6)
        ' Moving to the next image drops the marks, so Count refuses and writes no CSV.
        Assert.Equal("Cores and Deltas not defined", Answer(AddressOf F.Button3.PerformClick))
        Assert.False(File.Exists("count_" & Today))
    End Sub

    <Fact>
    Public Sub ManualLogsIdAndFinger()
        Open(Stripes("1234567_R2.bmp"))
        ' For a name ending "1234567_R2.bmp", Length - 14 starts at "1234567" and Length - 6
        ' starts at "R2".
        F.manual_btn.PerformClick()
        Assert.Equal({"1234567,R2"}, File.ReadAllLines("manual_" & Today))
        Assert.Equal("MANUAL COUNT - 1234567,R2" & vbCrLf, F.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub ClearRestoresTheImageAndRestartsMarking()
        Open(Stripes("1234567_R2.bmp"))
        Mark(New Point(91, 40))
        Assert.Equal("Define Delta 1", F.StatusBarPanel1.Text)
        F.clear_btn.PerformClick()
        ' x = 96 is a light column; green at 255 means the red core mark has been wiped.
        Assert.Equal(255, CType(F.PictureBox1.Image, Bitmap).GetPixel(96, 40).G)
        ' With no points, Mark only clicks Define, which should start again at core 1.
        Mark()
        Assert.Equal("Define Core 1", F.StatusBarPanel1.Text)
    End Sub

    <Fact>
    Public Sub TwoClicksCountTheRidgesAlongTheLine()
        Open(Stripes("1234567_R2.bmp"))
        ClickAt(91, 40)
        ClickAt(21, 45)
        Assert.Equal(vbCrLf & "1234567,R2,U,8,91,40,21,45,3,4" & vbCrLf, F.TextBox1.Text)
        Assert.True(File.Exists("out3.png"))
        ClickAt(91, 40)
        ClickAt(21, 40)
        Assert.EndsWith(vbCrLf & "1234567,R2,U,8,91,40,21,40,3,4" & vbCrLf, F.TextBox1.Text)
        F.avrAll.PerformClick()
        For Each run In {1, 2}
            ' Each run deletes earlier outputs first, so after avrAll one pair of clicks alone
            ' must write out0.png to out5.png.
            Array.ForEach(Directory.GetFiles(Dir, "out*.png"), AddressOf File.Delete)
            ClickAt(91, 40)
            ClickAt(21, 45)
        Next
        Assert.All(Enumerable.Range(0, 6), Sub(n) Assert.True(File.Exists("out" & n & ".png")))
    End Sub

    <Fact>
    Public Sub OptionsShapeCountsProfileAndFiles()
        Open(Stripes("1234567_R2.bmp"))
        F.ComboBox2.Text = "1"
        F.Avr1.PerformClick()
        F.Avr_Mode_Mean.PerformClick()
        F.MenuItem7.PerformClick()
        F.MenuItem_Rot_Img.PerformClick()
        F.MenuItem_Debug_Img.PerformClick()
        Mark(New Point(91, 40), New Point(21, 45))
        F.Button3.PerformClick()
        Dim lines = F.TextBox1.Lines
        ' The mean of three dark rows is the dark level itself.
        Assert.Equal(255, lines(0).Split({vbTab}, StringSplitOptions.RemoveEmptyEntries).Max(Function(v) CInt(v)))
        ' With these options on, the count drops to 6, the dark stripes lying wholly inside x =
        ' 21..91.
        Assert.Equal("1234567,R2,U,6,91,40,21,45,1,1,2,1", lines(2))
        Assert.True(File.Exists("1234567_R2.bmp_w_U.png"))
        Assert.False(File.Exists("1234567_R2.bmp_r_U.png"))
    End Sub

    <Fact>
    Public Sub HelpFileIsACompiledHelpBesideTheProgram()
        ' CodeBase is a URI; LocalPath turns it into a file path, whose folder is where the
        ' program's assembly lies.
        Dim help = Path.Combine(Path.GetDirectoryName(New Uri(GetType(ridge_count.Form1).Assembly.CodeBase).LocalPath), "help.chm")
        ' ITSF is the signature that opens a compiled HTML Help file.
        Assert.Equal("ITSF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(help), 0, 4))
    End Sub

    <Fact>
    Public Sub MouseMoveShowsTheCursorPosition()
        ' OnMouseMove is protected, so reflection calls it directly with a cursor position of (12,
        ' 34).
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(F.PictureBox1, {New MouseEventArgs(MouseButtons.None, 0, 12, 34, 0)})
        Assert.Equal("12", F.StatusBarPanel2.Text)
        Assert.Equal("34", F.StatusBarPanel3.Text)
    End Sub
End Class
