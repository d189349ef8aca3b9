' Rotates, orients and blends copies of the bitmap in norm_img, and logs manual counts from a
' button. ImgRot places a rotated copy on a canvas just large enough for its corners. oriant
' builds a per-pixel orientation map from diagonal gradients, smooths it over a 15x15 weighted
' window, and saves the result as img_name & "_d.png". proc1 reads that file back and averages it
' with norm_img, so oriant must run first for the same name. Both ImgRot overloads shift the form
' fields point1r and point2r on every call. The long loops report progress in StatusBarPanel1 and
' reset it to "Ready".
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rotates a copy of norm_img by angle degrees about its centre and returns it, typed as
    ''' Object, on a new bitmap sized to the rotated corners; norm_img itself is left unchanged.
    ''' </summary>
    Private Function ImgRot(ByVal angle As Double)
        Dim dib As Bitmap = norm_img.Clone
        Dim spt(3) As Point
        Dim cpt() As Point
        spt(0) = New Point(0, 0)
        spt(1) = New Point(dib.Width, 0)
        spt(2) = New Point(0, dib.Height)
        spt(3) = New Point(dib.Width, dib.Height)
        ' cpt refers to the same array as spt, not a copy, so the edits below also change spt.
        cpt = spt
        Dim w As Single = dib.Width
        Dim h As Single = dib.Height
        Dim cx As Single = w / 2
        Dim cy As Single = h / 2
        For i As Int64 = 0 To 3
            ' Point holds Integers, so each centred and rotated coordinate is rounded to a whole
            ' pixel when it is stored.
            cpt(i).X -= cx
            cpt(i).Y -= cy
        Next
        ' Converts degrees to radians in Single precision; at 90 degrees the cosine is a tiny
        ' nonzero value that disappears in the Integer rounding.
        Dim ang As Single = angle * (Math.PI / 180)
        Dim sinx As Single = Math.Sin(ang)
        Dim cosx As Single = Math.Cos(ang)
        Dim x, y As Single
        For i As Int64 = 0 To 3
            x = cpt(i).X
            y = cpt(i).Y
            ' Rotation with y pointing down, e.g. at 90 degrees a 100x50 image has centred corners
            ' (-50,-25),(50,-25),(-50,25),(50,25), which become
            ' (-25,50),(-25,-50),(25,50),(25,-50).
            cpt(i).X = x * cosx + y * sinx
            cpt(i).Y = -x * sinx + y * cosx
        Next
        Dim Mx, My As Single
        ' Finds the least X and Y over the four corners; because the corners are symmetric about
        ' the centre, the largest values are -Mx and -My, so the canvas below is -2*Mx by -2*My,
        ' which gives 50x100 in the 90 degree example.
        Mx = cpt(0).X
        My = cpt(0).Y
        For i As Int64 = 1 To 3
            If Mx > cpt(i).X Then Mx = cpt(i).X
            If My > cpt(i).Y Then My = cpt(i).Y
        Next
        ' Shifts so the least X and Y become 0; the example corners become
        ' (0,100),(0,0),(50,100),(50,0).
        For i As Int64 = 0 To 3
            cpt(i).X -= Mx
            cpt(i).Y -= My
        Next
        Dim dib1 As New Bitmap(CInt(-2 * Mx), CInt(-2 * My))
        Dim g As Graphics = Graphics.FromImage(dib1)

        ' DrawImage with a Point array takes exactly three destination points, for the source's
        ' upper-left, upper-right and lower-left corners, and implies the fourth, so the array
        ' must be cut to three; in the example the old top-left lands at (0,100), the new
        ' bottom-left.
        ReDim Preserve cpt(2)
        g.DrawImage(dib, cpt)
        ' Moves both marker points by half the growth of each dimension, since the image is now
        ' centred on a larger canvas; they are offset, not rotated, so in the example each gets X
        ' += -25 and Y += 25.
        point1r.X += (dib1.Width - dib.Width) / 2
        point1r.Y += (dib1.Height - dib.Height) / 2
        point2r.X += (dib1.Width - dib.Width) / 2
        point2r.Y += (dib1.Height - dib.Height) / 2
        ' The source copy and the Graphics are released, and a further clone is returned so dib1
        ' can be disposed here.
        g.Dispose()
        dib.Dispose()
        ImgRot = dib1.Clone
        dib1.Dispose()
    End Function
    ''' <summary>
    ''' Performs the same rotation as the overload above, but on the given bitmap, which it clones
    ''' and then disposes, so the caller's img cannot be used afterwards and must be replaced by the
    ''' return value.
    ''' </summary>
    Private Function ImgRot(ByVal img As Bitmap, ByVal angle As Double)
        Dim dib As Bitmap = img.Clone
        img.Dispose()

        Dim spt(3) As Point
        Dim cpt() As Point
        spt(0) = New Point(0, 0)
        spt(1) = New Point(dib.Width, 0)
        spt(2) = New Point(0, dib.Height)
        spt(3) = New Point(dib.Width, dib.Height)
        cpt = spt
        Dim w As Single = dib.Width
        Dim h As Single = dib.Height
        Dim cx As Single = w / 2
        Dim cy As Single = h / 2
        For i As Int64 = 0 To 3
            cpt(i).X -= cx
            cpt(i).Y -= cy
        Next
        Dim ang As Single = angle * (Math.PI / 180)
        Dim sinx As Single = Math.Sin(ang)
        Dim cosx As Single = Math.Cos(ang)
        Dim x, y As Single
        For i As Int64 = 0 To 3
            x = cpt(i).X
            y = cpt(i).Y
            cpt(i).X = x * cosx + y * sinx
            cpt(i).Y = -x * sinx + y * cosx
        Next
        Dim Mx, My As Single
        Mx = cpt(0).X
        My = cpt(0).Y
        For i As Int64 = 1 To 3
            If Mx > cpt(i).X Then Mx = cpt(i).X
            If My > cpt(i).Y Then My = cpt(i).Y
        Next
        For i As Int64 = 0 To 3
            cpt(i).X -= Mx
            cpt(i).Y -= My
        Next

        Dim dib1 As New Bitmap(CInt(-2 * Mx), CInt(-2 * My))
        Dim g As Graphics = Graphics.FromImage(dib1)

        ReDim Preserve cpt(2)
        g.DrawImage(dib, cpt)

        ' These shifts add to any made by earlier calls, so rotating twice moves point1r and
        ' point2r twice.
        point1r.X += (dib1.Width - dib.Width) / 2
        point1r.Y += (dib1.Height - dib.Height) / 2
        point2r.X += (dib1.Width - dib.Width) / 2
        point2r.Y += (dib1.Height - dib.Height) / 2
        g.Dispose()
        dib.Dispose()
        ImgRot = dib1.Clone
        dib1.Dispose()
    End Function

    ''' <summary>
    ''' When an image is open, writes its identifier pair as one CSV line and echoes it into
    ''' TextBox1; when nothing is open the click does nothing.
    ''' </summary>
    Private Sub manual_btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles manual_btn.Click
        If opened = True Then
            Dim count_value As String = ""
            Dim img_name As String = ""
            If batch Then
                ' In batch mode the index into file_names is read from the text of StatusBarPanel9
                ' with Val and rounded by CInt, so that panel must hold the current index.
                img_name = file_names(CInt(Val(StatusBarPanel9.Text)))
            Else
                img_name = OpenFileDialog1.FileName
            End If
            ' Takes the 7 characters starting 14 from the end and the 2 starting 6 from the end,
            ' so a name ending "1234567_89.png" gives "1234567,89"; a name shorter than 14
            ' characters makes Substring throw.
            count_value &= img_name.Substring(img_name.Length - 14, 7) & "," & _
                        img_name.Substring(img_name.Length - 6, 2)
            'запись значения
            Dim writer As New StreamWriter("manual_" & DateTime.Today.Day.ToString & "-" & _
                                           DateTime.Today.Month.ToString & "-" & DateTime.Today.Year.ToString & ".csv", True)
            ' The file was opened for appending in the current working directory, named from
            ' today's day, month and year without zero padding, so each day's clicks collect in
            ' one file; it is closed before the text box is updated.
            writer.WriteLine(count_value)
            writer.Close()
            TextBox1.Text &= "MANUAL COUNT - " & count_value & vbNewLine
        End If
    End Sub
    ''' <summary>
    ''' Averages, pixel by pixel, the red channel of norm_img and of img_name &amp; "_d.png" into a
    ''' grey image saved as img_name &amp; "_c.png"; the _d file must exist and be at least as large
    ''' as norm_img, or GetPixel throws, and the function returns Nothing.
    ''' </summary>
    Private Function proc1(ByVal img_name As String)
        Dim dib1 As Bitmap = norm_img.Clone  'orig
        Dim dib2 As New Bitmap(img_name & "_d.png")  'd
        Dim dib3 As New Bitmap(dib1.Width, dib1.Height) 'c
        Dim c1 As Color
        Dim c2 As Color
        Dim i, j, c As Integer
        c = 0
        For i = 0 To dib1.Width - 1
            For j = 0 To dib1.Height - 1
                ' Progress shows the current column and is rewritten for every pixel.
                StatusBarPanel1.Text = (i + 1).ToString & "/" & dib1.Width.ToString
                c1 = dib1.GetPixel(i, j)
                c2 = dib2.GetPixel(i, j)
                ' Each half is a Double and the sum is rounded into the Integer c, so red values
                ' 255 and 254 give 127.5 + 127 = 254.5, which rounds to even, 254; the result
                ' stays within 0..255.
                c = c1.R / 2 + c2.R / 2
                dib3.SetPixel(i, j, Color.FromArgb(c, c, c))
            Next
        Next
        dib3.Save(img_name & "_c.png", System.Drawing.Imaging.ImageFormat.Png)
        dib2.Dispose()
        StatusBarPanel1.Text = "Ready"
    End Function

    ''' <summary>
    ''' Estimates orientation twice from the red channel of a copy of norm_img: once per pixel into
    ''' orient, and once from gradients weighted over a 15x15 window, which is saved as img_name
    ''' &amp; "_d.png" for proc1.
    ''' </summary>
    Private Function oriant(ByVal img_name As String)
        Dim img_2 As Bitmap = norm_img.Clone  'orig
        Dim orient As New Bitmap(img_2.Width, img_2.Height)
        Dim cor As New Bitmap(img_2.Width, img_2.Height)
        Dim pb, pc, pd, pe As Color
        Dim i, j As Integer
        ' The second pass reads these gradient arrays at neighbouring positions, so the whole
        ' first pass must finish before the smoothing starts.
        Dim xdif(img_2.Width - 1, img_2.Height - 1) As Double
        Dim ydif(img_2.Width - 1, img_2.Height - 1) As Double
        Dim el(img_2.Width - 1, img_2.Height - 1) As vector
        Dim a, b, c As Double
        Dim eta(img_2.Width - 1, img_2.Height - 1) As vector
        Dim yEl As vector
        Dim FiNumb As vector
        Dim sum_xx, sum_yy, sum_xy As Double
        Dim fiMy(img_2.Width - 1, img_2.Height - 1) As Double
        Dim fiFP(img_2.Width - 1, img_2.Height - 1) As Double
        Dim h As Integer
        For j = 0 To img_2.Height - 1
            For i = 0 To img_2.Width - 1

                StatusBarPanel1.Text = (j + 1).ToString & "/" & img_2.Height.ToString
                ' Neighbours off the image count as white (255), so border pixels get a gradient
                ' toward white.
                If (i + 1) > (img_2.Width - 1) Or (j + 1) > (img_2.Height - 1) Then
                    pb = Color.FromArgb(255, 255, 255)
                Else
                    pb = img_2.GetPixel(i + 1, j + 1)
                End If
                If (i - 1) < 0 Or (j + 1) > (img_2.Height - 1) Then
                    pc = Color.FromArgb(255, 255, 255)
                Else
                    pc = img_2.GetPixel(i - 1, j + 1)
                End If
                If (i - 1) < 0 Or (j - 1) < 0 Then
                    pd = Color.FromArgb(255, 255, 255)
                Else
                    pd = img_2.GetPixel(i - 1, j - 1)
                End If
                If (i + 1) > (img_2.Width - 1) Or (j - 1) < 0 Then
                    pe = Color.FromArgb(255, 255, 255)
                Else
                    pe = img_2.GetPixel(i + 1, j - 1)
                End If

                ' Diagonal differences: xdif is the left pair minus the right pair, and ydif is
                ' the upper pair (j-1) minus the lower pair (j+1), each divided by 4; e.g.
                ' pc=pd=100 and pb=pe=0 give xdif=50 and ydif=0.
                xdif(i, j) = (-CDbl(pb.R) + CDbl(pc.R) + CDbl(pd.R) - CDbl(pe.R)) / 4
                ydif(i, j) = (-CDbl(pb.R) - CDbl(pc.R) + CDbl(pd.R) + CDbl(pe.R)) / 4
                el(i, j) = New vector(xdif(i, j), ydif(i, j), 1)
                a = xdif(i, j) * xdif(i, j)
                b = ydif(i, j) * ydif(i, j)
                c = xdif(i, j) * ydif(i, j)
                ' (1, t) with t = tet - sign(c)*sqrt(tet^2+1) solves t^2 + ((a-b)/c)t - 1 = 0, the
                ' eigenvector of [[a,c],[c,b]] with the smaller eigenvalue, which lies across the
                ' gradient; e.g. xdif=2 and ydif=1 give a=4, b=1, c=2, tet=-0.75, root 1.25, t=-2,
                ' so (1,-2) is perpendicular to (2,1).
                If c <> 0 Then
                    Dim tet As Double = (b - a) / (2 * c)
                    Dim ssign As Double = Math.Sign(c)
                    Dim xyim As Double = Math.Sqrt(tet * tet + 1)
                    yEl = New vector(1, tet - ssign * xyim)
                ElseIf c = 0 And a <= b Then
                    yEl = New vector(1, 0)
                ElseIf c = 0 And a > b Then
                    yEl = New vector(0, 1)
                End If
                ' Atan yields -pi/2..pi/2; the vertical vector (0,1) is given pi/2 directly.
                If yEl.x <> 0 Then
                    fiMy(i, j) = Math.Atan(yEl.y / yEl.x)
                Else
                    fiMy(i, j) = Math.PI / 2
                End If
                ' Maps -90..90 degrees onto 0..255, rounded into the Integer h: atan(-2), about
                ' -63.4 degrees, gives 255*26.6/180, about 37.6, so 38, and a flat area at 0
                ' degrees gives 127.5, which rounds to 128.
                h = 255 * ((fiMy(i, j) * (180 / Math.PI) + 90) / 180)
                orient.SetPixel(i, j, Color.FromArgb(h, h, h))
            Next
        Next
        ' Weight table, symmetric in both indices and largest at the centre (7,7), so indexing it
        ' as (k+7, h+7) gives the same weight as (h+7, k+7).
        Dim gauss_window(14, 14) As Double
        gauss_window(0, 0) = 0.00052666 : gauss_window(0, 1) = 0.00079061 : gauss_window(0, 2) = 0.0011149 : gauss_window(0, 3) = 0.0014771 : gauss_window(0, 4) = 0.0018382 : gauss_window(0, 5) = 0.0021491 : gauss_window(0, 6) = 0.0023603 : gauss_window(0, 7) = 0.0024352 : gauss_window(0, 8) = 0.0023603 : gauss_window(0, 9) = 0.0021491 : gauss_window(0, 10) = 0.0018382 : gauss_window(0, 11) = 0.0014771 : gauss_window(0, 12) = 0.0011149 : gauss_window(0, 13) = 0.00079061 : gauss_window(0, 14) = 0.00052666
        gauss_window(1, 0) = 0.00079061 : gauss_window(1, 1) = 0.0011868 : gauss_window(1, 2) = 0.0016737 : gauss_window(1, 3) = 0.0022173 : gauss_window(1, 4) = 0.0027595 : gauss_window(1, 5) = 0.0032262 : gauss_window(1, 6) = 0.0035433 : gauss_window(1, 7) = 0.0036557 : gauss_window(1, 8) = 0.0035433 : gauss_window(1, 9) = 0.0032262 : gauss_window(1, 10) = 0.0027595 : gauss_window(1, 11) = 0.0022173 : gauss_window(1, 12) = 0.0016737 : gauss_window(1, 13) = 0.0011868 : gauss_window(1, 14) = 0.00079061
        gauss_window(2, 0) = 0.0011149 : gauss_window(2, 1) = 0.0016737 : gauss_window(2, 2) = 0.0023603 : gauss_window(2, 3) = 0.0031269 : gauss_window(2, 4) = 0.0038915 : gauss_window(2, 5) = 0.0045496 : gauss_window(2, 6) = 0.0049968 : gauss_window(2, 7) = 0.0051554 : gauss_window(2, 8) = 0.0049968 : gauss_window(2, 9) = 0.0045496 : gauss_window(2, 10) = 0.0038915 : gauss_window(2, 11) = 0.0031269 : gauss_window(2, 12) = 0.0023603 : gauss_window(2, 13) = 0.0016737 : gauss_window(2, 14) = 0.0011149
        gauss_window(3, 0) = 0.0014771 : gauss_window(3, 1) = 0.0022173 : gauss_window(3, 2) = 0.0031269 : gauss_window(3, 3) = 0.0041425 : gauss_window(3, 4) = 0.0051554 : gauss_window(3, 5) = 0.0060273 : gauss_window(3, 6) = 0.0066197 : gauss_window(3, 7) = 0.0068298 : gauss_window(3, 8) = 0.0066197 : gauss_window(3, 9) = 0.0060273 : gauss_window(3, 10) = 0.0051554 : gauss_window(3, 11) = 0.0041425 : gauss_window(3, 12) = 0.0031269 : gauss_window(3, 13) = 0.0022173 : gauss_window(3, 14) = 0.0014771
        gauss_window(4, 0) = 0.0018382 : gauss_window(4, 1) = 0.0027595 : gauss_window(4, 2) = 0.0038915 : gauss_window(4, 3) = 0.0051554 : gauss_window(4, 4) = 0.006416 : gauss_window(4, 5) = 0.0075011 : gauss_window(4, 6) = 0.0082383 : gauss_window(4, 7) = 0.0084999 : gauss_window(4, 8) = 0.0082383 : gauss_window(4, 9) = 0.0075011 : gauss_window(4, 10) = 0.006416 : gauss_window(4, 11) = 0.0051554 : gauss_window(4, 12) = 0.0038915 : gauss_window(4, 13) = 0.0027595 : gauss_window(4, 14) = 0.0018382
        gauss_window(5, 0) = 0.0021491 : gauss_window(5, 1) = 0.0032262 : gauss_window(5, 2) = 0.0045496 : gauss_window(5, 3) = 0.0060273 : gauss_window(5, 4) = 0.0075011 : gauss_window(5, 5) = 0.0087697 : gauss_window(5, 6) = 0.0096316 : gauss_window(5, 7) = 0.0099373 : gauss_window(5, 8) = 0.0096316 : gauss_window(5, 9) = 0.0087697 : gauss_window(5, 10) = 0.0075011 : gauss_window(5, 11) = 0.0060273 : gauss_window(5, 12) = 0.0045496 : gauss_window(5, 13) = 0.0032262 : gauss_window(5, 14) = 0.0021491
        gauss_window(6, 0) = 0.0023603 : gauss_window(6, 1) = 0.0035433 : gauss_window(6, 2) = 0.0049968 : gauss_window(6, 3) = 0.0066197 : gauss_window(6, 4) = 0.0082383 : gauss_window(6, 5) = 0.0096316 : gauss_window(6, 6) = 0.010578 : gauss_window(6, 7) = 0.010914 : gauss_window(6, 8) = 0.010578 : gauss_window(6, 9) = 0.0096316 : gauss_window(6, 10) = 0.0082383 : gauss_window(6, 11) = 0.0066197 : gauss_window(6, 12) = 0.0049968 : gauss_window(6, 13) = 0.0035433 : gauss_window(6, 14) = 0.0023603
        gauss_window(7, 0) = 0.0024352 : gauss_window(7, 1) = 0.0036557 : gauss_window(7, 2) = 0.0051554 : gauss_window(7, 3) = 0.0068298 : gauss_window(7, 4) = 0.0084999 : gauss_window(7, 5) = 0.0099373 : gauss_window(7, 6) = 0.010914 : gauss_window(7, 7) = 0.01126 : gauss_window(7, 8) = 0.010914 : gauss_window(7, 9) = 0.0099373 : gauss_window(7, 10) = 0.0084999 : gauss_window(7, 11) = 0.0068298 : gauss_window(7, 12) = 0.0051554 : gauss_window(7, 13) = 0.0036557 : gauss_window(7, 14) = 0.0024352
        gauss_window(8, 0) = 0.0023603 : gauss_window(8, 1) = 0.0035433 : gauss_window(8, 2) = 0.0049968 : gauss_window(8, 3) = 0.0066197 : gauss_window(8, 4) = 0.0082383 : gauss_window(8, 5) = 0.0096316 : gauss_window(8, 6) = 0.010578 : gauss_window(8, 7) = 0.010914 : gauss_window(8, 8) = 0.010578 : gauss_window(8, 9) = 0.0096316 : gauss_window(8, 10) = 0.0082383 : gauss_window(8, 11) = 0.0066197 : gauss_window(8, 12) = 0.0049968 : gauss_window(8, 13) = 0.0035433 : gauss_window(8, 14) = 0.0023603
        gauss_window(9, 0) = 0.0021491 : gauss_window(9, 1) = 0.0032262 : gauss_window(9, 2) = 0.0045496 : gauss_window(9, 3) = 0.0060273 : gauss_window(9, 4) = 0.0075011 : gauss_window(9, 5) = 0.0087697 : gauss_window(9, 6) = 0.0096316 : gauss_window(9, 7) = 0.0099373 : gauss_window(9, 8) = 0.0096316 : gauss_window(9, 9) = 0.0087697 : gauss_window(9, 10) = 0.0075011 : gauss_window(9, 11) = 0.0060273 : gauss_window(9, 12) = 0.0045496 : gauss_window(9, 13) = 0.0032262 : gauss_window(9, 14) = 0.0021491
        gauss_window(10, 0) = 0.0018382 : gauss_window(10, 1) = 0.0027595 : gauss_window(10, 2) = 0.0038915 : gauss_window(10, 3) = 0.0051554 : gauss_window(10, 4) = 0.006416 : gauss_window(10, 5) = 0.0075011 : gauss_window(10, 6) = 0.0082383 : gauss_window(10, 7) = 0.0084999 : gauss_window(10, 8) = 0.0082383 : gauss_window(10, 9) = 0.0075011 : gauss_window(10, 10) = 0.006416 : gauss_window(10, 11) = 0.0051554 : gauss_window(10, 12) = 0.0038915 : gauss_window(10, 13) = 0.0027595 : gauss_window(10, 14) = 0.0018382
        gauss_window(11, 0) = 0.0014771 : gauss_window(11, 1) = 0.0022173 : gauss_window(11, 2) = 0.0031269 : gauss_window(11, 3) = 0.0041425 : gauss_window(11, 4) = 0.0051554 : gauss_window(11, 5) = 0.0060273 : gauss_window(11, 6) = 0.0066197 : gauss_window(11, 7) = 0.0068298 : gauss_window(11, 8) = 0.0066197 : gauss_window(11, 9) = 0.0060273 : gauss_window(11, 10) = 0.0051554 : gauss_window(11, 11) = 0.0041425 : gauss_window(11, 12) = 0.0031269 : gauss_window(11, 13) = 0.0022173 : gauss_window(11, 14) = 0.0014771
        gauss_window(12, 0) = 0.0011149 : gauss_window(12, 1) = 0.0016737 : gauss_window(12, 2) = 0.0023603 : gauss_window(12, 3) = 0.0031269 : gauss_window(12, 4) = 0.0038915 : gauss_window(12, 5) = 0.0045496 : gauss_window(12, 6) = 0.0049968 : gauss_window(12, 7) = 0.0051554 : gauss_window(12, 8) = 0.0049968 : gauss_window(12, 9) = 0.0045496 : gauss_window(12, 10) = 0.0038915 : gauss_window(12, 11) = 0.0031269 : gauss_window(12, 12) = 0.0023603 : gauss_window(12, 13) = 0.0016737 : gauss_window(12, 14) = 0.0011149
        gauss_window(13, 0) = 0.00079061 : gauss_window(13, 1) = 0.0011868 : gauss_window(13, 2) = 0.0016737 : gauss_window(13, 3) = 0.0022173 : gauss_window(13, 4) = 0.0027595 : gauss_window(13, 5) = 0.0032262 : gauss_window(13, 6) = 0.0035433 : gauss_window(13, 7) = 0.0036557 : gauss_window(13, 8) = 0.0035433 : gauss_window(13, 9) = 0.0032262 : gauss_window(13, 10) = 0.0027595 : gauss_window(13, 11) = 0.0022173 : gauss_window(13, 12) = 0.0016737 : gauss_window(13, 13) = 0.0011868 : gauss_window(13, 14) = 0.00079061
        gauss_window(14, 0) = 0.00052666 : gauss_window(14, 1) = 0.00079061 : gauss_window(14, 2) = 0.0011149 : gauss_window(14, 3) = 0.0014771 : gauss_window(14, 4) = 0.0018382 : gauss_window(14, 5) = 0.0021491 : gauss_window(14, 6) = 0.0023603 : gauss_window(14, 7) = 0.0024352 : gauss_window(14, 8) = 0.0023603 : gauss_window(14, 9) = 0.0021491 : gauss_window(14, 10) = 0.0018382 : gauss_window(14, 11) = 0.0014771 : gauss_window(14, 12) = 0.0011149 : gauss_window(14, 13) = 0.00079061 : gauss_window(14, 14) = 0.00052666

        For j = 0 To img_2.Height - 1
            For i = 0 To img_2.Width - 1
                StatusBarPanel1.Text = (j + 1).ToString & "/" & img_2.Height.ToString
                sum_xx = 0
                sum_yy = 0
                sum_xy = 0
                ' Covers offsets -7..7 around the pixel, with samples off the image adding zero,
                ' so sums near edges carry less total weight; h is reused here as the loop counter
                ' and then overwritten as the grey level.
                For h = -7 To 7
                    For k As Integer = -7 To 7
                        If (i + k) < 0 Or (j + h) < 0 Or (i + k) > (img_2.Width - 1) Or (j + h) > (img_2.Height - 1) Then
                            sum_xx += 0
                            sum_yy += 0
                            sum_xy += 0
                        Else
                            sum_xx += xdif(i + k, j + h) * xdif(i + k, j + h) * gauss_window(k + 7, h + 7)
                            sum_yy += ydif(i + k, j + h) * ydif(i + k, j + h) * gauss_window(k + 7, h + 7)
                            sum_xy += xdif(i + k, j + h) * ydif(i + k, j + h) * gauss_window(k + 7, h + 7)
                        End If
                    Next
                Next
                ' Applies the same smaller-eigenvector choice as the first pass, now to the
                ' weighted sums, giving one orientation per neighbourhood.
                If sum_xy <> 0 Then
                    Dim tet As Double = (sum_yy - sum_xx) / (2 * sum_xy)
                    Dim ssign As Double = Math.Sign(sum_xy)
                    Dim xyim As Double = Math.Sqrt(tet * tet + 1)
                    FiNumb = New vector(1, tet - ssign * xyim)
                ElseIf sum_xy = 0 And sum_xx <= sum_yy Then
                    FiNumb = New vector(1, 0)
                ElseIf sum_xy = 0 And sum_xx > sum_yy Then
                    FiNumb = New vector(0, 1)
                End If
                If FiNumb.x <> 0 Then
                    fiFP(i, j) = Math.Atan(FiNumb.y / FiNumb.x)
                Else
                    fiFP(i, j) = Math.PI / 2
                End If
                h = 255 * ((fiFP(i, j) * (180 / Math.PI) + 90) / 180)
                ' Inverts the grey level so that -90 degrees becomes 255 and +90 becomes 0; the
                ' earlier example 38 becomes 217, and a flat area's 128 becomes 127.
                h = System.Math.Abs(h - 255)
                cor.SetPixel(i, j, Color.FromArgb(h, h, h))
            Next
        Next
        StatusBarPanel1.Text = "Ready"
        ' This is the file proc1 reads, and it has the same size as norm_img.
        cor.Save(img_name & "_d.png", System.Drawing.Imaging.ImageFormat.Png)
    End Function
End Class
