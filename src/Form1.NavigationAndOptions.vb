' Handles the form's status-bar and menu clicks: it steps through a batch of images and stores
' option choices in form-level fields that other code reads. The current position and total count
' are kept as text in two status panels, and each step loads the next image with batch_norm. Most
' option menus act as radio groups: each handler checks its own item, unchecks its siblings and
' writes a numeric code into one shared field. The small vector class at the end holds three
' Double coordinates.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Batch "
    ''' <summary>
    ''' Status panel 1 acts as "previous" and panel 5 as "next"; other panels are ignored.
    ''' StatusBarPanel9 holds the current position and StatusBarPanel7 the total. Val reads text
    ''' that is not a number as 0. The position is passed straight to file_names.Item, so it runs
    ''' from 1 up to the total. Example: with panel 9 showing "3" and panel 7 showing "5", clicking
    ''' next sets panel 9 to 4 and loads file_names.Item(4).
    ''' </summary>
    Private Sub StatusBar1_PanelClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.StatusBarPanelClickEventArgs) Handles StatusBar1.PanelClick
        Select Case StatusBar1.Panels.IndexOf(e.StatusBarPanel)
            Case 1
                ' Navigation only works in batch mode; otherwise the click does nothing.
                If batch = True Then
                    If CInt(Val(StatusBarPanel9.Text)) = 1 Then
                        MsgBox("At first image")
                    Else
                        ' The Integer is implicitly converted to text when assigned to the panel.
                        StatusBarPanel9.Text = CInt(Val(StatusBarPanel9.Text)) - 1
                        batch_norm(file_names.Item(CInt(Val(StatusBarPanel9.Text))))
                        ' The counters are cleared and the core and delta points are set to
                        ' (-1,-1), so marks from the previous image do not carry over to the newly
                        ' loaded one.
                        CLeft.Text = "0"
                        CRight.Text = "0"
                        cores(0) = New Point(-1, -1)
                        cores(1) = New Point(-1, -1)
                        deltas(0) = New Point(-1, -1)
                        deltas(1) = New Point(-1, -1)
                    End If
                End If
            Case 5
                If batch = True Then
                    ' The upper bound is the count shown in panel 7, so that panel must be filled
                    ' before batch navigation starts.
                    If CInt(Val(StatusBarPanel9.Text)) = CInt(Val(StatusBarPanel7.Text)) Then
                        MsgBox("At last image")
                    Else
                        StatusBarPanel9.Text = CInt(Val(StatusBarPanel9.Text)) + 1
                        batch_norm(file_names.Item(CInt(Val(StatusBarPanel9.Text))))
                        CLeft.Text = "0"
                        CRight.Text = "0"
                        cores(0) = New Point(-1, -1)
                        cores(1) = New Point(-1, -1)
                        deltas(0) = New Point(-1, -1)
                        deltas(1) = New Point(-1, -1)
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "  def  "
    ''' <summary>
    ''' The averaging-mode items form one radio group: avr_mode is 1 for mean, 2 for median and 3
    ''' for any Gaussian item. For the Gaussian items, mask1a (1 to 4) tells which one was chosen.
    ''' </summary>
    Private Sub Avr_Mode_Mean_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Mean.Click
        Avr_Mode_Mean.Checked = True
        Avr_Mode_Median.Checked = False
        Avr_Mode_Gau_1.Checked = False
        Avr_Mode_Gau_2.Checked = False
        Avr_Mode_Gau_3.Checked = False
        Avr_Mode_Gau_4.Checked = False
        avr_mode = 1
    End Sub

    Private Sub Avr_Mode_Median_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Median.Click
        Avr_Mode_Mean.Checked = False
        Avr_Mode_Median.Checked = True
        Avr_Mode_Gau_1.Checked = False
        Avr_Mode_Gau_2.Checked = False
        Avr_Mode_Gau_3.Checked = False
        Avr_Mode_Gau_4.Checked = False
        avr_mode = 2
    End Sub

    Private Sub Avr_Mode_Gau_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Gau_1.Click
        Avr_Mode_Mean.Checked = False
        Avr_Mode_Median.Checked = False
        Avr_Mode_Gau_1.Checked = True
        Avr_Mode_Gau_2.Checked = False
        Avr_Mode_Gau_3.Checked = False
        Avr_Mode_Gau_4.Checked = False
        avr_mode = 3
        mask1a = 1
    End Sub

    ''' <summary>
    ''' The handlers are not in numeric order: Gau_3 sets mask1a to 3 and Gau_2, further down, sets
    ''' it to 2.
    ''' </summary>
    Private Sub Avr_Mode_Gau_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Gau_3.Click
        Avr_Mode_Mean.Checked = False
        Avr_Mode_Median.Checked = False
        Avr_Mode_Gau_1.Checked = False
        Avr_Mode_Gau_2.Checked = False
        Avr_Mode_Gau_3.Checked = True
        Avr_Mode_Gau_4.Checked = False
        avr_mode = 3
        mask1a = 3
    End Sub

    Private Sub Avr_Mode_Gau_4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Gau_4.Click
        Avr_Mode_Mean.Checked = False
        Avr_Mode_Median.Checked = False
        Avr_Mode_Gau_1.Checked = False
        Avr_Mode_Gau_2.Checked = False
        Avr_Mode_Gau_3.Checked = False
        Avr_Mode_Gau_4.Checked = True
        avr_mode = 3
        mask1a = 4
    End Sub

    Private Sub Avr_Mode_Gau_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr_Mode_Gau_2.Click
        Avr_Mode_Mean.Checked = False
        Avr_Mode_Median.Checked = False
        Avr_Mode_Gau_1.Checked = False
        Avr_Mode_Gau_2.Checked = True
        Avr_Mode_Gau_3.Checked = False
        Avr_Mode_Gau_4.Checked = False
        avr_mode = 3
        mask1a = 2
    End Sub


    ''' <summary>
    ''' A plain toggle: the out_rot_img flag always follows the item's new check state.
    ''' </summary>
    Private Sub MenuItem_Rot_Img_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Rot_Img.Click
        If MenuItem_Rot_Img.Checked Then
            MenuItem_Rot_Img.Checked = False
            out_rot_img = False
        Else
            MenuItem_Rot_Img.Checked = True
            out_rot_img = True
        End If
    End Sub

    ''' <summary>
    ''' The same toggle pattern as the rotated-image item, for the debug-image output flag.
    ''' </summary>
    Private Sub MenuItem_Debug_Img_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Debug_Img.Click
        If MenuItem_Debug_Img.Checked Then
            MenuItem_Debug_Img.Checked = False
            out_debug_img = False
        Else
            MenuItem_Debug_Img.Checked = True
            out_debug_img = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The Avr items form a separate radio group from the averaging mode. They set the field no to
    ''' 0 through 5, and avrAll sets it to -1.
    ''' </summary>
    Private Sub Avr0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr0.Click
        Avr0.Checked = True
        Avr1.Checked = False
        Avr2.Checked = False
        Avr3.Checked = False
        Avr4.Checked = False
        Avr5.Checked = False
        avrAll.Checked = False
        no = 0
    End Sub

    Private Sub Avr1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr1.Click
        Avr0.Checked = False
        Avr1.Checked = True
        Avr2.Checked = False
        Avr3.Checked = False
        Avr4.Checked = False
        Avr5.Checked = False
        avrAll.Checked = False
        no = 1
    End Sub

    Private Sub Avr2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr2.Click
        Avr0.Checked = False
        Avr1.Checked = False
        Avr2.Checked = True
        Avr3.Checked = False
        Avr4.Checked = False
        Avr5.Checked = False
        avrAll.Checked = False
        no = 2
    End Sub

    Private Sub Avr3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr3.Click
        Avr0.Checked = False
        Avr1.Checked = False
        Avr2.Checked = False
        Avr3.Checked = True
        Avr4.Checked = False
        Avr5.Checked = False
        avrAll.Checked = False
        no = 3
    End Sub

    Private Sub Avr4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr4.Click
        Avr0.Checked = False
        Avr1.Checked = False
        Avr2.Checked = False
        Avr3.Checked = False
        Avr4.Checked = True
        Avr5.Checked = False
        avrAll.Checked = False
        no = 4
    End Sub

    Private Sub Avr5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Avr5.Click
        Avr0.Checked = False
        Avr1.Checked = False
        Avr2.Checked = False
        Avr3.Checked = False
        Avr4.Checked = False
        Avr5.Checked = True
        avrAll.Checked = False
        no = 5
    End Sub

    Private Sub avrAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles avrAll.Click
        Avr0.Checked = False
        Avr1.Checked = False
        Avr2.Checked = False
        Avr3.Checked = False
        Avr4.Checked = False
        Avr5.Checked = False
        avrAll.Checked = True
        ' -1 means "all" here, as distinct from the numbered choices 0 to 5.
        no = -1
    End Sub

    ''' <summary>
    ''' The Mask items form their own radio group writing mask: 1 to 4 for the numbered items and -1
    ''' for Maskall.
    ''' </summary>
    Private Sub Mask2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mask2.Click
        Mask1.Checked = False
        Mask2.Checked = True
        Mask3.Checked = False
        Mask4.Checked = False
        Maskall.Checked = False
        mask = 2
    End Sub

    Private Sub Mask1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mask1.Click
        Mask1.Checked = True
        Mask2.Checked = False
        Mask3.Checked = False
        Mask4.Checked = False
        Maskall.Checked = False
        mask = 1
    End Sub

    Private Sub Mask3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mask3.Click
        Mask1.Checked = False
        Mask2.Checked = False
        Mask3.Checked = True
        Mask4.Checked = False
        Maskall.Checked = False
        mask = 3
    End Sub

    Private Sub Mask4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mask4.Click
        Mask1.Checked = False
        Mask2.Checked = False
        Mask3.Checked = False
        Mask4.Checked = True
        Maskall.Checked = False
        mask = 4
    End Sub

    Private Sub Maskall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Maskall.Click
        Mask1.Checked = False
        Mask2.Checked = False
        Mask3.Checked = False
        Mask4.Checked = False
        Maskall.Checked = True
        mask = -1
    End Sub

    ''' <summary>
    ''' The toggle is inverted compared with the output flags: unchecking sets wave to 2 and
    ''' checking sets it to 1. The handler never reads wave's earlier value, so wave only matches
    ''' the check mark after the first click.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click

        If MenuItem7.Checked = True Then
            MenuItem7.Checked = False
            wave = 2
        Else
            MenuItem7.Checked = True
            wave = 1
        End If

    End Sub

    ''' <summary>
    ''' Restores the display to the normalised image, but only once an image has been opened.
    ''' Showing a clone means later drawing on the picture box cannot change norm_img itself. pclick
    ''' and p are reset to 0 so new clicks start fresh.
    ''' </summary>
    Private Sub clear_btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clear_btn.Click
        If opened Then
            Me.PictureBox1.Image = CType(norm_img.Clone, Image)
            pclick = 0
            p = 0
        End If
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem9.Click
        ' Opens help.chm from the application's startup folder through the shell. Process.Start
        ' throws if the file cannot be found.
        Process.Start(System.Windows.Forms.Application.StartupPath & "\help.chm")
    End Sub
End Class
''' <summary>
''' A plain coordinate holder with public x, y and z fields.
''' </summary>
Class vector
    Public x, y, z As Double
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.x = x
        Me.y = y
        Me.z = z
    End Sub
    ''' <summary>
    ''' The two-argument form sets z to 0, giving a point in the plane.
    ''' </summary>
    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.x = x
        Me.y = y
        Me.z = 0
    End Sub
    ''' <summary>
    ''' This Integer overload stores exactly what the Double overload stores: x and y are widened to
    ''' Double.
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Double)
        Me.x = x
        Me.y = y
        Me.z = z
    End Sub
End Class
