' Measures one pair of points on the current image. It finds the direction from the first point to
' the second, rotates that line level, and samples a band of pixel rows along it. It then averages
' and smooths the band into one profile and counts the profile maxima that lie between its first
' and last minima. Shared form fields set the band half-width (no), the averaging mode and the
' output switches, and the method overwrites point1, point2, point1r, point2r, mask and mask1a.
' The count is adjusted by a hand/direction rule read from the name and from the CLeft or CRight
' box, then appended to a dated CSV along with a timing row; optional PNGs show the marked rotated
' image and a profile chart.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns no value; its results go to files, to TextBox1 and to the status bar. name must have
    ''' at least 14 characters, because fixed positions counted from its end supply the ID fields
    ''' and the hand and finger codes.
    ''' </summary>
    Private Function countr(ByVal name As String, ByVal core As Point, ByVal delta As Point)
        Dim time_s As DateTime
        Dim time_e As DateTime
        ' Start time for the elapsed-time row written at the end of the call.
        time_s = Now()

        Dim i As Int32
        Dim ct As Color
        ' point1 and point2 stay set after the call; they drive the angle and the U/R choice
        ' below.
        point1 = core
        point2 = delta
        Dim outln As String = ""
        Dim out_img As Bitmap
        out_img = norm_img.Clone()
        Dim g As Graphics = Graphics.FromImage(out_img)
        Dim aPen As Pen = New Pen(Color.Red, 1.0F)

        i = 0

        ' Runs exactly once; the loop only scopes the per-pair variables.
        For h As Integer = 1 To 1

            outln = ""

            Dim delta_x, delta_y, alpha As Double
            StatusBarPanel1.Text = "Calculating Angle"

            ' Alpha is the direction from point1 to point2 in degrees, clockwise from +X in image
            ' coordinates (Y down), in [0, 360). For example, (10,10) to (20,20) gives 45. Points
            ' that share an X or a Y give 0, 90, 180 or 270.
            If point1.X > point2.X And point1.Y >= point2.Y Then
                ' In this branch the second point lies left of the first and not below it, so acos
                ' of the horizontal leg is added to 180: (20,20) to (10,10) has legs 10 and 10,
                ' acos(0.707) = 45, so alpha is 225.
                delta_x = Math.Abs(point1.X - point2.X)
                delta_y = Math.Abs(point1.Y - point2.Y)
                Dim delta_h As Double = Math.Sqrt(delta_x * delta_x + delta_y * delta_y)
                alpha = Math.Acos(delta_x / delta_h)
                alpha = alpha * 180 / Math.PI + 180
            ElseIf point1.X <= point2.X And point1.Y > point2.Y Then
                ' The two middle branches swap the legs, so acos is measured from the vertical:
                ' (10,20) to (10,10) gives acos(1) = 0, plus 270, which points straight up.
                delta_x = Math.Abs(point1.Y - point2.Y)
                delta_y = Math.Abs(point1.X - point2.X)
                Dim delta_h As Double = Math.Sqrt(delta_x * delta_x + delta_y * delta_y)
                alpha = Math.Acos(delta_x / delta_h)
                alpha = alpha * 180 / Math.PI + 270
            ElseIf point1.X >= point2.X And point1.Y < point2.Y Then
                delta_x = Math.Abs(point1.Y - point2.Y)
                delta_y = Math.Abs(point1.X - point2.X)
                Dim delta_h As Double = Math.Sqrt(delta_x * delta_x + delta_y * delta_y)
                alpha = Math.Acos(delta_x / delta_h)
                alpha = alpha * 180 / Math.PI + 90
            ElseIf point1.X < point2.X And point1.Y <= point2.Y Then
                ' A line running right, such as (10,10) to (20,10), gives acos(1) = 0, so alpha is
                ' 0.
                delta_x = Math.Abs(point1.X - point2.X)
                delta_y = Math.Abs(point1.Y - point2.Y)
                Dim delta_h As Double = Math.Sqrt(delta_x * delta_x + delta_y * delta_y)
                alpha = Math.Acos(delta_x / delta_h)
                alpha = alpha * 180 / Math.PI
            End If

            ' Identical points match no branch above, so alpha keeps its default of 0 and the
            ' sampled span has zero length.
            StatusBarPanel1.Text = "Rotating Image"

            Dim x0, y0 As Double
            x0 = out_img.Width / 2
            y0 = out_img.Height / 2

            Dim translateMatrix As New Matrix()
            ' A positive angle turns clockwise in Y-down space, so turning by -alpha about the
            ' bitmap centre swings the point1-to-point2 direction onto +X. point2r then lies to
            ' the right of point1r on nearly the same row.
            translateMatrix.RotateAt(-alpha, New PointF(x0, y0))

            Dim myPointsF As Point() = New Point(1) {point1, point2}

            ' The Point overload rounds the results to whole pixels, so point2r.Y can differ from
            ' point1r.Y by one; sampling uses point1r's row for the whole span.
            translateMatrix.TransformPoints(myPointsF)

            point1r = myPointsF(0)
            point2r = myPointsF(1)

            ' point1r and point2r are used as pixel coordinates in the bitmap this returns.
            Dim dim_img As Bitmap = ImgRot(alpha)
            ' These are fixed here, so the mask = 2 weights smooth along the line and, in Gaussian
            ' mode, the mask1a = 1 weights combine rows; both values are also written to the CSV.
            mask = 2
            mask1a = 1
            Dim ColumnColors As String = ""
            StatusBarPanel1.Text = "Getting Data (Avr=" & no.ToString & ")"
            ' The columns cover the span from point1r to point2r plus 3 pixels of padding on each
            ' side, so every span column has the three neighbours the 7-tap smoothing needs. Rows
            ' 0 to 2no hold the samples, row 2no+1 the across-line average, 2no+2 the along-line
            ' smoothing and 2no+3 the extremum marks (1 max, -1 min, 0 none). A span of 20 with no
            ' = 2 gives 27 x 9.
            Dim i_type(Math.Abs(point2r.X - point1r.X) + 6, no * 2 + 4) As Integer

            ' Samples rows point1r.Y-no to point1r.Y+no over the padded span; 255 minus the red
            ' channel makes dark pixels large. GetPixel throws if any sample falls outside the
            ' bitmap, so both points need no rows and 3 columns of room inside it.
            For a = 0 - no To no Step +1
                For b = -3 To Math.Abs(point2r.X - point1r.X) + 3 Step +1
                    ct = dim_img.GetPixel(point1r.X + b, point1r.Y + a)
                    i_type(b + 3, (a + no)) = 255 - ct.R
                Next
            Next

            StatusBarPanel1.Text = "Averaging Data"
            For c = 0 To i_type.GetLength(0) - 1 Step +1
                If avr_mode = 1 Then
                    'Mean
                    For d = 0 - no To no Step +1
                        ' Row 2no+1 starts at 0 in a new array, so it can serve as the running
                        ' sum.
                        i_type(c, no * 2 + 1) += i_type(c, d + no)
                    Next
                    ' CInt rounds halves to even: with no = 1 and samples 10, 20 and 40, the sum
                    ' 70 over 3 gives 23.
                    i_type(c, no * 2 + 1) = CInt(i_type(c, no * 2 + 1) / (no * 2 + 1))
                ElseIf avr_mode = 2 Then
                    'Median
                    If no = 0 Then
                        i_type(c, no * 2 + 1) = i_type(c, 0)
                    Else
                        Dim i_type_med(no * 2) As Integer
                        For d = 0 - no To no Step +1
                            i_type_med(d + no) = i_type(c, d + no)
                        Next
                        Array.Sort(i_type_med)
                        ' The window always has 2no+1 entries, an odd count, so the middle element
                        ' at index no is picked: sorted 5, 8, 9, 30, 40 gives 9.
                        If i_type_med.Length Mod 2 = 1 Then
                            i_type(c, no * 2 + 1) = i_type_med(CInt(i_type_med.Length / 2 - 0.5))
                        Else
                            i_type(c, no * 2 + 1) = CInt((i_type_med(CInt(i_type_med.Length / 2 - 1)) + i_type_med(CInt(i_type_med.Length / 2))) / 2)
                        End If
                    End If

                ElseIf avr_mode = 3 Then
                    'Gaussian
                    If mask1a = 2 Then
                        ' Gaussian mode weights the seven rows centred on row no, the row through
                        ' point1r, so it reads rows no-3 to no+3 and needs no of at least 3. Each
                        ' weight set is symmetric and sums to 1, so a uniform column keeps its
                        ' value. mask1a is 1 here, so the next set is the one applied. Any
                        ' avr_mode other than 1, 2 or 3 leaves row 2no+1 at 0.
                        i_type(c, no * 2 + 1) = CInt(0.06896551724137931 * i_type(c, no - 3) + 0.13793103448275862 * i_type(c, no - 2) + 0.1724137931034483 * i_type(c, no - 1) + 0.2413793103448276 * i_type(c, no) + 0.1724137931034483 * i_type(c, no + 1) + 0.13793103448275862 * i_type(c, no + 2) + 0.06896551724137931 * i_type(c, no + 3))
                    ElseIf mask1a = 1 Then
                        i_type(c, no * 2 + 1) = CInt(0.043478260869565216 * i_type(c, no - 3) + 0.08695652173913043 * i_type(c, no - 2) + 0.21739130434782608 * i_type(c, no - 1) + 0.30434782608695654 * i_type(c, no) + 0.21739130434782608 * i_type(c, no + 1) + 0.08695652173913043 * i_type(c, no + 2) + 0.043478260869565216 * i_type(c, no + 3))
                    ElseIf mask1a = 3 Then
                        i_type(c, no * 2 + 1) = CInt(0.08 * i_type(c, no - 3) + 0.08 * i_type(c, no - 2) + 0.2 * i_type(c, no - 1) + 0.28 * i_type(c, no) + 0.2 * i_type(c, no + 1) + 0.08 * i_type(c, no + 2) + 0.08 * i_type(c, no + 3))
                    ElseIf mask1a = 4 Then
                        i_type(c, no * 2 + 1) = CInt(0.07407407407407407 * i_type(c, no - 3) + 0.1111111111111111 * i_type(c, no - 2) + 0.18518518518518517 * i_type(c, no - 1) + 0.25925925925925924 * i_type(c, no) + 0.18518518518518517 * i_type(c, no + 1) + 0.1111111111111111 * i_type(c, no + 2) + 0.07407407407407407 * i_type(c, no + 3))
                    End If
                End If
                ' The averaged profile, tab-separated, is added to TextBox1 when wave is 1.
                ColumnColors += i_type(c, no * 2 + 1).ToString() + Chr(9)

            Next

            If wave = 1 Then TextBox1.Text += ColumnColors + vbCrLf
            ColumnColors = ""
            StatusBarPanel1.Text = "Applying Gaussian Silhouette to Averaged Data"
            ' Only columns 3 to the last minus 3 are smoothed, since each needs three neighbours
            ' on both sides; the padding columns keep 0 in row 2no+2.
            For c = 3 To i_type.GetLength(0) - 4 Step +1
                If mask = 2 Then
                    i_type(c, no * 2 + 2) = CInt(0.06896551724137931 * i_type(c - 3, no * 2 + 1) + 0.13793103448275862 * i_type(c - 2, no * 2 + 1) + 0.1724137931034483 * i_type(c - 1, no * 2 + 1) + 0.2413793103448276 * i_type(c, no * 2 + 1) + 0.1724137931034483 * i_type(c + 1, no * 2 + 1) + 0.13793103448275862 * i_type(c + 2, no * 2 + 1) + 0.06896551724137931 * i_type(c + 3, no * 2 + 1))
                ElseIf mask = 1 Then
                    i_type(c, no * 2 + 2) = CInt(0.043478260869565216 * i_type(c - 3, no * 2 + 1) + 0.08695652173913043 * i_type(c - 2, no * 2 + 1) + 0.21739130434782608 * i_type(c - 1, no * 2 + 1) + 0.30434782608695654 * i_type(c, no * 2 + 1) + 0.21739130434782608 * i_type(c + 1, no * 2 + 1) + 0.08695652173913043 * i_type(c + 2, no * 2 + 1) + 0.043478260869565216 * i_type(c + 3, no * 2 + 1))
                ElseIf mask = 3 Then
                    i_type(c, no * 2 + 2) = CInt(0.08 * i_type(c - 3, no * 2 + 1) + 0.08 * i_type(c - 2, no * 2 + 1) + 0.2 * i_type(c - 1, no * 2 + 1) + 0.28 * i_type(c, no * 2 + 1) + 0.2 * i_type(c + 1, no * 2 + 1) + 0.08 * i_type(c + 2, no * 2 + 1) + 0.08 * i_type(c + 3, no * 2 + 1))
                ElseIf mask = 4 Then
                    i_type(c, no * 2 + 2) = CInt(0.07407407407407407 * i_type(c - 3, no * 2 + 1) + 0.1111111111111111 * i_type(c - 2, no * 2 + 1) + 0.18518518518518517 * i_type(c - 1, no * 2 + 1) + 0.25925925925925924 * i_type(c, no * 2 + 1) + 0.18518518518518517 * i_type(c + 1, no * 2 + 1) + 0.1111111111111111 * i_type(c + 2, no * 2 + 1) + 0.07407407407407407 * i_type(c + 3, no * 2 + 1))
                End If

                ColumnColors += i_type(c, no * 2 + 2).ToString + Chr(9)
            Next

            If wave = 1 Then TextBox1.Text += ColumnColors + vbCrLf

            ' The endpoints are marked green and blue on the rotated image; later marks may paint
            ' over them.
            dim_img.SetPixel(point1r.X, point1r.Y, Color.Green)
            dim_img.SetPixel(point2r.X, point2r.Y, Color.Blue)

            Dim count As Integer
            'Counting Ridges
            StatusBarPanel1.Text = "Counting Ridges"
            count = 0
            ' Scans the smoothed columns for extrema; at either end the outer neighbour is a
            ' padding column holding 0. The image x of column c is point1r.X + c - 3.
            For c4 = 3 To i_type.GetLength(0) - 4 Step +1

                'Local Max and Min search
                If i_type(c4 - 1, no * 2 + 2) < i_type(c4, no * 2 + 2) And i_type(c4, no * 2 + 2) > i_type(c4 + 1, no * 2 + 2) Then
                    'Local Max
                    i_type(c4, no * 2 + 3) = 1
                    dim_img.SetPixel(point1r.X + c4 - 3, point1r.Y, Color.Orange)

                ElseIf i_type(c4 - 1, no * 2 + 2) < i_type(c4, no * 2 + 2) And i_type(c4, no * 2 + 2) = i_type(c4 + 1, no * 2 + 2) Then
                    ' A rise into a flat run: i4 counts equal neighbour pairs from c4, and the
                    ' mark goes to the run's middle, left of centre for even lengths. For example,
                    ' 50,50,50,40 gives i4 = 2 and marks c4+1, while 50,50,40 gives 1, trimmed to
                    ' 0, which marks c4. The value after the run is not compared, so a rising step
                    ' is also marked as a maximum.
                    Dim i4 As Integer = 0
                    For c5 = c4 To i_type.GetLength(0) - 4 Step +1
                        If i_type(c5, no * 2 + 2) = i_type(c5 + 1, no * 2 + 2) Then
                            i4 = i4 + 1
                        Else
                            Exit For
                        End If
                    Next
                    If i4 Mod 2 = 1 Then
                        i4 = i4 - 1
                    End If
                    i_type(CInt(c4 + i4 / 2), no * 2 + 3) = 1
                    dim_img.SetPixel(CInt(point1r.X + c4 + i4 / 2 - 3), point1r.Y, Color.Orange)
                ElseIf i_type(c4 - 1, no * 2 + 2) > i_type(c4, no * 2 + 2) And i_type(c4, no * 2 + 2) < i_type(c4 + 1, no * 2 + 2) Then
                    'Local Min
                    i_type(c4, no * 2 + 3) = -1
                    dim_img.SetPixel(point1r.X + c4 - 3, point1r.Y, Color.Green)
                ElseIf i_type(c4 - 1, no * 2 + 2) > i_type(c4, no * 2 + 2) And i_type(c4, no * 2 + 2) = i_type(c4 + 1, no * 2 + 2) Then
                    ' Works like the maximum case, but i4 starts at 1, so the mark falls right of
                    ' centre for even lengths: 40,40,50 gives i4 = 2 and marks c4+1.
                    Dim i4 As Integer = 1
                    For c5 = c4 To i_type.GetLength(0) - 4 Step +1
                        If i_type(c5, no * 2 + 2) = i_type(c5 + 1, no * 2 + 2) Then
                            i4 = i4 + 1
                        Else
                            Exit For
                        End If
                    Next
                    If i4 Mod 2 = 1 Then
                        i4 = i4 - 1
                    End If
                    i_type(CInt(c4 + i4 / 2), no * 2 + 3) = -1
                    dim_img.SetPixel(CInt(point1r.X + c4 + i4 / 2 - 3), point1r.Y, Color.Green)
                Else
                    ' Columns inside a flat run reach this branch, and a mark already written
                    ' there by the run's first column is kept rather than cleared.
                    If i_type(c4, no * 2 + 3) = 1 Or i_type(c4, no * 2 + 3) = -1 Then
                    Else
                        i_type(c4, no * 2 + 3) = 0
                    End If
                End If
            Next

            ' c2 becomes the first minimum and c3 the last, and only maxima between them are
            ' counted: minima at 5 and 12 with maxima at 8 and 15 give 1. With no minimum both
            ' stay 0, and only column 0, which is never marked, is checked, so the count is 0.
            Dim c2 As Integer = 0
            Dim c3 As Integer = 0
            For ii = 0 To i_type.GetLength(0) - 1 Step +1
                If i_type(ii, no * 2 + 3) = -1 Then
                    c2 = ii
                    Exit For
                End If
            Next

            ' jj runs from minus the last index up to 0, so Math.Abs(jj) walks the columns from
            ' right to left.
            For jj = 0 - (i_type.GetLength(0) - 1) To 0 Step +1
                If i_type(Math.Abs(jj), no * 2 + 3) = -1 Then
                    c3 = Math.Abs(jj)
                    Exit For
                End If
            Next

            For c6 = c2 To c3 Step +1
                If i_type(c6, no * 2 + 3) = 1 Then
                    count = count + 1
                    ' Counted maxima turn red on the rotated image.
                    dim_img.SetPixel(point1r.X + c6 - 3, point1r.Y, Color.Red)
                End If
            Next

            ' Each column gets 5x5 cells: rows of samples, bands for the averaged and smoothed
            ' profiles, a line plot of the smoothed profile, and tinted centre lines at marked
            ' columns.
            Dim img_chart As New Bitmap(i_type.GetLength(0) * 5, 336)
            Dim g2 As Graphics = Graphics.FromImage(img_chart)
            Dim aPen_black As Pen = New Pen(Color.Black, 1.0F)
            Dim aPen_blue As Pen = New Pen(Color.Blue, 1.0F)
            Dim myPointsF4 As Point() = New Point(3) {New Point(0, 0), New Point(0, img_chart.Height), New Point(img_chart.Width, img_chart.Height), New Point(img_chart.Width, 0)}
            g2.FillPolygon(Brushes.White, myPointsF4)
            For c1 = 0 To i_type.GetLength(0) - 1 Step +1
                For c2 = 0 To no * 2 Step +1
                    ' Reversing the 255-minus step restores the original grey. The sample cells
                    ' need 10*no+4 to stay below 336, so no can be at most 33.
                    Dim px As Integer = Math.Abs(i_type(c1, c2) - 255)
                    For i = 0 To 4 Step +1
                        For j = 0 To 4 Step +1
                            img_chart.SetPixel(c1 * 5 + i, c2 * 5 + j, Color.FromArgb(px, px, px))
                        Next
                    Next
                Next

                ' Rows 8-10 and 12-14 (y 40-74) are painted after the sample cells, so with no of
                ' 4 or more they cover some sample rows.
                For i4 = 8 To 10 Step +1
                    'NF----------------------------
                    Dim px As Integer = Math.Abs(i_type(c1, no * 2 + 1) - 255)
                    For i = 0 To 4 Step +1
                        For j = 0 To 4 Step +1
                            img_chart.SetPixel(c1 * 5 + i, i4 * 5 + j, Color.FromArgb(px, px, px))
                        Next
                    Next
                    '------------------------------------
                Next

                For i4 = 12 To 14 Step +1
                    'NS----------------------------
                    Dim px As Integer = Math.Abs(i_type(c1, no * 2 + 2) - 255)
                    For i = 0 To 4 Step +1
                        For j = 0 To 4 Step +1
                            img_chart.SetPixel(c1 * 5 + i, i4 * 5 + j, Color.FromArgb(px, px, px))
                        Next
                    Next
                    '------------------------------------
                Next

                If c1 > 2 And c1 < i_type.GetLength(0) - 4 Then
                    ' Draws the smoothed value (0-255) upward from the bottom edge between
                    ' neighbouring cell centres; every joined column has been smoothed.
                    g2.DrawLine(aPen_black, (c1 * 5) + 2, img_chart.Height - 1 - i_type(c1, no * 2 + 2), (c1 + 1) * 5 + 2, img_chart.Height - 1 - i_type(c1 + 1, no * 2 + 2))
                End If
                ' At marked columns the red channel of the centre pixel column is kept as red for
                ' maxima and moved to green for minima.
                If i_type(c1, no * 2 + 3) = 1 Then
                    For c2 = 0 To img_chart.Height - 1 Step +1
                        Dim px As Integer = img_chart.GetPixel(c1 * 5 + 2, c2).R
                        img_chart.SetPixel(c1 * 5 + 2, c2, Color.FromArgb(px, 0, 0))
                    Next
                ElseIf i_type(c1, no * 2 + 3) = -1 Then
                    For c2 = 0 To img_chart.Height - 1 Step +1
                        Dim px As Integer = img_chart.GetPixel(c1 * 5 + 2, c2).R
                        img_chart.SetPixel(c1 * 5 + 2, c2, Color.FromArgb(0, px, 0))
                    Next
                End If
            Next
            StatusBarPanel1.Text = "U or R?"
            Dim hand As String = ""
            Dim finger As String = ""
            Dim uorr_symbol As String = ""
            ' The sixth-last and fifth-last characters of name give the hand (R or L) and the
            ' finger digit (1-5); together they are also the second CSV field.
            If name(name.Length() - 6) = "R" Then
                hand += "Right"
            ElseIf name(name.Length() - 6) = "L" Then
                hand += "Left"
            End If

            If name(name.Length() - 5) = "1" Then
                finger += "Thumb"
            ElseIf name(name.Length() - 5) = "2" Then
                finger += "Index"
            ElseIf name(name.Length() - 5) = "3" Then
                finger += "Middle"
            ElseIf name(name.Length() - 5) = "4" Then
                finger += "Ring"
            ElseIf name(name.Length() - 5) = "5" Then
                finger += "Pinky"
            End If
            ' For a right hand, a second point left of the first gives U and adds the CLeft
            ' number; otherwise the result is R and the CRight number. A left hand swaps these.
            ' Empty, non-numeric or zero boxes add nothing, and Int drops the fraction, so 3.7
            ' adds 3. A hand code other than R or L leaves the symbol empty and adds nothing.
            If hand = "Right" Then
                If point1.X > point2.X Then
                    uorr_symbol += "U"
                    If Val(CLeft.Text) = 0 Or CLeft.Text = "" Then
                    Else
                        count = count + Int(Val(CLeft.Text))
                    End If

                Else
                    uorr_symbol += "R"
                    If Val(CRight.Text) = 0 Or CRight.Text = "" Then

                    Else
                        count = count + Int(Val(CRight.Text))
                    End If
                End If
            ElseIf hand = "Left" Then
                If point1.X > point2.X Then
                    uorr_symbol += "R"
                    If Val(CRight.Text) = 0 Or CRight.Text = "" Then

                    Else
                        count = count + Int(Val(CRight.Text))
                    End If
                Else
                    uorr_symbol += "U"
                    If Val(CLeft.Text) = 0 Or CLeft.Text = "" Then

                    Else
                        count = count + Int(Val(CLeft.Text))
                    End If
                End If
            End If

            If out_rot_img = True Then
                dim_img.Save(name + "_r_" + uorr_symbol + ".png", ImageFormat.Png)
            End If
            ' dim_img is disposed whether or not it was saved, and the chart is handled the same
            ' way below.
            dim_img.Dispose()
            If out_debug_img = True Then
                img_chart.Save(name + "_w_" + uorr_symbol + ".png", ImageFormat.Png)
            End If
            g2.Dispose()
            aPen_black.Dispose()
            aPen_blue.Dispose()
            img_chart.Dispose()

            ' Each pair writes one row: seven characters starting 14 from the end of name, the
            ' hand/finger code, the symbol, the count, both original points, then no, avr_mode,
            ' mask and mask1a. The file is appended to, or created, in the working directory, and
            ' its name uses day, month and year without zero padding.
            outln += name.Substring(name.Length - 14, 7) & ","
            outln += name.Substring(name.Length - 6, 2) & ","
            outln += uorr_symbol & "," & count.ToString + "," & point1.X.ToString() & "," & point1.Y.ToString() & ","
            outln += point2.X.ToString() + "," + point2.Y.ToString() + "," + no.ToString() + "," + avr_mode.ToString() + "," + mask.ToString() + "," + mask1a.ToString()
            Dim sw As New System.IO.StreamWriter("count_" + Date.Today.Day.ToString + "-" + Date.Today.Month.ToString + "-" + Date.Today.Year.ToString + ".csv", True)
            sw.WriteLine(outln)
            sw.Close()
            outln = ""
            outln += name.Substring(name.Length - 14, 7) & ","
            outln += name.Substring(name.Length - 6, 2) & ","
            If uorr_symbol = "R" Then
                outln += "U,"
            Else
                outln += "R,"
            End If
            outln += "0,-1,-1,"
            outln += "-1,-1," + no.ToString() + "," + avr_mode.ToString() + "," + mask.ToString() + "," + mask1a.ToString()

        Next

        ' pclick returns to 0 once the pair has been measured.
        pclick = 0
        g.Dispose()
        aPen.Dispose()
        out_img.Dispose()

        StatusBarPanel1.Text = "Ready"

        ' The elapsed wall time of the whole call, file writes included, goes to a separate dated
        ' CSV keyed by the same two name fields.
        time_e = Now()

        Dim tr_time As TimeSpan
        tr_time = time_e.Subtract(time_s)
        Dim outln_time As String
        outln_time = name.Substring(name.Length - 14, 7) + "," + name.Substring(name.Length - 6, 2) + "," + tr_time.ToString()
        Dim sw2 As New System.IO.StreamWriter("time_countr_" + Date.Today.Day.ToString + "-" + Date.Today.Month.ToString + "-" + Date.Today.Year.ToString + ".csv", True)
        sw2.WriteLine(outln_time)
        sw2.Close()

    End Function
End Class
