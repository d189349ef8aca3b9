' Defines the application's main window and its entry point. Main starts the message loop on a new
' instance of this form, and the constructor builds the controls through InitializeComponent.
' Dispose releases the component container when the form closes. The instance fields start with
' fixed values before any control exists, while the Shared fields hold one copy that every
' instance of the form sees.
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Imports System
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' In VB these initializers run right after MyBase.New and before InitializeComponent, so every
    ''' field already has its starting value when the controls are built.
    ''' </summary>
    Dim pclick As Integer = 0
    Dim p As Integer = 0
    Dim no As Integer = 3
    Dim mode As Integer = 1
    Dim mask As Integer = 4
    Dim mask1a As Integer = 2
    Dim avr_mode As Integer = 2
    ''' <summary>
    ''' Declared without an As clause, so the field is typed Object and holds a boxed Integer 2;
    ''' operations on it are late-bound, and this compiles only with Option Strict Off.
    ''' </summary>
    Dim wave = 2
    Dim point1 As Point
    Dim point1r As Point
    Dim point2 As Point
    Dim point2r As Point
    ''' <summary>
    ''' Both cores and deltas start with two entries at (-1, -1), a coordinate outside any bitmap's
    ''' pixel range because pixel indices begin at 0.
    ''' </summary>
    Dim cores() As Point = New Point() {New Point(-1, -1), New Point(-1, -1)}
    Dim deltas() As Point = New Point() {New Point(-1, -1), New Point(-1, -1)}
    ''' <summary>
    ''' Stays Nothing until a Bitmap is assigned, so any code reading it first must handle that
    ''' case.
    ''' </summary>
    Dim norm_img As Bitmap
    Dim batch As Boolean = False
    Dim opened As Boolean = False
    Dim out_rot_img As Boolean = True
    Dim out_debug_img As Boolean = False

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for common dialogs such as OpenFileDialog
    ''' and FolderBrowserDialog, as well as for the clipboard and drag-and-drop.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Application.Run blocks until this form closes, and closing it ends the message loop and
        ' the program.
        Application.Run(New Form1())
    End Sub

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' These three are Shared, so all Form1 instances see one copy of each. ids(0) declares an
    ''' array with upper bound 0, so it holds one element that starts as Nothing, while file_names
    ''' and path start as Nothing.
    ''' </summary>
    Public Shared ids(0) As String
    Public Shared file_names As Collection
    Public Shared path As String

    Sub New()
        ' The base Form constructor must run first; the field initializers then run, and only
        ' after that does InitializeComponent create the controls.
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' disposing is True for an explicit Dispose call and False for a finalizer call. Managed
    ''' components are released only when it is True, because during finalization they may already
    ''' have been finalized.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The container can be Nothing when the form holds no components that need it, so this
            ' check prevents a null reference.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class then releases the window handle and disposes the child controls.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods attach through Handles clauses, and assigning a new object to one of
    ''' these fields moves those handlers to that object.
    ''' </summary>
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemOpen As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemExit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemSave As System.Windows.Forms.MenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel3 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel4 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents StatusBarPanel5 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr0 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr1 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr2 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr3 As System.Windows.Forms.MenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents clear_btn As System.Windows.Forms.Button
    Friend WithEvents manual_btn As System.Windows.Forms.Button
    Friend WithEvents MenuItem_Debug_Img As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Rot_Img As System.Windows.Forms.MenuItem
    Friend WithEvents CLeft As System.Windows.Forms.TextBox
    Friend WithEvents CRight As System.Windows.Forms.TextBox
    Friend WithEvents Avr_Mode_Gau_2 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr_Mode_Gau_4 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr_Mode_Gau_3 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr_Mode_Gau_1 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr_Mode_Median As System.Windows.Forms.MenuItem
    Friend WithEvents Avr4 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr_Mode_Mean As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents Avr5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents StatusBarPanel10 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel6 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel9 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel8 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel7 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents MenuItemBatchOpen As System.Windows.Forms.MenuItem
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Maskall As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents avrAll As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents Mask1 As System.Windows.Forms.MenuItem
    Friend WithEvents Mask2 As System.Windows.Forms.MenuItem
    Friend WithEvents Mask3 As System.Windows.Forms.MenuItem
    Friend WithEvents Mask4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem

#End Region

End Class
