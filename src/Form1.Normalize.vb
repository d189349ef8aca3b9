#Const DEBUG_ON = 0

Imports System.Math
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "Image Processing Code"
#Region "Normalize Code"
    'Fingerprints acquired can have many different gray levels. This normalization technique makes sure that images have a minimum
    'and density even though the image may be light or dark.
    Private Function norm(ByVal img_name As String)
        Dim t_start As DateTime = Now
        Me.Text = ("Ridge_Count - " & img_name)
        ' load the image to normalize
        Dim b0 As New Bitmap(img_name, True)
        ' calculate the histogram for the current imagebox
        Dim histogram(255) As Integer
        Dim x, y, i, j As Integer
        Dim MinInt, MaxInt, IntClassMin, IntClassMax As Integer
        StatusBarPanel1.Text = "Generating Histogram"
        For y = 0 To b0.Height - 1
            For x = 0 To b0.Width - 1
                ' Only red is counted; the image is taken as grey.
                histogram(b0.GetPixel(x, y).R) += 1
            Next
        Next
        ' define minimum and maximum gray values of resulting image
        MinInt = 0
        MaxInt = 255

        ' retrieve minimum and maximum gray level actually present in the input picture
        IntClassMin = 0
        IntClassMax = 0
        For i = 0 To 255
            If histogram(i) <> 0 Then
                IntClassMin = i
                Exit For
            End If
        Next
        ' Abs(j) runs from 255 down to 0, so this finds the highest grey level present.
        For j = -255 To 0
            If histogram(Abs(j)) <> 0 Then
                IntClassMax = Abs(j)
                Exit For
            End If
        Next
        'calculate LUT
        StatusBarPanel1.Text = "Calculating LUT"
        Dim LUT(255) As Integer
        Dim var As Integer
        For var = 0 To 255
            ' Stretches IntClassMin..IntClassMax onto 0..255: with 40 and 200, level 120 gives 80
            ' * 255/160 = 127.5, which CInt rounds to 128.
            LUT(var) = CInt(((var - IntClassMin) * ((MaxInt - MinInt) / Max(IntClassMax - IntClassMin, 1))) + MinInt)
            ' Levels outside the present range fall below 0 or above 255.
            If LUT(var) < 0 Then
                LUT(var) = 0
            ElseIf LUT(var) > 255 Then
                LUT(var) = 255
            End If
        Next
        'apply look up table
        StatusBarPanel1.Text = "Applying LUT to Image"
        Dim b1 As New Bitmap(b0.Width, b0.Height)
        Dim newval As Integer = 0
        Dim tempx, tempy As Integer
        For tempy = 0 To (b0.Height - 1)
            For tempx = 0 To (b0.Width - 1)
                newval = LUT(b0.GetPixel(tempx, tempy).R)
                b1.SetPixel(tempx, tempy, Color.FromArgb(newval, newval, newval))
            Next
        Next
        'normalize image
        b0.Dispose()
        b0 = CType(b1.Clone, Bitmap)
        ' A clone is kept so b1 can be disposed.
        norm_img = CType(b1.Clone, Bitmap)
        'clean up
        b1.Dispose()
        b0.Dispose()
        StatusBarPanel1.Text = "Ready"
        Dim t_end As DateTime = Now
        Dim t_diff As TimeSpan = t_end.Subtract(t_start)
        ' Fields are cut by position from the end of the path, which must be at least 14
        ' characters or Substring throws.
        Dim log_string As String = img_name.Substring(img_name.Length - 14, 7) & "," & img_name.Substring(img_name.Length - 6, 2) & "," & t_diff.ToString
        Dim name As String
        name = "time_norm_" & DateTime.Today.Day.ToString & "-"
        name = name & DateTime.Today.Month.ToString & "-"
        name = name & DateTime.Today.Year.ToString & ".csv"
        Dim sw As StreamWriter
        ' Append mode collects all runs of one day in one file.
        sw = New StreamWriter(name, True)
        sw.WriteLine(log_string)
        sw.Close()
    End Function
#End Region
#End Region

End Class
