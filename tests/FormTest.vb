<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a Form1 shown as Main shows it, in a fresh temporary current folder, since the
''' program writes its CSV and PNG files there.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ridge" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oldDir As String = Environment.CurrentDirectory
    Protected ReadOnly F As New ridge_count.Form1()

    Protected Sub New()
        Directory.CreateDirectory(Dir)
        Environment.CurrentDirectory = Dir
        F.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        F.Close()
        Environment.CurrentDirectory = oldDir
        Directory.Delete(Dir, True)
    End Sub

    Protected ReadOnly Property Today As String
        Get
            Return Date.Today.Day & "-" & Date.Today.Month & "-" & Date.Today.Year & ".csv"
        End Get
    End Property

    ''' <summary>
    ''' Writes a 120x80 BMP of vertical dark stripes (grey dark, 3 pixels wide, every 10 pixels from
    ''' x = 0) on grey light, with one pixel of grey mid at (119, 79).
    ''' </summary>
    Protected Function Stripes(name As String, Optional dark As Integer = 40, Optional light As Integer = 200,
                               Optional mid As Integer = 120, Optional width As Integer = 3, Optional period As Integer = 10) As String
        Dim file As String = Path.Combine(Dir, name)
        Using b As New Bitmap(120, 80)
            For x As Integer = 0 To 119
                Dim v As Integer = If(x Mod period < width, dark, light)
                For y As Integer = 0 To 79
                    b.SetPixel(x, y, Color.FromArgb(v, v, v))
                Next
            Next
            b.SetPixel(119, 79, Color.FromArgb(mid, mid, mid))
            b.Save(file, ImageFormat.Bmp)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Runs click while a timer answers the modal dialog it opens: a file dialog gets reply as its
    ''' file name, a folder dialog accepts its folder, and reply Nothing cancels. Returns the text
    ''' of a message box, if one came.
    ''' </summary>
    Protected Function Answer(click As Action, Optional reply As String = "") As String
        Dim said As String = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each o As Form In Application.OpenForms
                                   If o Is F OrElse o.AcceptButton Is Nothing Then Continue For
                                   t.Stop()
                                   Dim text = o.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   If text IsNot Nothing Then said = text.GetValue(o)
                                   If reply Is Nothing Then
                                       o.Close()
                                   Else
                                       If reply <> "" Then o.ActiveControl.Text = reply
                                       o.AcceptButton.PerformClick()
                                   End If
                                   Exit For
                               Next
                           End Sub
        t.Start()
        click()
        t.Dispose()
        Return said
    End Function

    Protected Sub Open(file As String)
        ' The dialog starts in an empty folder: Mono's hangs when it closes while drawing the
        ' thumbnails of the images it shows, and refuses any name while it shows a folder that is gone.
        F.OpenFileDialog1.InitialDirectory = Directory.CreateDirectory(Path.Combine(Dir, "start")).FullName
        Answer(AddressOf F.MenuItemOpen.PerformClick, file)
    End Sub

    Protected Sub BatchOpen()
        Answer(AddressOf F.MenuItemBatchOpen.PerformClick)
    End Sub

    ''' <summary>A click on the picture at (x, y), after MouseMove has put the position in the panels.</summary>
    Protected Sub ClickAt(x As Integer, y As Integer)
        F.StatusBarPanel2.Text = x.ToString
        F.StatusBarPanel3.Text = y.ToString
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(F.PictureBox1, {EventArgs.Empty})
    End Sub

    Protected Function ClickPanel(panel As StatusBarPanel) As String
        Return Answer(Sub() GetType(StatusBar).GetMethod("OnPanelClick", BindingFlags.NonPublic Or BindingFlags.Instance) _
                          .Invoke(F.StatusBar1, {New StatusBarPanelClickEventArgs(panel, MouseButtons.Left, 1, 0, 0)}))
    End Function

    ''' <summary>Define, then the clicks that mark each point in turn.</summary>
    Protected Sub Mark(ParamArray points As Point())
        F.Button2.PerformClick()
        For Each pt In points
            ClickAt(pt.X, pt.Y)
        Next
    End Sub

    Protected Function Grey(x As Integer, y As Integer) As Integer
        Return CType(F.PictureBox1.Image, Bitmap).GetPixel(x, y).R
    End Function
End Class
