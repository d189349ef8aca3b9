' Handles the form's file menu and one button. Opening an image contrast-stretches its red
' channel, shows the result in grayscale, and resets the shared core, delta, count and click state
' (opened, pclick, p). Save writes the displayed image to the first free numbered PNG file.
' Button2 enters core-definition mode. Save and Button2 act only while opened is True.
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class Form1
   Inherits System.Windows.Forms.Form

    Private Sub MenuItemOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOpen.Click
        ' opened is cleared before the dialog opens, so cancelling it leaves opened False, and
        ' Save and Button2 then do nothing.
        opened = False
        OpenFileDialog1.Filter = "Bitmap files (*.bmp)|*.bmp|JPEG files (*.jpg;*.jpeg;*.jpe;*.jfif)|*.jpg;*.jpeg;*.jpe;*.jfif|GIF files (*.gif)|*.gif|TIFF files (*.tif;*.tiff)|*.tif;*.tiff|PNG files (*.png)|*.png|All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            batch = False
            CLeft.Text = "0"
            CRight.Text = "0"
            ' The value (-1, -1) marks a core or delta point as not yet placed.
            cores(0) = New Point(-1, -1)
            cores(1) = New Point(-1, -1)
            deltas(0) = New Point(-1, -1)
            deltas(1) = New Point(-1, -1)

            opened = True
            Text = "Ridge_Count - " & OpenFileDialog1.FileName

            Dim myBitmap As Bitmap = New Bitmap(OpenFileDialog1.FileName, True)
            Dim histo(255) As Integer

            Dim low_out As Integer = 0
            Dim high_out As Integer = 255
            Dim low_in As Integer = 0
            Dim high_in As Integer = 0
            Dim i As Integer
            Dim j As Integer
            Dim loi As Integer
            Dim input_lut(255) As Integer

            StatusBarPanel1.Text = "Generating Histogram"
            For j = 0 To myBitmap.Height - 1
                For i = 0 To myBitmap.Width - 1
                    StatusBarPanel1.Text = "Generating Histogram - " & j.ToString
                    ' Only the red component is counted, so a color image is handled as its red
                    ' channel alone.
                    histo(myBitmap.GetPixel(i, j).R) = histo(myBitmap.GetPixel(i, j).R) + 1
                Next
            Next j

            ' low_in becomes the lowest red level that occurs in the image.
            For i = 0 To 255
                If histo(i) <> 0 Then
                    low_in = i
                    Exit For
                End If
            Next i

            ' Counting i from -255 up to 0 visits levels 255 down to 0, so high_in becomes the
            ' highest level that occurs.
            For i = -255 To 0
                If histo(Math.Abs(i)) <> 0 Then
                    high_in = Math.Abs(i)
                    Exit For
                End If
            Next i

            StatusBarPanel1.Text = "Calculating LUT"

            For loi = 0 To 255
                ' This maps the range low_in to high_in linearly onto 0 to 255. For example, with
                ' low_in 40 and high_in 200, level 120 gives 80*255/160 = 127.5, which CInt rounds
                ' to 128. Math.Max avoids division by zero when the image has only one level.
                input_lut(loi) = CInt((loi - low_in) * ((high_out - low_out) / Math.Max(high_in - low_in, 1)) + low_out)
                ' Levels outside the input range fall below 0 or above 255 and are clamped.
                If input_lut(loi) < 0 Then
                    input_lut(loi) = 0
                ElseIf input_lut(loi) > 255 Then
                    input_lut(loi) = 255
                End If
            Next

            StatusBarPanel1.Text = "Applying LUT to Image"
            Dim istmp As Integer
            istmp = 0

            Dim newBitmap As New Bitmap(myBitmap.Width, myBitmap.Height)
            Dim i_v As Integer
            Dim j_v As Integer

            For j_v = 0 To myBitmap.Height - 1
                For i_v = 0 To myBitmap.Width - 1
                    istmp = input_lut(myBitmap.GetPixel(i_v, j_v).R)
                    ' Equal R, G and B values make each output pixel gray.
                    newBitmap.SetPixel(i_v, j_v, Color.FromArgb(istmp, istmp, istmp))
                Next
            Next
            myBitmap.Dispose()
            ' norm_img and PictureBox1 each get their own clone, and their previous images are
            ' disposed first, so disposing the working bitmaps cannot affect them.
            myBitmap = CType(newBitmap.Clone(), Bitmap)
            If norm_img IsNot Nothing Then norm_img.Dispose()
            norm_img = CType(myBitmap.Clone(), Bitmap)
            If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
            PictureBox1.Image = CType(myBitmap.Clone(), Bitmap)
            newBitmap.Dispose()
            newBitmap = Nothing
            myBitmap.Dispose()
            myBitmap = Nothing

            ' Clearing pclick and p drops any point entry left over from the previous image.
            pclick = 0
            p = 0

            StatusBarPanel1.Text = "Ready"
        End If
    End Sub

    Private Sub MenuItemExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemExit.Click
        Application.Exit()

    End Sub

    Private Sub MenuItemSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemSave.Click
        If opened = True Then
            Dim fname As String = ""
            Dim i As Integer = 0
            ' The loop tries output000.png through output999.png in the current directory. If all
            ' of them exist, nothing is saved.
            Do While (i <= 999)
                If i < 10 Then
                    fname = "output00" & i.ToString & ".png"
                ElseIf i < 100 Then
                    fname = "output0" & i.ToString & ".png"
                Else
                    fname = "output" & i.ToString & ".png"
                End If

                If Not File.Exists(fname) Then
                    PictureBox1.Image.Save(fname, ImageFormat.Png)
                    Exit Do
                End If

                i = i + 1
            Loop
        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If opened = True Then
            ' The combo box texts are compared as strings. Two cores with one delta is rejected;
            ' any other choice sets p to 1 to start placing core 1.
            If ComboBox1.Text = "2" And ComboBox2.Text = "1" Then
                MsgBox("Please select Cores=1 and Delta=1")
            Else
                p = 1
                StatusBarPanel1.Text = "Define Core 1"
            End If
        End If
    End Sub

End Class
