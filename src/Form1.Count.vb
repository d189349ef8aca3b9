' Counts the dark ridges crossed by the straight line from each core point to its delta point. For
' each pair the image is turned so that line runs along +X, and a band of rows around it is
' sampled. The band is collapsed to one profile, smoothed and scanned for peaks and valleys. Peaks
' between the first and last valley give the count, which the CLeft or CRight box can adjust; the
' result is appended to a dated CSV file and to TextBox1. One array, bpxx2d, holds all working
' data: rows 0..2*no hold samples, and the next three rows hold the averaged profile, the smoothed
' profile and the peak/valley markers. The fields cores, deltas, no, avr_mode, wave and the output
' flags must be set beforehand, and the handler overwrites point1, point2, point1r, point2r, mask,
' mask1a and pclick.
Imports System
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Counting"


#Region "Basic Ridge Count"
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim i As Integer
        Dim j As Integer
        Dim c As Integer
        Dim g As Graphics
        Dim a1, b1, dis As Double
        Dim k As Double
        Dim myBitmap As Bitmap
        Dim myPen2 As Pen

        ' Work starts only when an image is open and the field p equals 5; a cores(0).X of -1
        ' means no core has been placed.
        If opened = False Then Exit Sub
        If p <> 5 Then Exit Sub
        If cores(0).X = -1 Then MsgBox("Cores and Deltas not defined") : Exit Sub

        ' CInt throws if the combo text is not numeric. ccore is the number of passes: 1 core with
        ' 1 delta gives 1, 1 core with 2 deltas pairs that core with each delta, and 2 cores with
        ' 2 deltas pair them by index. Any other combination leaves ccore at 1 and assigns neither
        ' point1 nor point2 in the loop.
        Dim numcore As Integer = CInt(ComboBox1.Text)
        Dim numdelta As Integer = CInt(ComboBox2.Text)
        Dim ccore As Integer = 1
        If numcore = 1 And numdelta = 1 Then
            ccore = 1
        ElseIf numcore = 1 And numdelta = 2 Then
            ccore = 2
        ElseIf numcore = 2 And numdelta = 2 Then
            ccore = 2
        End If

        ' This loop variable p is a new local that hides the field p tested above; it numbers the
        ' passes 1..ccore for the status text.
        For p As Integer = 1 To ccore
            If numcore = 1 And numdelta = 1 Then
                point1 = cores(0)
                point2 = deltas(0)
            ElseIf numcore = 1 And numdelta = 2 Then
                If p = 1 Then
                    point1 = cores(0)
                    point2 = deltas(0)
                ElseIf p = 2 Then
                    point1 = cores(0)
                    point2 = deltas(1)
                End If
            ElseIf numcore = 2 And numdelta = 2 Then
                If p = 1 Then
                    point1 = cores(0)
                    point2 = deltas(0)
                ElseIf p = 2 Then
                    point1 = cores(1)
                    point2 = deltas(1)
                End If
            End If

            ' myBitmap only serves as the surface for the core-delta lines and as the source of
            ' the rotation centre; samples are read from imageRotated.
            myBitmap = norm_img.Clone

            g = Graphics.FromImage(myBitmap)

            myPen2 = New Pen(Color.Red, 1)

            c = 0

            ' Runs exactly once; its body is one full pass for the current pair.
            For mask1 As Integer = 1 To 1

                StatusBarPanel1.Text = "Calculating Angle (" + p.ToString + "/" + ccore.ToString + ")"

                ' k is the direction from point1 to point2 in degrees, measured clockwise from +X
                ' with Y pointing down, in 0..360. Example: point1 (0,0) and point2 (3,4) give a1
                ' 3, b1 4 and dis 5, and acos(0.6) is 53.13 degrees. Points that share an X or a Y
                ' fall in the branch whose result is then 0, 90, 180 or 270.
                If point1.X > point2.X And point1.Y >= point2.Y Then
                    a1 = Math.Abs(point1.X - point2.X)
                    b1 = Math.Abs(point1.Y - point2.Y)
                    dis = Math.Sqrt(a1 * a1 + b1 * b1)
                    k = Math.Acos(a1 / dis)
                    k = k * (180 / Math.PI) + 180
                ElseIf point1.X <= point2.X And point1.Y > point2.Y Then
                    a1 = Math.Abs(point1.Y - point2.Y)
                    b1 = Math.Abs(point1.X - point2.X)
                    dis = Math.Sqrt(a1 * a1 + b1 * b1)
                    k = Math.Acos(a1 / dis)
                    k = k * (180 / Math.PI) + 270
                ElseIf point1.X >= point2.X And point1.Y < point2.Y Then
                    a1 = Math.Abs(point1.Y - point2.Y)
                    b1 = Math.Abs(point1.X - point2.X)
                    dis = Math.Sqrt(a1 * a1 + b1 * b1)
                    k = Math.Acos(a1 / dis)
                    k = k * (180 / Math.PI) + 90
                ElseIf point1.X < point2.X And point1.Y <= point2.Y Then
                    a1 = Math.Abs(point1.X - point2.X)
                    b1 = Math.Abs(point1.Y - point2.Y)
                    dis = Math.Sqrt(a1 * a1 + b1 * b1)
                    k = Math.Acos(a1 / dis)
                    k = k * (180 / Math.PI)
                End If

                ' k keeps its earlier value, or 0 on the first pass, when point1 equals point2,
                ' because none of the four tests above matches; that also keeps a zero dis out of
                ' Acos.
                StatusBarPanel1.Text = "Rotating Image (" + p.ToString + "/" + ccore.ToString + ")" + """"

                Dim cx As Double = myBitmap.Width / 2
                Dim cy As Double = myBitmap.Height / 2

                ' Rotating by -k about the bitmap centre carries direction k onto +X, so point2r
                ' lands on about the same row as point1r and to its right. Their horizontal gap is
                ' close to dis.
                Dim mx As New Matrix
                mx.RotateAt(-k, New PointF(CType(cx, Single), CType(cy, Single)))
                Dim pts2(1) As Point
                pts2(0) = point1
                pts2(1) = point2
                mx.TransformPoints(pts2)
                point1r = pts2(0)
                point2r = pts2(1)


                ' point1r and point2r index into this image, so ImgRot(k) must turn it the same
                ' way as mx for the samples to follow the core-delta line.
                Dim imageRotated As Bitmap = CType(ImgRot(k), Bitmap)

                Dim i_min, i_max As Integer

                ' The along-line weight set (mask) and the across-line set used by avr_mode 3
                ' (mask1a) are fixed here on every pass, replacing any earlier values; both go
                ' into the log row.
                mask = 2
                mask1a = 1

                Dim bpx_string1 As String = ""

                Dim bpxx2d(,) As Integer


                StatusBarPanel1.Text = "Getting Data (Avr=" + no.ToString + ") (" + p.ToString + "/" + ccore.ToString + ")"

                ' ReDim bounds are inclusive. With L = |point2r.X - point1r.X|, columns run
                ' 0..L+6, which is L+1 on the line plus 3 on each side; L = 40 gives 47 columns.
                ' Rows 0..2*no hold samples, 2*no+1 the average, 2*no+2 the smoothed profile and
                ' 2*no+3 the markers. ReDim zero-fills them, and the sums below rely on that.
                ReDim bpxx2d(Math.Abs(point2r.X - point1r.X) + 6, no * 2 + 4)

                ' j is the offset across the line and i the offset along it; array column i+3 maps
                ' to image x point1r.X+i.
                For j = -no To no ' shiru
                    For i = -3 To Math.Abs(point2r.X - point1r.X) + 3 ' dolgota
                        ' The value is inverted with 255 - R so dark ridges become peaks. Only the
                        ' red channel is read, so a grey image is expected. Every sample must lie
                        ' inside imageRotated or GetPixel throws. That needs no rows of margin
                        ' above and below, 3 columns left of point1r and 3 right of point2r.
                        bpxx2d(i + 3, j + no) = 255 - imageRotated.GetPixel(point1r.X + i, point1r.Y + j).R
                    Next
                Next


                StatusBarPanel1.Text = "Averaging Data (" + p.ToString + "/" + ccore.ToString + ")"

                ' Collapses each column's 2*no+1 samples into row 2*no+1. An avr_mode other than
                ' 1, 2 or 3 leaves that row at 0.
                For x As Integer = 0 To bpxx2d.GetLength(0) - 1
                    If avr_mode = 1 Then
                        ' Example: no = 2 with samples 10, 20, 30, 40, 51 sums to 151, and 151/5 =
                        ' 30.2 is stored as 30.
                        For yz As Integer = -no To no
                            bpxx2d(x, no * 2 + 1) += bpxx2d(x, yz + no)
                        Next
                        ' The divisor is no*2+1, the number of rows summed. Assigning the
                        ' Double to an Integer rounds it.
                        bpxx2d(x, no * 2 + 1) = bpxx2d(x, no * 2 + 1) / (no * 2 + 1)

                    ElseIf avr_mode = 2 Then
                        If no = 0 Then
                            bpxx2d(x, no * 2 + 1) = bpxx2d(x, 0)
                        Else
                            ' z holds 2*no+1 values. For an odd length, (Length/2) - 0.5 is the
                            ' exact middle index: no = 2 gives 5/2 - 0.5 = 2, the median of the
                            ' five sorted values.
                            Dim z(no * 2) As Integer
                            For yz As Integer = -no To no
                                z(yz + no) = bpxx2d(x, yz + no)
                            Next
                            Array.Sort(z)
                            If z.Length Mod 2 = 1 Then
                                bpxx2d(x, no * 2 + 1) = z((z.Length / 2) - 0.5)
                            Else
                                bpxx2d(x, no * 2 + 1) = (z((z.Length / 2) - 1) + z(z.Length / 2)) / 2
                            End If
                        End If
                    ElseIf avr_mode = 3 Then
                        ' Weights the seven rows no-3..no+3 around the centre row, so this mode
                        ' needs no of at least 3 or an index goes negative. Each weight set is
                        ' symmetric and sums to 1, so results stay within 0..255.
                        If mask1a = 2 Then
                            bpxx2d(x, no * 2 + 1) = (bpxx2d(x, no - 3) * 0.06896551724137931) + (bpxx2d(x, no - 2) * 0.13793103448275862) + (bpxx2d(x, no - 1) * 0.1724137931034483) + (bpxx2d(x, no) * 0.2413793103448276) + (bpxx2d(x, no + 1) * 0.1724137931034483) + (bpxx2d(x, no + 2) * 0.13793103448275862) + (bpxx2d(x, no + 3) * 0.06896551724137931)
                        ElseIf mask1a = 1 Then
                            bpxx2d(x, no * 2 + 1) = (bpxx2d(x, no - 3) * 0.043478260869565216) + (bpxx2d(x, no - 2) * 0.08695652173913043) + (bpxx2d(x, no - 1) * 0.21739130434782608) + (bpxx2d(x, no) * 0.30434782608695654) + (bpxx2d(x, no + 1) * 0.21739130434782608) + (bpxx2d(x, no + 2) * 0.08695652173913043) + (bpxx2d(x, no + 3) * 0.043478260869565216)
                        ElseIf mask1a = 3 Then
                            bpxx2d(x, no * 2 + 1) = (bpxx2d(x, no - 3) * 0.08) + (bpxx2d(x, no - 2) * 0.08) + (bpxx2d(x, no - 1) * 0.2) + (bpxx2d(x, no) * 0.28) + (bpxx2d(x, no + 1) * 0.2) + (bpxx2d(x, no + 2) * 0.08) + (bpxx2d(x, no + 3) * 0.08)
                        ElseIf mask1a = 4 Then
                            bpxx2d(x, no * 2 + 1) = (bpxx2d(x, no - 3) * 0.07407407407407407) + (bpxx2d(x, no - 2) * 0.1111111111111111) + (bpxx2d(x, no - 1) * 0.18518518518518517) + (bpxx2d(x, no) * 0.25925925925925924) + (bpxx2d(x, no + 1) * 0.18518518518518517) + (bpxx2d(x, no + 2) * 0.1111111111111111) + (bpxx2d(x, no + 3) * 0.07407407407407407)
                        End If
                    End If

                    ' Each column's averaged value is appended tab-separated; with wave = 1 the
                    ' whole row becomes one line of TextBox1.
                    bpx_string1 = bpx_string1 & bpxx2d(x, no * 2 + 1).ToString & ControlChars.Tab
                Next
                If wave = 1 Then
                    TextBox1.Text = TextBox1.Text & bpx_string1 & ControlChars.NewLine
                End If

                bpx_string1 = ""

                StatusBarPanel1.Text = "Applying Gaussian Silhouette to Averaged Data (" + mask.ToString + ") (" + p.ToString + "/" + ccore.ToString + ")"


                ' Smooths the averaged row along the line with the seven-tap set chosen by mask.
                ' Only columns 3..L+3, the span from point1r to point2r, are filtered. The
                ' 3-column margins supply the i-3 and i+3 neighbours and themselves stay 0 in row
                ' 2*no+2.
                For i = 3 To bpxx2d.GetLength(0) - 4
                    If mask = 2 Then
                        bpxx2d(i, no * 2 + 2) = (bpxx2d(i - 3, no * 2 + 1) * 0.06896551724137931) + (bpxx2d(i - 2, no * 2 + 1) * 0.13793103448275862) + (bpxx2d(i - 1, no * 2 + 1) * 0.1724137931034483) + (bpxx2d(i, no * 2 + 1) * 0.2413793103448276) + (bpxx2d(i + 1, no * 2 + 1) * 0.1724137931034483) + (bpxx2d(i + 2, no * 2 + 1) * 0.13793103448275862) + (bpxx2d(i + 3, no * 2 + 1) * 0.06896551724137931)
                    ElseIf mask = 1 Then
                        bpxx2d(i, no * 2 + 2) = (bpxx2d(i - 3, no * 2 + 1) * 0.043478260869565216) + (bpxx2d(i - 2, no * 2 + 1) * 0.08695652173913043) + (bpxx2d(i - 1, no * 2 + 1) * 0.21739130434782608) + (bpxx2d(i, no * 2 + 1) * 0.30434782608695654) + (bpxx2d(i + 1, no * 2 + 1) * 0.21739130434782608) + (bpxx2d(i + 2, no * 2 + 1) * 0.08695652173913043) + (bpxx2d(i + 3, no * 2 + 1) * 0.043478260869565216)
                    ElseIf mask = 3 Then
                        bpxx2d(i, no * 2 + 2) = (bpxx2d(i - 3, no * 2 + 1) * 0.08) + (bpxx2d(i - 2, no * 2 + 1) * 0.08) + (bpxx2d(i - 1, no * 2 + 1) * 0.2) + (bpxx2d(i, no * 2 + 1) * 0.28) + (bpxx2d(i + 1, no * 2 + 1) * 0.2) + (bpxx2d(i + 2, no * 2 + 1) * 0.08) + (bpxx2d(i + 3, no * 2 + 1) * 0.08)
                    ElseIf mask = 4 Then
                        bpxx2d(i, no * 2 + 2) = (bpxx2d(i - 3, no * 2 + 1) * 0.07407407407407407) + (bpxx2d(i - 2, no * 2 + 1) * 0.1111111111111111) + (bpxx2d(i - 1, no * 2 + 1) * 0.18518518518518517) + (bpxx2d(i, no * 2 + 1) * 0.25925925925925924) + (bpxx2d(i + 1, no * 2 + 1) * 0.18518518518518517) + (bpxx2d(i + 2, no * 2 + 1) * 0.1111111111111111) + (bpxx2d(i + 3, no * 2 + 1) * 0.07407407407407407)
                    End If

                    bpx_string1 = bpx_string1 & bpxx2d(i, no * 2 + 2).ToString & ControlChars.Tab
                Next
                If wave = 1 Then TextBox1.Text = TextBox1.Text & bpx_string1 & ControlChars.NewLine

                ' Marks the endpoints on imageRotated; the marker pass below may recolour pixels
                ' on the same row.
                imageRotated.SetPixel(point1r.X, point1r.Y, Color.Green)
                imageRotated.SetPixel(point2r.X, point2r.Y, Color.Blue)


                StatusBarPanel1.Text = "Counting Ridges (" + p.ToString + "/" + ccore.ToString + ")"


                c = 0

                ' A strict local maximum gets 1 and an orange pixel; a strict minimum gets -1 and
                ' a green pixel. Pixel x is point1r.X + i - 3 because column 3 is point1r.
                For i = 3 To bpxx2d.GetLength(0) - 4
                    If bpxx2d(i - 1, no * 2 + 2) < bpxx2d(i, no * 2 + 2) And bpxx2d(i, no * 2 + 2) > bpxx2d(i + 1, no * 2 + 2) Then
                        bpxx2d(i, no * 2 + 3) = 1
                        imageRotated.SetPixel(point1r.X + i - 3, point1r.Y, Color.Orange)
                        'max
                    ElseIf bpxx2d(i - 1, no * 2 + 2) < bpxx2d(i, no * 2 + 2) And bpxx2d(i, no * 2 + 2) = bpxx2d(i + 1, no * 2 + 2) Then
                        'max
                        Dim width As Integer = 0
                        ' Counts the following columns that equal column i. For 5, 8, 8, 8, 4 with
                        ' i on the first 8, width is 2 and the middle 8 at i+1 is marked. For 5,
                        ' 8, 8, 4, width 1 is cut to 0 and the first 8 is marked.
                        For yyy As Integer = i To bpxx2d.GetLength(0) - 4
                            If bpxx2d(yyy, no * 2 + 2) = bpxx2d(yyy + 1, no * 2 + 2) Then
                                width = width + 1
                            Else
                                Exit For
                            End If
                        Next
                        If width Mod 2 = 1 Then width = width - 1
                        bpxx2d(i + (width / 2), no * 2 + 3) = 1
                        imageRotated.SetPixel(point1r.X + i + (width / 2) - 3, point1r.Y, Color.Orange)
                    ElseIf bpxx2d(i - 1, no * 2 + 2) > bpxx2d(i, no * 2 + 2) And bpxx2d(i, no * 2 + 2) < bpxx2d(i + 1, no * 2 + 2) Then
                        bpxx2d(i, no * 2 + 3) = -1
                        imageRotated.SetPixel(point1r.X + i - 3, point1r.Y, Color.Green)
                        'min
                    ElseIf bpxx2d(i - 1, no * 2 + 2) > bpxx2d(i, no * 2 + 2) And bpxx2d(i, no * 2 + 2) = bpxx2d(i + 1, no * 2 + 2) Then
                        'min
                        Dim width As Integer = 1
                        ' width starts at 1 here, so a minimum plateau is marked differently. For
                        ' 9, 4, 4, 7, width is 2 and the second 4 at i+1 is marked. For 9, 4, 4,
                        ' 4, 7, width 3 is cut to 2 and the middle 4 is marked.
                        For yyy As Integer = i To bpxx2d.GetLength(0) - 4
                            If bpxx2d(yyy, no * 2 + 2) = bpxx2d(yyy + 1, no * 2 + 2) Then
                                width = width + 1
                            Else
                                Exit For
                            End If
                        Next
                        If width Mod 2 = 1 Then width = width - 1
                        bpxx2d(i + (width / 2), no * 2 + 3) = -1
                        imageRotated.SetPixel(point1r.X + i + (width / 2) - 3, point1r.Y, Color.Green)
                    ElseIf bpxx2d(i, no * 2 + 3) = -1 Or bpxx2d(i, no * 2 + 3) = 1 Then
                    Else
                        ' Only reached for unmarked columns. A plateau mark placed ahead of i
                        ' matches none of the four patterns, because its neighbours are equal, so
                        ' the empty branch above keeps it instead of resetting it.
                        bpxx2d(i, no * 2 + 3) = 0
                    End If
                Next

                ' i_min becomes the first column marked -1 and i_max the last. The second loop
                ' walks nnn from -(n-1) up to 0, so Math.Abs(nnn) scans from the right end back to
                ' 0.
                i_max = 0 : i_min = 0

                For nnn As Integer = 0 To bpxx2d.GetLength(0) - 1
                    If bpxx2d(nnn, no * 2 + 3) = -1 Then
                        i_min = nnn
                        Exit For
                    End If
                Next

                For nnn As Integer = -bpxx2d.GetLength(0) + 1 To 0
                    If bpxx2d(Math.Abs(nnn), no * 2 + 3) = -1 Then
                        i_max = Math.Abs(nnn)
                        Exit For
                    End If
                Next

                j = 0

                ' c counts maxima between the first and last minimum, leaving out peaks outside
                ' the outer valleys. Minima at 5, 12, 20 and maxima at 3, 8, 15, 23 give c = 2.
                ' With no minima both bounds stay 0, and column 0 is never marked, so c = 0.
                For nnn As Integer = i_min To i_max
                    If bpxx2d(nnn, no * 2 + 3) = 1 Then
                        c = c + 1
                    End If
                Next

                ' Diagnostic picture, 5 pixels per column and 336 high. Raw sample rows form 5x5
                ' grey cells from the top, the averaged profile fills cell rows 8..10 and the
                ' smoothed one 12..14. A curve of the smoothed profile and coloured stripes at
                ' marked columns follow.
                Dim b_p As New Bitmap(bpxx2d.GetLength(0) * 5, 336)
                Dim g2 As Graphics
                Dim base_black, base_blue As Pen

                g2 = Graphics.FromImage(b_p)

                base_black = New Pen(Color.Black, 1)
                base_blue = New Pen(Color.Blue, 1)

                Dim points As Object
                points = New Point() {New Point(0, 0), New Point(0, b_p.Height), New Point(b_p.Width, b_p.Height), New Point(b_p.Width, 0)}

                g2.FillPolygon(Brushes.White, points)

                For xxx As Integer = 0 To bpxx2d.GetLength(0) - 1
                    For yyy As Integer = 0 To no * 2

                        ' 255 minus the stored value restores the original red level, so light
                        ' pixels stay light. With no of 4 or more, the raw rows reach cell row 8
                        ' and the bands drawn next paint over them.
                        j = Math.Abs(bpxx2d(xxx, yyy) - 255)

                        For xxs As Integer = 0 To 4
                            For yys As Integer = 0 To 4

                                b_p.SetPixel(xxx * 5 + xxs, yyy * 5 + yys, Color.FromArgb(j, j, j))
                            Next
                        Next
                    Next

                    For yyy As Integer = 8 To 10

                        j = Math.Abs(bpxx2d(xxx, no * 2 + 1) - 255)

                        For xxs As Integer = 0 To 4
                            For yys As Integer = 0 To 4

                                b_p.SetPixel(xxx * 5 + xxs, yyy * 5 + yys, Color.FromArgb(j, j, j))
                            Next
                        Next
                    Next

                    For yyy As Integer = 12 To 14

                        j = Math.Abs(bpxx2d(xxx, no * 2 + 2) - 255)

                        For xxs As Integer = 0 To 4
                            For yys As Integer = 0 To 4

                                b_p.SetPixel(xxx * 5 + xxs, yyy * 5 + yys, Color.FromArgb(j, j, j))
                            Next
                        Next
                    Next

                    If xxx > 2 And xxx < bpxx2d.GetLength(0) - 4 Then
                        ' Plots y = Height - 1 - value, so values 0..255 land on pixel rows 335 up
                        ' to 80, below the bands, which end at row 74.
                        g2.DrawLine(base_black, xxx * 5 + 2, b_p.Height - 1 - bpxx2d(xxx, no * 2 + 2), (xxx + 1) * 5 + 2, b_p.Height - 1 - bpxx2d(xxx + 1, no * 2 + 2))
                    End If

                    ' At a marked column, the centre pixel column turns its red level into pure
                    ' red for a maximum or pure green for a minimum; white becomes full red or
                    ' green, and black stays black.
                    If bpxx2d(xxx, no * 2 + 3) = 1 Then
                        For yyy As Integer = 0 To b_p.Height - 1
                            Dim correct As Integer
                            Dim dd As Color = b_p.GetPixel(xxx * 5 + 2, yyy)
                            correct = dd.R
                            b_p.SetPixel(xxx * 5 + 2, yyy, Color.FromArgb(correct, 0, 0))
                        Next
                    ElseIf bpxx2d(xxx, no * 2 + 3) = -1 Then
                        For yyy As Integer = 0 To b_p.Height - 1
                            Dim correct As Integer
                            Dim dd As Color = b_p.GetPixel(xxx * 5 + 2, yyy)
                            correct = dd.R
                            b_p.SetPixel(xxx * 5 + 2, yyy, Color.FromArgb(0, correct, 0))
                        Next
                    End If
                Next

                StatusBarPanel1.Text = "U or R? (" + p.ToString + "/" + ccore.ToString + ")"

                Dim hand As String = ""
                Dim finger As String = ""
                Dim uorr_symbol As String = ""

                Dim img_name As String = ""

                ' In batch mode the current file name comes from file_names, at the index shown in
                ' StatusBarPanel9.
                If batch = True Then
                    img_name = file_names(Val(StatusBarPanel9.Text))
                Else
                    img_name = OpenFileDialog1.FileName
                End If


                ' The name is read as ending in a hand letter, a finger digit and a four-character
                ' extension: for a name ending R2.png, Length-6 is R and Length-5 is 2. A name
                ' shorter than 6 characters throws here.
                If StrComp(img_name.Chars(img_name.Length - 6), "R") = 0 Then
                    hand = "Right"
                ElseIf StrComp(img_name.Chars(img_name.Length - 6), "L") = 0 Then
                    hand = "Left"
                End If

                If StrComp(img_name.Chars(img_name.Length - 5), "1") = 0 Then
                    finger = "Thumb"
                ElseIf StrComp(img_name.Chars(img_name.Length - 5), "2") = 0 Then
                    finger = "Index"
                ElseIf StrComp(img_name.Chars(img_name.Length - 5), "3") = 0 Then
                    finger = "Middle"
                ElseIf StrComp(img_name.Chars(img_name.Length - 5), "4") = 0 Then
                    finger = "Ring"
                ElseIf StrComp(img_name.Chars(img_name.Length - 5), "5") = 0 Then
                    finger = "Pinky"
                End If

                ' The symbol depends on the hand and on whether the core lies right of the delta
                ' in the unrotated image: a right hand gives U, a left hand gives R. The matching
                ' CLeft or CRight box adds Int of its Val to c; blank or 0 adds nothing. Any other
                ' hand leaves the symbol empty and c unchanged.
                If StrComp(hand, "Right") = 0 Then
                    If point1.X > point2.X Then
                        uorr_symbol = "U"
                        If Val(CLeft.Text) = 0 Or StrComp(CLeft.Text, "") = 0 Then
                        Else
                            c = c + Int(Val(CLeft.Text))
                        End If
                    Else
                        uorr_symbol = "R"
                        If Val(CRight.Text) = 0 Or StrComp(CRight.Text, "") = 0 Then
                        Else
                            c = c + Int(Val(CRight.Text))
                        End If
                    End If
                ElseIf StrComp(hand, "Left") = 0 Then
                    If point1.X > point2.X Then
                        uorr_symbol = "R"

                        If Val(CRight.Text) = 0 Or StrComp(CRight.Text, "") = 0 Then
                        Else
                            c = c + Int(Val(CRight.Text))
                        End If

                    Else
                        uorr_symbol = "U"

                        If Val(CLeft.Text) = 0 Or StrComp(CLeft.Text, "") = 0 Then
                        Else
                            c = c + Int(Val(CLeft.Text))
                        End If

                    End If
                End If

                Dim log_string As String = ""

                ' Output names extend the full image path, so the files are written next to the
                ' image.
                If out_rot_img = True Then
                    imageRotated.Save(img_name + "_r_" + uorr_symbol + ".png", Imaging.ImageFormat.Png)
                End If
                imageRotated.Dispose()

                If out_debug_img = True Then
                    b_p.Save(img_name + "_w_" + uorr_symbol + ".png", Imaging.ImageFormat.Png)
                End If
                g2.Dispose()
                base_black.Dispose()
                base_blue.Dispose()
                b_p.Dispose()

                ' Row fields: 7 characters ending 8 from the name's end, the hand letter and
                ' finger digit, symbol, count, both unrotated points, no, avr_mode, mask, mask1a.
                ' Names shorter than 14 characters make Substring throw.
                log_string = log_string + img_name.Substring(img_name.Length - 14, 7) + ","
                log_string = log_string + img_name.Substring(img_name.Length - 6, 2) + ","
                log_string = log_string + uorr_symbol + "," + c.ToString + "," + point1.X.ToString + "," + point1.Y.ToString + ","
                log_string = log_string + point2.X.ToString + "," + point2.Y.ToString + "," + no.ToString + "," + avr_mode.ToString + "," + mask.ToString + "," + mask1a.ToString

                Dim myStreamWriter As StreamWriter
                ' Appends to count_D-M-YYYY.csv in the current working directory, named from
                ' today's date without zero padding; no header row is written.
                myStreamWriter = New StreamWriter("count_" & Date.Today.Day.ToString & "-" & Date.Today.Month.ToString & "-" & Date.Today.Year.ToString & ".csv", True)
                myStreamWriter.WriteLine(log_string)
                myStreamWriter.Close()

                TextBox1.Text = TextBox1.Text & log_string & ControlChars.NewLine

                ' With a single pass, a second row is written for the other symbol, with count 0
                ' and coordinates -1, so the image still gets one row per symbol.
                If ccore = 1 Then
                    log_string = ""
                    log_string = log_string + img_name.Substring(img_name.Length - 14, 7) + ","
                    log_string = log_string + img_name.Substring(img_name.Length - 6, 2) + ","
                    If uorr_symbol = "R" Then
                        log_string += "U" + ","
                    Else
                        log_string += "R" + ","
                    End If
                    log_string += "0,-1,-1,"

                    log_string = log_string + "-1,-1," + no.ToString + "," + avr_mode.ToString + "," + mask.ToString + "," + mask1a.ToString

                    myStreamWriter = New StreamWriter("count_" & Date.Today.Day.ToString & "-" & Date.Today.Month.ToString & "-" & Date.Today.Year.ToString & ".csv", True)
                    myStreamWriter.WriteLine(log_string)
                    myStreamWriter.Close()

                    TextBox1.Text = TextBox1.Text & log_string & ControlChars.NewLine
                End If

            Next
            ' These steps sit inside the pass loop. Each pass draws every core-delta line of the
            ' configuration on a fresh clone and replaces PictureBox1.Image with a copy, and that
            ' copy outlives the Dispose of myBitmap.
            pclick = 0


            If numcore = 1 And numdelta = 1 Then
                g.DrawLine(myPen2, cores(0), deltas(0))

            ElseIf numcore = 1 And numdelta = 2 Then

                g.DrawLine(myPen2, cores(0), deltas(0))
                g.DrawLine(myPen2, cores(0), deltas(1))
            ElseIf numcore = 2 And numdelta = 2 Then

                g.DrawLine(myPen2, cores(0), deltas(0))
                g.DrawLine(myPen2, cores(1), deltas(1))
            End If

            PictureBox1.Image = myBitmap.Clone
            g.Dispose()
            myPen2.Dispose()
            myBitmap.Dispose()


            StatusBarPanel1.Text = "Ready"

        Next
    End Sub
#End Region


#End Region

End Class
