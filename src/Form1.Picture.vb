Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.Drawing.Imaging
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        If opened Then
            If mode = 1 Then
                ' p steps through the marks: 1 is core 1, 2 is core 2, 3 is delta 1, 4 is delta 2
                ' and 5 is done. With one core (ComboBox1) or one delta (ComboBox2) the second
                ' mark is skipped.
                ' With no marking under way (p = 0), a click sets point1 of the two-click count.
                If pclick = 0 And p = 0 Then
                    point1 = New Point(StatusBarPanel2.Text, StatusBarPanel3.Text)
                    pclick = 1
                ElseIf pclick = 0 Then
                    If p = 1 Then
                        ' The click point is the last cursor position that MouseMove wrote into
                        ' the status panels. The text is converted implicitly because Option
                        ' Strict is Off.
                        cores(0) = New Point(StatusBarPanel2.Text, StatusBarPanel3.Text)
                        Dim oldbit As Bitmap
                        Dim oldgrap As Graphics
                        Dim oldpen As Pen
                        oldbit = PictureBox1.Image.Clone
                        oldgrap = Graphics.FromImage(oldbit)
                        oldpen = New Pen(Color.Red, 1)
                        oldgrap.DrawLine(oldpen, cores(0).X, cores(0).Y - 5, cores(0).X, cores(0).Y + 5)
                        oldgrap.DrawLine(oldpen, cores(0).X - 5, cores(0).Y, cores(0).X + 5, cores(0).Y)
                        ' The PictureBox keeps its own clone, so the working bitmap and its
                        ' Graphics can be disposed right away.
                        PictureBox1.Image.Dispose()
                        PictureBox1.Image = oldbit.Clone
                        oldgrap.Dispose()
                        oldpen.Dispose()
                        oldbit.Dispose()
                        If ComboBox1.Text = 1 Then
                            p = 3
                            StatusBarPanel1.Text = "Define Delta 1"
                        Else
                            p = 2
                            StatusBarPanel1.Text = "Define Core 2"
                        End If
                    ElseIf p = 2 Then
                        cores(1) = New Point(StatusBarPanel2.Text, StatusBarPanel3.Text)
                        Dim oldbit As Bitmap
                        Dim oldgrap As Graphics
                        Dim oldpen As Pen
                        oldbit = PictureBox1.Image.Clone
                        oldgrap = Graphics.FromImage(oldbit)
                        oldpen = New Pen(Color.Red, 1)
                        oldgrap.DrawLine(oldpen, cores(1).X, cores(1).Y - 5, cores(1).X, cores(1).Y + 5)
                        oldgrap.DrawLine(oldpen, cores(1).X - 5, cores(1).Y, cores(1).X + 5, cores(1).Y)
                        PictureBox1.Image.Dispose()
                        PictureBox1.Image = oldbit.Clone
                        oldgrap.Dispose()
                        oldpen.Dispose()
                        oldbit.Dispose()
                        p = 3
                        StatusBarPanel1.Text = "Define Delta 1"
                    ElseIf p = 3 Then
                        deltas(0) = New Point(StatusBarPanel2.Text, StatusBarPanel3.Text)
                        Dim oldbit As Bitmap
                        Dim oldgrap As Graphics
                        Dim oldpen As Pen
                        oldbit = PictureBox1.Image.Clone
                        oldgrap = Graphics.FromImage(oldbit)
                        oldpen = New Pen(Color.Red, 1)
                        oldgrap.DrawLine(oldpen, deltas(0).X, deltas(0).Y - 5, deltas(0).X, deltas(0).Y + 5)
                        oldgrap.DrawLine(oldpen, deltas(0).X - 5, deltas(0).Y, deltas(0).X + 5, deltas(0).Y)

                        If ComboBox2.Text = "1" Then oldgrap.DrawLine(oldpen, cores(0), deltas(0))
                        PictureBox1.Image.Dispose()
                        PictureBox1.Image = oldbit.Clone
                        oldgrap.Dispose()
                        oldpen.Dispose()
                        oldbit.Dispose()
                        If ComboBox2.Text = 1 Then
                            p = 5
                            StatusBarPanel1.Text = "Ready"
                        Else
                            p = 4
                            StatusBarPanel1.Text = "Define Delta 2"
                        End If
                    ElseIf p = 4 Then
                        deltas(1) = New Point(StatusBarPanel2.Text, StatusBarPanel3.Text)
                        Dim oldbit As Bitmap
                        Dim oldgrap As Graphics
                        Dim oldpen As Pen
                        oldbit = PictureBox1.Image.Clone
                        oldgrap = Graphics.FromImage(oldbit)
                        oldpen = New Pen(Color.Red, 1)
                        oldgrap.DrawLine(oldpen, deltas(1).X, deltas(1).Y - 5, deltas(1).X, deltas(1).Y + 5)
                        oldgrap.DrawLine(oldpen, deltas(1).X - 5, deltas(1).Y, deltas(1).X + 5, deltas(1).Y)
                        If ComboBox1.Text = "1" And ComboBox2.Text = "1" Then
                            oldgrap.DrawLine(oldpen, cores(0), deltas(0))
                        ElseIf ComboBox1.Text = "1" And ComboBox2.Text = "2" Then
                            oldgrap.DrawLine(oldpen, cores(0), deltas(0))
                            oldgrap.DrawLine(oldpen, cores(0), deltas(1))
                        ElseIf ComboBox1.Text = "2" And ComboBox2.Text = "2" Then
                            oldgrap.DrawLine(oldpen, cores(0), deltas(0))
                            oldgrap.DrawLine(oldpen, cores(1), deltas(1))
                        End If
                        PictureBox1.Image.Dispose()
                        PictureBox1.Image = oldbit.Clone
                        oldgrap.Dispose()
                        oldpen.Dispose()
                        oldbit.Dispose()
                        p = 5
                        StatusBarPanel1.Text = "Ready"
                    End If
                    pclick = 0
                ElseIf pclick = 1 Then
                    Dim res_str As String = ""

                    'set the second pointer
                    point2.X = StatusBarPanel2.Text
                    point2.Y = StatusBarPanel3.Text
                    'make a copy from the bitmap that we want to draw in that
                    Dim nw_img As Bitmap = norm_img.Clone
                    'the image copy make a Graphics object from
                    Dim newgrap As Graphics = Graphics.FromImage(nw_img)
                    'and colors that we want to draw the lines of with
                    Dim newpen As Pen = New Pen(Color.Red, 1)
                    Dim tmp1, tmp2, tmp3 As Double
                    Dim n As Integer
                    Dim nr As Integer = 0
                    Dim ang As Double
                    Dim vals(,) As Integer
                    'if user wants change the No then we complete the loop from 1 to new No+2 if not just do it for 2
                    Dim a, b As Integer
                    If no = -1 Then
                        a = 5
                        b = 0
                    Else
                        a = no
                        b = no
                    End If
                    For n = b To a 'if user wants change the No then we complete the loop from 1 to new No+2 
                        StatusBarPanel1.Text = "Calculating Angle"
                        'making a triangle with the new coordinates with3 the one point as a 90 degree angle
                        'and the other side of the indicators as a hypotheneuse('wathever it is) we need to know 
                        'the horizontal and vertical lines' length on the start point and we compute its horizontal 
                        'and vertical sides.At the final step we use the cosinus rule and and equality(yeah i know it`s
                        'comes from my bad english)
                        If point1.X > point2.X And point1.Y >= point2.Y Then
                            tmp1 = Math.Abs(point1.X - point2.X)
                            tmp3 = Math.Abs(point1.Y - point2.Y)
                            tmp2 = Math.Sqrt(tmp1 * tmp1 + tmp3 * tmp3)
                            ang = Math.Acos(tmp1 / tmp2)
                            ang = ang * (180 / Math.PI) + 180
                        ElseIf point1.X <= point2.X And point1.Y > point2.Y Then
                            tmp1 = Math.Abs(point1.Y - point2.Y)
                            tmp3 = Math.Abs(point1.X - point2.X)
                            tmp2 = Math.Sqrt(tmp1 * tmp1 + tmp3 * tmp3)
                            ang = Math.Acos(tmp1 / tmp2)
                            ang = ang * (180 / Math.PI) + 270
                        ElseIf point1.X >= point2.X And point1.Y < point2.Y Then
                            tmp1 = Math.Abs(point1.Y - point2.Y)
                            tmp3 = Math.Abs(point1.X - point2.X)
                            tmp2 = Math.Sqrt(tmp1 * tmp1 + tmp3 * tmp3)
                            ang = Math.Acos(tmp1 / tmp2)
                            ang = ang * (180 / Math.PI) + 90
                        ElseIf point1.X < point2.X And point1.Y <= point2.Y Then
                            tmp1 = Math.Abs(point1.X - point2.X)
                            tmp3 = Math.Abs(point1.Y - point2.Y)
                            tmp2 = Math.Sqrt(tmp1 * tmp1 + tmp3 * tmp3)
                            ang = Math.Acos(tmp1 / tmp2)
                            ang *= 180 / Math.PI
                        End If
                        StatusBarPanel1.Text = "Rotating Image"
                        Dim isx, isy As Double
                        isx = nw_img.Width / 2
                        isy = nw_img.Height / 2
                        Dim myMatrix As New System.Drawing.Drawing2D.Matrix
                        ' Rotating by -ang about the image centre makes the drawn line horizontal,
                        ' with point2r to the right of point1r at the same Y. The scan below
                        ' depends on this.
                        myMatrix.RotateAt(-ang, New PointF(isx, isy))
                        Dim myArray As Point() = {point1, point2}
                        myMatrix.TransformPoints(myArray)
                        point1r = myArray(0)
                        point2r = myArray(1)
                        'Now after rotating we will get a bitmap from it that we want to scan
                        Dim rot_img As Bitmap = ImgRot(ang)
                        no = n
                        Dim st As String = ""
                        StatusBarPanel1.Text = "Getting Data (Avr=" & no.ToString & ")" 'after rotating we will get an int array(by this we want to extract 
                        ' Layout of vals: the first index is the pixel offset along the line plus
                        ' 3, leaving three spare samples on each side for the 7-tap filter. On the
                        ' second index, 0 to no*2 hold the sampled rows, no*2+1 the row average,
                        ' no*2+2 the smoothed value and no*2+3 the peak flag. For a 100-pixel line
                        ' with no=2 this is vals(106, 8). ReDim on each pass starts every column
                        ' at zero, which the averaging sum relies on.
                        ReDim vals(Math.Abs(point2r.X - point1r.X) + 6, no * 2 + 4)   'data from each rotated image)
                        Dim i, j As Integer
                        For i = -no To no
                            For j = -3 To Math.Abs(point2r.X - point1r.X) + 3
                                ' Subtracting from 255 turns dark ridges into high values, so
                                ' ridges show up as peaks. Only the red channel is read. point1r
                                ' must be at least 3 pixels from the left edge and no rows from
                                ' the top and bottom, or GetPixel throws.
                                vals(j + 3, i + no) = 255 - rot_img.GetPixel(point1r.X + j, point1r.Y + i).R
                            Next j
                        Next i
                        StatusBarPanel1.Text = "Averaging Data"
                        'now we come to it,we scan points and averagin every point with our no property.
                        For i = 0 To vals.GetLength(0) - 1 Step 1
                            For j = -no To no Step 1
                                vals(i, no * 2 + 1) = vals(i, no * 2 + 1) + vals(i, j + no)
                            Next j
                            ' The sum of 2*no+1 rows is divided and then stored back as an
                            ' Integer, which rounds it. With no=2 and a sum of 640 the result is
                            ' 128.
                            vals(i, no * 2 + 1) = vals(i, no * 2 + 1) / (no * 2 + 1)
                        Next i


                        'we use gaussion filter to cut our minor grey tones off
                        StatusBarPanel1.Text = "Applying Gaussian Silhouette to Averaged Data (" & mask.ToString & ")"
                        'the mask variable complete the following indexer
                        For m As Integer = 3 To vals.GetLength(0) - 4
                            If mask = 2 Then
                                ' The weights are 2, 4, 5, 7, 5, 4, 2 over 29 and sum to one, so
                                ' the smoothed value stays within 0 to 255. Any mask other than 1
                                ' to 4 leaves this column at zero, so no peaks are found and nr
                                ' stays 0.
                                vals(m, no * 2 + 2) = CInt(vals(m - 3, no * 2 + 1) * 0.06896551724137931 + vals(m - 2, no * 2 + 1) * 0.13793103448275862 + vals(m - 1, no * 2 + 1) * 0.1724137931034483 + vals(m, no * 2 + 1) * 0.2413793103448276 + vals(m + 1, no * 2 + 1) * 0.1724137931034483 + vals(m + 2, no * 2 + 1) * 0.13793103448275862 + vals(m + 3, no * 2 + 1) * 0.06896551724137931)
                            ElseIf mask = 1 Then
                                ' The weights are 1, 2, 5, 7, 5, 2, 1 over 23 and sum to one.
                                vals(m, no * 2 + 2) = CInt(vals(m - 3, no * 2 + 1) * 0.043478260869565216 + vals(m - 2, no * 2 + 1) * 0.08695652173913043 + vals(m - 1, no * 2 + 1) * 0.21739130434782608 + vals(m, no * 2 + 1) * 0.30434782608695654 + vals(m + 1, no * 2 + 1) * 0.21739130434782608 + vals(m + 2, no * 2 + 1) * 0.08695652173913043 + vals(m + 3, no * 2 + 1) * 0.043478260869565216)
                            ElseIf mask = 3 Then
                                ' The weights are 2, 2, 5, 7, 5, 2, 2 over 25 and sum to one.
                                vals(m, no * 2 + 2) = CInt(vals(m - 3, no * 2 + 1) * 0.08 + vals(m - 2, no * 2 + 1) * 0.08 + vals(m - 1, no * 2 + 1) * 0.2 + vals(m, no * 2 + 1) * 0.28 + vals(m + 1, no * 2 + 1) * 0.2 + vals(m + 2, no * 2 + 1) * 0.08 + vals(m + 3, no * 2 + 1) * 0.08)
                            ElseIf mask = 4 Then
                                vals(m, no * 2 + 2) = CInt(vals(m - 3, no * 2 + 1) * 0.07407407407407407 + vals(m - 2, no * 2 + 1) * 0.1111111111111111 + vals(m - 1, no * 2 + 1) * 0.18518518518518517 + vals(m, no * 2 + 1) * 0.25925925925925924 + vals(m + 1, no * 2 + 1) * 0.18518518518518517 + vals(m + 2, no * 2 + 1) * 0.1111111111111111 + vals(m + 3, no * 2 + 1) * 0.07407407407407407)
                            End If
                            st += vals(m, no * 2 + 2).ToString + vbTab 'we save every data to a string expression for preparing it to show in a textbox.
                        Next m
                        ' The smoothed profile is written tab-separated, one line per averaging
                        ' width.
                        If wave = 1 Then
                            TextBox1.Text += st & vbCrLf
                        End If


                        ' Green and blue mark the start and end points in the saved image, and red
                        ' marks the peaks found below.
                        rot_img.SetPixel(point1r.X, point1r.Y, Color.Green)
                        rot_img.SetPixel(point2r.X, point2r.Y, Color.Blue)


                        'and now we want to scan derivities of vals(,) property for example if the last point was
                        'bigger than presence points and the presence point was bigger than the presence then
                        'we can say that our presence point is the top of a ridge hill
                        StatusBarPanel1.Text = "Counting Ridges"
                        nr = 0
                        For i = 3 To vals.GetLength(0) - 4
                            'and we make another ill matric named ridge.(points on the ridge with 1 and the others with wathever)
                            '0 0 0 0 1 1 0 0 0 0 which is the top on the ridges..
                            If vals(i - 1, no * 2 + 2) < vals(i, no * 2 + 2) And vals(i, no * 2 + 2) >= vals(i + 1, no * 2 + 2) Then
                                vals(i, no * 2 + 3) = 1
                                ' i - 3 removes the three-sample margin, so the red mark lands on
                                ' the scanned pixel.
                                rot_img.SetPixel(point1r.X + i - 3, point1r.Y, Color.Red)
                                'and we count this points to find the number of existing ridges
                                nr = nr + 1
                            Else
                                vals(i, no * 2 + 3) = 0
                            End If
                        Next i
                        ' One file per averaging width is written to the current directory, and
                        ' each run overwrites it.
                        rot_img.Save("out" & no.ToString & ".png", Imaging.ImageFormat.Png)
                        rot_img.Dispose()
                    Next n
                    newgrap.DrawLine(newpen, point1, point2)
                    PictureBox1.Image = nw_img.Clone
                    newgrap.Dispose()
                    newpen.Dispose()
                    nw_img.Dispose()
                    pclick = 0
                    '-----------------
                    Dim filename As String = OpenFileDialog1.FileName
                    If batch = True Then filename = file_names(Val(StatusBarPanel9.Text))
                    StatusBarPanel1.Text = "U or R?"
                    Dim hand As String = ""
                    Dim uorr_symbol As String = ""
                    Dim finger As String = ""
                    ' The file name must end in a hand letter and a finger digit before a
                    ' four-character extension, as in "R2.png". If either character does not
                    ' match, the field stays empty and U or R is logged blank. Names shorter than
                    ' six characters throw.
                    If filename.Chars(filename.Length - 6) = "R" Then
                        hand = "Right"
                    ElseIf filename.Chars(filename.Length - 6) = "L" Then
                        hand = "Left"
                    End If
                    If filename.Chars(filename.Length - 5) = "1" Then
                        finger = "Thumb"
                    ElseIf filename.Chars(filename.Length - 5) = "2" Then
                        finger = "Index"
                    ElseIf filename.Chars(filename.Length - 5) = "3" Then
                        finger = "Middle"
                    ElseIf filename.Chars(filename.Length - 5) = "4" Then
                        finger = "Ring"
                    ElseIf filename.Chars(filename.Length - 5) = "5" Then
                        finger = "Pinky"
                    End If
                    ' For the right hand a line drawn leftward logs "U". The left hand is
                    ' mirrored.
                    If hand = "Right" Then
                        If point1.X > point2.X Then
                            uorr_symbol = "U"
                        Else
                            uorr_symbol = "R"
                        End If
                    ElseIf hand = "Left" Then
                        If point1.X > point2.X Then
                            uorr_symbol = "R"
                        Else
                            uorr_symbol = "U"
                        End If
                    End If
                    ' The record fields are: seven characters ending eight before the end, the
                    ' hand letter and finger digit, the direction, the ridge count, both
                    ' endpoints, no and mask. Names shorter than 14 characters throw here.
                    res_str &= filename.Substring(filename.Length - 14, 7) & ","
                    res_str &= filename.Substring(filename.Length - 6, 2) & ","

                    res_str &= uorr_symbol & "," & nr.ToString & "," & point1.X.ToString & "," & point1.Y.ToString & ","
                    res_str &= point2.X.ToString & "," & point2.Y.ToString & "," & no.ToString & "," & mask.ToString
                    TextBox1.Text += vbCrLf & res_str & vbCrLf
                    ' The loop set no to each width; "all" stays chosen for the next count.
                    If a <> b Then no = -1
                    StatusBarPanel1.Text = "Ready"
                End If

            ElseIf mode = 2 Then
            End If
        End If
    End Sub
    ''' <summary>
    ''' The status panels double as the store for the last cursor position that the Click handler
    ''' reads.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        StatusBarPanel2.Text = e.X.ToString
        StatusBarPanel3.Text = e.Y.ToString
    End Sub
    ''' <summary>
    ''' Rotates norm_img by angle into a canvas sized to the rotated bounds, and shifts point by
    ''' half the growth in size.
    ''' </summary>
    Private Function ImgRot(ByVal angle As Double, ByRef point As Point)
        Dim norm_imgt As Bitmap = norm_img.Clone
        Dim new_image As Bitmap 'Creating the new bitmap
        Dim grp As Graphics 'and the Graphics
        Dim ri As Long
        Dim sinus, cosinus As Single 'sinus and cosinus
        Dim radian As Single 'our radian
        Dim img_width As Single = norm_imgt.Width
        Dim img_height As Single = norm_imgt.Height

        TextBox1.Text += img_width.ToString & vbCrLf & img_height.ToString & vbCrLf
        Dim points(3) As Point           'Creating an array named points with 4 positions
        points(0) = New Point(0, 0)      'The first one is CORNER1(x=0 y=0),
        points(1) = New Point(img_width, 0)  'the second corner is CORNER2(x=width y=0),
        points(2) = New Point(0, img_height) 'the third is CORNER3(x=0 height)
        points(3) = New Point(img_width, img_height) 'and the last one is CORNER4(x=width y=height)
        Dim p() As Point = points    'and p built from the points() array
        Dim cx, cy As Single        'centerx and centery
        cx = img_width / 2              'the X cordinate of our center will be width/2
        cy = img_height / 2             'and the same for the Y cordinate    

        TextBox1.Text += cx.ToString & vbCrLf & cy.ToString & vbCrLf
        'In the next lines we put the corners in a new coordinate system that the new begins from the center
        'of the rectangular bounding box indicating are
        For ri = 0 To 3
            p(ri).X = p(ri).X - cx
            p(ri).Y = p(ri).Y - cy
            TextBox1.Text += p(ri).ToString & vbCrLf
        Next ri
        'and at the next step we are going to draw a new bitmap
        radian = angle * (System.Math.PI / 180)
        sinus = Math.Sin(radian)
        cosinus = Math.Cos(radian)
        'We rotate each of the four corners of the middle new form(p points) of the foloowing equations
        For ri = 0 To 3
            Dim tmpx As Single = p(ri).X
            Dim tmpy As Single = p(ri).Y
            ' This is the same mapping as Matrix.RotateAt(-angle). Each corner is rounded to whole
            ' pixels.
            p(ri).X = CInt(tmpx * cosinus + tmpy * sinus)
            p(ri).Y = CInt(-tmpx * sinus + tmpy * cosinus)
            TextBox1.Text += p(ri).ToString & vbCrLf
        Next ri
        'after p() calculated we need to know the smallest x and y outputs examples x1=-10, x2=-67 Y1=350 Y2=-67 
        Dim xmin As Single = p(0).X
        Dim Ymin As Single = p(0).Y
        For ri = 1 To 3 'it'ill give xmin=-67 ymin=-67
            If xmin > p(ri).X Then
                xmin = p(ri).X
            End If

            If Ymin > p(ri).Y Then
                Ymin = p(ri).Y
            End If
        Next ri
        'And after we`ll get x and y smallest coarnitures we need to shift all of the corners to the new 
        'positions(smallest=0) newx1=0 newy2=0
        For ri = 0 To 3
            p(ri).X = p(ri).X - xmin
            p(ri).Y = p(ri).Y - Ymin
        Next ri
        TextBox1.Text += xmin.ToString & vbCrLf & Ymin.ToString & vbCrLf
        'then we will make a new bitmap with 2*width and 2*height size
        new_image = New Bitmap(CInt(-2 * xmin), CInt(-2 * Ymin))
        'make our graphics object from it
        grp = Drawing.Graphics.FromImage(new_image)
        ' DrawImage with three points takes the upper-left, upper-right and lower-left
        ' destinations. The corner order set above must stay in that order, and the fourth corner
        ' is implied.
        ReDim Preserve p(2)
        grp.DrawImage(norm_imgt, p)
        ' In the 90-degree example X shifts by (300-400)/2 = -50 and Y by +50.
        point.X = point.X + (new_image.Width - norm_imgt.Width) / 2
        point.Y = point.Y + (new_image.Height - norm_imgt.Height) / 2
        grp.Dispose()
        norm_imgt.Dispose()
        ImgRot = new_image.Clone
        new_image.Dispose()

    End Function
    ''' <summary>
    ''' Same steps as the other overload, but the corners are measured from the given centre instead
    ''' of the image centre.
    ''' </summary>
    Private Function ImgRot(ByVal angle As Double, ByVal center As Point, ByRef point As Point)
        Dim norm_imgt As Bitmap = norm_img.Clone
        'As you said we firstly need to define our new Bitmap
        Dim new_image As Bitmap 'Creating the new bitmap
        Dim grp As Graphics 'and the Graphics
        Dim ri As Long
        Dim sinus, cosinus As Single 'sinus and cosinus
        Dim radian As Single 'our radian
        Dim img_width As Single = norm_imgt.Width
        Dim img_height As Single = norm_imgt.Height

        TextBox1.Text += img_width.ToString & vbCrLf & img_height.ToString & vbCrLf
        Dim points(3) As Point           'Creating an array named points with 4 positions
        points(0) = New Point(0, 0)      'The first one is CORNER1(x=0 y=0),
        points(1) = New Point(img_width, 0)  'the second corner is CORNER2(x=width y=0),
        points(2) = New Point(0, img_height) 'the third is CORNER3(x=0 height)
        points(3) = New Point(img_width, img_height) 'and the last one is CORNER4(x=width y=height)
        Dim p() As Point = points    'and p built from the points() array
        Dim cx, cy As Single        'centerx and centery
        cx = center.X              'the X cordinate of our center is the given center
        cy = center.Y             'and the same for the Y cordinate    

        TextBox1.Text += cx.ToString & vbCrLf & cy.ToString & vbCrLf
        'In the next lines we put the corners in a new coordinate system that the new begins from the center
        'of the rectangular bounding box indicating are
        For ri = 0 To 3
            p(ri).X = p(ri).X - cx
            p(ri).Y = p(ri).Y - cy
            TextBox1.Text += p(ri).ToString & vbCrLf
        Next ri
        'and at the next step we are going to draw a new bitmap
        radian = angle * (System.Math.PI / 180)
        sinus = Math.Sin(radian)
        cosinus = Math.Cos(radian)
        'We rotate each of the four corners of the middle new form(p points) of the foloowing equations
        For ri = 0 To 3

            Dim tmpx As Single = p(ri).X
            Dim tmpy As Single = p(ri).Y
            p(ri).X = CInt(tmpx * cosinus + tmpy * sinus)
            p(ri).Y = CInt(-tmpx * sinus + tmpy * cosinus)
            TextBox1.Text += p(ri).ToString & vbCrLf
        Next ri


        'after p() calculated we need to know the smallest x and y outputs examples x1=-10, x2=-67 Y1=350 Y2=-67 
        Dim xmin As Single = p(0).X
        Dim Ymin As Single = p(0).Y
        For ri = 1 To 3 'it'ill give xmin=-67 ymin=-67
            If xmin > p(ri).X Then
                xmin = p(ri).X
            End If

            If Ymin > p(ri).Y Then
                Ymin = p(ri).Y
            End If
        Next ri

        'And after we`ll get x and y smallest coarnitures we need to shift all of the corners to the new 
        'positions(smallest=0) newx1=0 newy2=0
        For ri = 0 To 3
            p(ri).X = p(ri).X - xmin
            p(ri).Y = p(ri).Y - Ymin
            TextBox1.Text += p(ri).ToString & vbCrLf
        Next ri
        TextBox1.Text += xmin.ToString & vbCrLf & Ymin.ToString & vbCrLf
        'then we will make a new bitmap as large as the shifted corners reach
        new_image = New Bitmap(p.Max(Function(q) q.X), p.Max(Function(q) q.Y))
        'make our graphics object from it
        grp = Drawing.Graphics.FromImage(new_image)
        ReDim Preserve p(2)
        grp.DrawImage(norm_imgt, p)
        point.X = point.X - xmin - cx
        point.Y = point.Y - Ymin - cy
        grp.Dispose()
        norm_imgt.Dispose()
        ImgRot = new_image.Clone
        new_image.Dispose()
    End Function
End Class
