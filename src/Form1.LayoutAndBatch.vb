Option Strict Off
Option Explicit On 
Imports System.Drawing
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItemOpen = New System.Windows.Forms.MenuItem
        Me.MenuItemBatchOpen = New System.Windows.Forms.MenuItem
        Me.MenuItemSave = New System.Windows.Forms.MenuItem
        Me.MenuItemExit = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.Avr0 = New System.Windows.Forms.MenuItem
        Me.Avr1 = New System.Windows.Forms.MenuItem
        Me.Avr2 = New System.Windows.Forms.MenuItem
        Me.Avr3 = New System.Windows.Forms.MenuItem
        Me.Avr4 = New System.Windows.Forms.MenuItem
        Me.Avr5 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.avrAll = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Mean = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Median = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Gau_1 = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Gau_3 = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Gau_4 = New System.Windows.Forms.MenuItem
        Me.Avr_Mode_Gau_2 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.Mask1 = New System.Windows.Forms.MenuItem
        Me.Mask3 = New System.Windows.Forms.MenuItem
        Me.Mask4 = New System.Windows.Forms.MenuItem
        Me.Mask2 = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.Maskall = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.MenuItem_Rot_Img = New System.Windows.Forms.MenuItem
        Me.MenuItem_Debug_Img = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.StatusBar1 = New System.Windows.Forms.StatusBar
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel10 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel9 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel8 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel7 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel6 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel4 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel2 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel5 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel3 = New System.Windows.Forms.StatusBarPanel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ComboBox2 = New System.Windows.Forms.ComboBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.manual_btn = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.CLeft = New System.Windows.Forms.TextBox
        Me.CRight = New System.Windows.Forms.TextBox
        Me.clear_btn = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel10, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel9, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Cross
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(624, 624)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem9})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItemOpen, Me.MenuItemBatchOpen, Me.MenuItemSave, Me.MenuItemExit})
        Me.MenuItem1.Text = "&File"
        '
        'MenuItemOpen
        '
        Me.MenuItemOpen.Index = 0
        Me.MenuItemOpen.Text = "&Open"
        '
        'MenuItemBatchOpen
        '
        Me.MenuItemBatchOpen.Index = 1
        Me.MenuItemBatchOpen.Text = "Batch Open"
        '
        'MenuItemSave
        '
        Me.MenuItemSave.Index = 2
        Me.MenuItemSave.Text = "&Save"
        '
        'MenuItemExit
        '
        Me.MenuItemExit.Index = 3
        Me.MenuItemExit.Text = "E&xit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem3, Me.MenuItem10, Me.MenuItem6, Me.MenuItem7, Me.MenuItem_Rot_Img, Me.MenuItem_Debug_Img})
        Me.MenuItem2.Text = "Options"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 0
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Avr0, Me.Avr1, Me.Avr2, Me.Avr3, Me.Avr4, Me.Avr5, Me.MenuItem4, Me.avrAll})
        Me.MenuItem3.Text = "Average Pixels"
        '
        'Avr0
        '
        Me.Avr0.Index = 0
        Me.Avr0.Text = "0"
        '
        'Avr1
        '
        Me.Avr1.Index = 1
        Me.Avr1.Text = "1"
        '
        'Avr2
        '
        Me.Avr2.Index = 2
        Me.Avr2.Text = "2"
        '
        'Avr3
        '
        Me.Avr3.Checked = True
        Me.Avr3.Index = 3
        Me.Avr3.Text = "3"
        '
        'Avr4
        '
        Me.Avr4.Index = 4
        Me.Avr4.Text = "4"
        '
        'Avr5
        '
        Me.Avr5.Index = 5
        Me.Avr5.Text = "5"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 6
        Me.MenuItem4.Text = "-"
        '
        'avrAll
        '
        Me.avrAll.Index = 7
        Me.avrAll.Text = "all"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 1
        Me.MenuItem10.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Avr_Mode_Mean, Me.Avr_Mode_Median, Me.MenuItem13})
        Me.MenuItem10.Text = "Average Mode"
        '
        'Avr_Mode_Mean
        '
        Me.Avr_Mode_Mean.Index = 0
        Me.Avr_Mode_Mean.Text = "Mean"
        '
        'Avr_Mode_Median
        '
        Me.Avr_Mode_Median.Checked = True
        Me.Avr_Mode_Median.Index = 1
        Me.Avr_Mode_Median.Text = "Median"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 2
        Me.MenuItem13.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Avr_Mode_Gau_1, Me.Avr_Mode_Gau_3, Me.Avr_Mode_Gau_4, Me.Avr_Mode_Gau_2})
        Me.MenuItem13.Text = "Gaussian"
        '
        'Avr_Mode_Gau_1
        '
        Me.Avr_Mode_Gau_1.Index = 0
        Me.Avr_Mode_Gau_1.Text = "1,2,5,7,5,2,1"
        '
        'Avr_Mode_Gau_3
        '
        Me.Avr_Mode_Gau_3.Index = 1
        Me.Avr_Mode_Gau_3.Text = "2,2,5,7,5,2,2"
        '
        'Avr_Mode_Gau_4
        '
        Me.Avr_Mode_Gau_4.Index = 2
        Me.Avr_Mode_Gau_4.Text = "2,3,5,7,5,3,2"
        '
        'Avr_Mode_Gau_2
        '
        Me.Avr_Mode_Gau_2.Checked = True
        Me.Avr_Mode_Gau_2.Index = 3
        Me.Avr_Mode_Gau_2.Text = "2,4,5,7,5,4,2"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 2
        Me.MenuItem6.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Mask1, Me.Mask3, Me.Mask4, Me.Mask2, Me.MenuItem8, Me.Maskall})
        Me.MenuItem6.Text = "Mask"
        '
        'Mask1
        '
        Me.Mask1.Index = 0
        Me.Mask1.Text = "1,2,5,7,5,2,1"
        '
        'Mask3
        '
        Me.Mask3.Index = 1
        Me.Mask3.Text = "2,2,5,7,5,2,2"
        '
        'Mask4
        '
        Me.Mask4.Checked = True
        Me.Mask4.Index = 2
        Me.Mask4.Text = "2,3,5,7,5,3,2"
        '
        'Mask2
        '
        Me.Mask2.Index = 3
        Me.Mask2.Text = "2,4,5,7,5,4,2"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 4
        Me.MenuItem8.Text = "-"
        '
        'Maskall
        '
        Me.Maskall.Index = 5
        Me.Maskall.Text = "all"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 3
        Me.MenuItem7.Text = "Ridge Data"
        '
        'MenuItem_Rot_Img
        '
        Me.MenuItem_Rot_Img.Checked = True
        Me.MenuItem_Rot_Img.Index = 4
        Me.MenuItem_Rot_Img.Text = "Rotated Image"
        '
        'MenuItem_Debug_Img
        '
        Me.MenuItem_Debug_Img.Index = 5
        Me.MenuItem_Debug_Img.Text = "Debug Image"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 2
        Me.MenuItem9.Text = "Help"
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.AcceptsTab = True
        Me.TextBox1.Location = New System.Drawing.Point(640, 104)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(280, 528)
        Me.TextBox1.TabIndex = 2
        Me.TextBox1.Text = ""
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 635)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1, Me.StatusBarPanel10, Me.StatusBarPanel9, Me.StatusBarPanel8, Me.StatusBarPanel7, Me.StatusBarPanel6, Me.StatusBarPanel4, Me.StatusBarPanel2, Me.StatusBarPanel5, Me.StatusBarPanel3})
        Me.StatusBar1.ShowPanels = True
        Me.StatusBar1.Size = New System.Drawing.Size(922, 22)
        Me.StatusBar1.TabIndex = 42
        Me.StatusBar1.Text = "StatusBar1"
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.StatusBarPanel1.Width = 641
        '
        'StatusBarPanel10
        '
        Me.StatusBarPanel10.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.StatusBarPanel10.Icon = CType(resources.GetObject("StatusBarPanel10.Icon"), System.Drawing.Icon)
        Me.StatusBarPanel10.ToolTipText = "Previous Image"
        Me.StatusBarPanel10.Width = 25
        '
        'StatusBarPanel9
        '
        Me.StatusBarPanel9.Alignment = System.Windows.Forms.HorizontalAlignment.Right
        Me.StatusBarPanel9.Width = 40
        '
        'StatusBarPanel8
        '
        Me.StatusBarPanel8.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.StatusBarPanel8.Text = "/"
        Me.StatusBarPanel8.Width = 15
        '
        'StatusBarPanel7
        '
        Me.StatusBarPanel7.Width = 40
        '
        'StatusBarPanel6
        '
        Me.StatusBarPanel6.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.StatusBarPanel6.Icon = CType(resources.GetObject("StatusBarPanel6.Icon"), System.Drawing.Icon)
        Me.StatusBarPanel6.ToolTipText = "Next Image"
        Me.StatusBarPanel6.Width = 25
        '
        'StatusBarPanel4
        '
        Me.StatusBarPanel4.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.StatusBarPanel4.Text = "x:"
        Me.StatusBarPanel4.Width = 20
        '
        'StatusBarPanel2
        '
        Me.StatusBarPanel2.Width = 40
        '
        'StatusBarPanel5
        '
        Me.StatusBarPanel5.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.StatusBarPanel5.Text = "y:"
        Me.StatusBarPanel5.Width = 20
        '
        'StatusBarPanel3
        '
        Me.StatusBarPanel3.Width = 40
        '
        'Panel2
        '
        Me.Panel2.AutoScroll = True
        Me.Panel2.Controls.Add(Me.PictureBox1)
        Me.Panel2.Location = New System.Drawing.Point(8, 8)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(624, 624)
        Me.Panel2.TabIndex = 43
        '
        'ComboBox1
        '
        Me.ComboBox1.Items.AddRange(New Object() {"1", "2"})
        Me.ComboBox1.Location = New System.Drawing.Point(688, 8)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(32, 21)
        Me.ComboBox1.TabIndex = 45
        Me.ComboBox1.Text = "1"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(640, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 24)
        Me.Label1.TabIndex = 46
        Me.Label1.Text = "Cores"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(640, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 24)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Deltas"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ComboBox2
        '
        Me.ComboBox2.Items.AddRange(New Object() {"1", "2"})
        Me.ComboBox2.Location = New System.Drawing.Point(688, 40)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(32, 21)
        Me.ComboBox2.TabIndex = 47
        Me.ComboBox2.Text = "2"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(728, 8)
        Me.Button2.Name = "Button2"
        Me.Button2.TabIndex = 49
        Me.Button2.Text = "Define"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(816, 8)
        Me.Button3.Name = "Button3"
        Me.Button3.TabIndex = 50
        Me.Button3.Text = "Count"
        '
        'manual_btn
        '
        Me.manual_btn.Location = New System.Drawing.Point(816, 40)
        Me.manual_btn.Name = "manual_btn"
        Me.manual_btn.TabIndex = 51
        Me.manual_btn.Text = "Manual"
        '
        'CLeft
        '
        Me.CLeft.Location = New System.Drawing.Point(776, 72)
        Me.CLeft.MaxLength = 3
        Me.CLeft.Name = "CLeft"
        Me.CLeft.Size = New System.Drawing.Size(32, 20)
        Me.CLeft.TabIndex = 58
        Me.CLeft.Text = "0"
        '
        'CRight
        '
        Me.CRight.Location = New System.Drawing.Point(816, 72)
        Me.CRight.MaxLength = 3
        Me.CRight.Name = "CRight"
        Me.CRight.Size = New System.Drawing.Size(32, 20)
        Me.CRight.TabIndex = 59
        Me.CRight.Text = "0"
        Me.CRight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'clear_btn
        '
        Me.clear_btn.Location = New System.Drawing.Point(728, 40)
        Me.clear_btn.Name = "clear_btn"
        Me.clear_btn.TabIndex = 60
        Me.clear_btn.Text = "Clear"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(648, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 24)
        Me.Label3.TabIndex = 62
        Me.Label3.Text = "Manual Ridge Addition"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(922, 657)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.clear_btn)
        Me.Controls.Add(Me.CRight)
        Me.Controls.Add(Me.CLeft)
        Me.Controls.Add(Me.manual_btn)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ComboBox2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.StatusBar1)
        Me.Controls.Add(Me.TextBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "RidgeCounter - "
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel10, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel9, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        StatusBarPanel1.Text = "Ready"
    End Sub

#Region " Batch "
    ''' <summary>
    ''' Lets the user pick a folder, collects the matching bitmap names into file_names and
    ''' normalizes the first one with batch_norm, leaving batch and opened set for the rest of the
    ''' session.
    ''' </summary>
    Private Sub MenuItemBatchOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemBatchOpen.Click
        ' This is cleared before the dialog, so cancelling leaves opened False and batch_norm then
        ' does nothing.
        opened = False
        FolderBrowserDialog1.SelectedPath = CurDir()
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            batch = True
            opened = True

            ' A new collection replaces any list from an earlier batch.
            file_names = New Microsoft.VisualBasic.Collection
            ' The pattern matches 14-character names, which the title in batch_norm relies on when
            ' it takes the last 14 characters.
            For Each foundFile As String In IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "???????_??.bmp")
                file_names.Add(foundFile)
            Next

            ' Panel 7 shows the file total and panel 9 the current position, with panel 8's "/"
            ' between them, so this reads 1/N.
            StatusBarPanel7.Text = file_names.Count.ToString
            StatusBarPanel9.Text = "1"

            ' For an empty folder nothing is loaded, so the previously shown image and norm_img
            ' stay in place while opened remains True.
            If file_names.Count > 0 Then
                ' Collection indexes start at 1, so this is the first file.
                batch_norm(file_names.Item(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads one image, stretches its grey range to fill 0 to 255, and leaves the result in
    ''' norm_img and PictureBox1, the same state MenuItemOpen_Click produces.
    ''' </summary>
    Private Function batch_norm(ByVal img_name As String)
        If opened Then
            Me.Text = "Ridge_Count - " & img_name.Substring(img_name.Length - 14)
            Dim temp_img As New Bitmap(img_name, True)

            Dim i As Integer
            Dim j As Integer
            Dim v As Integer

            Dim color_value As Color
            Dim temp_value As Integer

            Dim minR As Integer
            Dim maxR As Integer
            Dim minD As Integer
            Dim maxD As Integer

            ' minR..maxR is the output range, and minD..maxD are found from the histogram. If
            ' every pixel has one level, say 90, then minD = maxD = 90. Math.Max(0, 1) avoids
            ' dividing by zero, and lut(90) = 0, so the whole image turns black.
            minR = 0
            maxR = 255
            minD = 0
            maxD = 0

            StatusBarPanel1.Text = "Generating Histogram"

            Dim histo(255) As Integer
            ' i walks rows and j walks columns, so GetPixel takes (x, y) as (j, i).
            For i = 0 To temp_img.Height - 1
                For j = 0 To temp_img.Width - 1
                    color_value = temp_img.GetPixel(j, i)
                    ' Only the red channel is counted, so R is taken as the grey level.
                    temp_value = color_value.R
                    histo(temp_value) = histo(temp_value) + 1
                Next
            Next

            For k = 0 To 255
                If histo(k) <> 0 Then
                    minD = k
                    Exit For
                End If
            Next

            ' Walks k from -255 up to 0, so Math.Abs(k) scans bins from 255 downward. This finds
            ' the brightest level that occurs.
            For k = -255 To 0
                If histo(Math.Abs(k)) <> 0 Then
                    maxD = Math.Abs(k)
                    Exit For
                End If
            Next

            StatusBarPanel1.Text = "Calculating LUT"

            Dim lut(255) As Integer
            For i = 0 To 255
                ' Stretches grey levels so minD maps to 0 and maxD maps to 255. For example, with
                ' minD = 40 and maxD = 200, level 120 gives 80 * 255 / 160 = 127.5, which rounds
                ' to 128.
                lut(i) = CType(((i - minD) * ((maxR - minR) / Math.Max(maxD - minD, 1))) + minR, Integer)
                ' Entries outside minD..maxD fall outside 0..255, so they are clamped. No pixel
                ' uses them.
                If lut(i) < 0 Then
                    lut(i) = 0
                ElseIf lut(i) > 255 Then
                    lut(i) = 255
                End If
            Next

            StatusBarPanel1.Text = "Applying LUT to Image"
            ' A Bitmap made from a size alone is 32 bpp ARGB, and Color.FromArgb with three
            ' arguments gives opaque grey pixels.
            Dim effect_img As New Bitmap(temp_img.Width, temp_img.Height)
            Dim a As Integer = 0
            For i = 0 To temp_img.Height - 1
                For j = 0 To temp_img.Width - 1
                    v = temp_img.GetPixel(j, i).R
                    a = lut(v)
                    effect_img.SetPixel(j, i, Color.FromArgb(a, a, a))
                Next
            Next

            ' Clones give the picture box its own copy, so effect_img can be disposed.
            temp_img.Dispose()
            temp_img = effect_img.Clone
            If norm_img IsNot Nothing Then norm_img.Dispose()
            ' The old norm_img is released before it is replaced, so only one normalized bitmap is
            ' held at a time.
            norm_img = effect_img.Clone
            If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
            PictureBox1.Image = norm_img.Clone
            effect_img.Dispose()
            temp_img.Dispose()
            StatusBarPanel1.Text = "Ready"

        End If
    End Function
#End Region

End Class
