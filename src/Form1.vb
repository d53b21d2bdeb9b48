Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions


Public Class Form1
    ''' <summary>
    ''' Bounds of the screen that contains point (1,1). Every full-screen bitmap in this form takes
    ''' its size from the width and height below, so only that screen's area is captured and
    ''' overlaid.
    ''' </summary>
    Private desktop_bounds As Rectangle = Screen.GetBounds(New Point(1, 1))
    Private desktop_wid As Integer = desktop_bounds.Width
    Private desktop_hgt As Integer = desktop_bounds.Height

#Region "DLL"
    Private Const SRCCOPY As Int32 = &HCC0020
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
    ''' <summary>
    ''' Handles are declared as Integer. GetDC's device context is the source for StretchBlt and
    ''' must be given back with ReleaseDC after the copy, as DesktopImage does.
    ''' </summary>
    Private Declare Function GetDesktopWindow Lib "user32" () As Integer
    Private Declare Function GetDC Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function StretchBlt Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal _
       ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer
    Private Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer
#End Region

    ''' <summary>
    ''' The first-run and update checks run before InitializeComponent, so their dialogs appear
    ''' before the form is built. Every preference goes through GetSetting/SaveSetting under
    ''' "ImageToLink", section "General". While On Error Resume Next is active, a failing statement
    ''' such as an unreachable server on DownloadString is skipped and execution moves on.
    ''' </summary>
    Sub New()
        MyBase.New()

        Dim settingCU As String
        Dim firstRun As String
        Dim FBD As FolderBrowserDialog
        Dim result As DialogResult

        ' first run check

        On Error Resume Next
        ' Any stored value other than "No", including the empty result for a missing key, counts
        ' as a first run. FirstRun is written as "No" whether or not a folder was chosen, so this
        ' prompt appears once.
        firstRun = GetSetting("ImageToLink", "General", "FirstRun")
        If Not firstRun = "No" Then
            result = MessageBox.Show("It seems that this is the first time you've run this software. Do you wish to keep a copy of all the screenshots in your computer?", "First Run", MessageBoxButtons.YesNo)
            If result = DialogResult.Yes Then
                FBD = New FolderBrowserDialog
                FBD.RootFolder = Environment.SpecialFolder.Desktop
                FBD.SelectedPath = 0
                FBD.Description = "Please Select the folder where you want to save the screenshots to."
                If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' SavePath is stored only when the user confirms the dialog. Form1_Load reads
                    ' it back, and MouseUp uses it only if the folder still exists.
                    SaveSetting("ImageToLink", "General", "SavePath", FBD.SelectedPath)
                End If
            End If
            SaveSetting("ImageToLink", "General", "FirstRun", "No")
            Threading.Thread.Sleep(1000)
        End If

        ' update check routine
        settingCU = GetSetting("ImageToLink", "General", "checkupdates")
        ' Checks run unless checkupdates is "No". Declining an offered update writes that value,
        ' which turns off all later checks.
        If Not settingCU = "No" Then
            Dim lastUpdateCheck As DateTime = GetSetting("ImageToLink", "General", "lastcheck")
            Dim diffdays As Integer
            If IsDate(lastUpdateCheck) Then
                ' diffdays counts calendar-day boundaries crossed since lastcheck. A check on
                ' Monday evening followed by a start on Wednesday morning gives 2, so the server
                ' is asked again.
                diffdays = DateDiff(DateInterval.Day, lastUpdateCheck, DateTime.Now)
            Else : diffdays = 2
            End If
            If diffdays >= 2 Then
                Dim wClient As New WebClient
                Dim versionInfo As String
                versionInfo = wClient.DownloadString("http://www.snapshare.example/ver.upd")
                If versionInfo <> "" Then
                    ' The reply is scanned for the first <lastversion>…</lastversion> pair. The
                    ' captured text is compared with System.Version semantics, component by
                    ' component, so "1.10" counts as newer than "1.9".
                    Dim regMatch As Match = Regex.Match(versionInfo, "<lastversion>(.*?)</lastversion>", RegexOptions.IgnoreCase)
                    If regMatch.Success Then
                        Dim lastVersion As String = regMatch.Groups(1).Value
                        If New Version(lastVersion) > New Version(Application.ProductVersion) Then
                            Dim urlMatch As Match = Regex.Match(versionInfo, "<url>(.*?)</url>", RegexOptions.IgnoreCase)
                            Dim updateUrl As String
                            ' The link from <url> is used only when it passes IsWebUrl. Otherwise
                            ' the fixed site address is opened instead.
                            If urlMatch.Success AndAlso IsWebUrl(urlMatch.Groups(1).Value) Then
                                updateUrl = urlMatch.Groups(1).Value
                            Else
                                updateUrl = "http://www.snapshare.example"
                            End If
                            Dim update As DialogResult
                            update = MessageBox.Show("A new version ( " & lastVersion & " ) is available. Would you like to update now?", "Update available", MessageBoxButtons.YesNo)
                            If update = DialogResult.Yes Then
                                System.Diagnostics.Process.Start(updateUrl)
                                ' The process exits right after the link is opened, so the form is
                                ' never created on this path.
                                Environment.Exit(0)
                            Else
                                SaveSetting("ImageToLink", "General", "checkupdates", "No")
                                Threading.Thread.Sleep(1000)
                            End If
                        End If
                    End If
                End If
                ' lastcheck is refreshed after every check that reaches this point, which restarts
                ' the two-day interval.
                SaveSetting("ImageToLink", "General", "lastcheck", DateTime.Now)
            End If
        End If

        InitializeComponent()
        ' KeyPreview makes the form receive key events before the picture box, so Escape closes
        ' the form wherever focus is.
        Me.KeyPreview = True
    End Sub

#Region "Drawing Routines"
    ''' <summary>
    ''' m_X1/m_Y1 is the point where the button was pressed and m_X2/m_Y2 the latest cursor point,
    ''' both in picDesktop coordinates. m_bmDesktop keeps the untouched capture that MouseUp crops
    ''' from.
    ''' </summary>
    Private m_Drawing As Boolean = False
    Private m_X1 As Integer
    Private m_Y1 As Integer
    Private m_X2 As Integer
    Private m_Y2 As Integer
    Private m_bmDesktop As Bitmap
    Private m_grDesktop As Graphics
#End Region

    Private savePath As String
    ''' <summary>
    ''' Set only after an "OK-" reply whose link passes IsWebUrl.
    ''' </summary>
    Public imgUrl As String

#Region "Form Load"
    Private Sub Form1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The form is hidden during DesktopImage so its own window is left out of the shot. A clone
    ''' becomes the background, which keeps m_bmDesktop separate for cropping.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        savePath = GetSetting("ImageToLink", "General", "SavePath")
        Hide()
        m_bmDesktop = DesktopImage()
        Show()
        Focus()
        picDesktop.BackgroundImage = CType(m_bmDesktop.Clone, Bitmap)
    End Sub
#End Region

#Region "picDesktop Mouse Event Handlers"
    ''' <summary>
    ''' A left press anchors both corners at the cursor and replaces any earlier Graphics object.
    ''' Any other button closes the form.
    ''' </summary>
    Private Sub picDesktop_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picDesktop.MouseDown
        If e.Button = MouseButtons.Left Then
            m_Drawing = True
            m_X1 = e.X
            m_X2 = e.X
            m_Y1 = e.Y
            m_Y2 = e.Y
            If m_grDesktop IsNot Nothing Then m_grDesktop.Dispose()
            m_grDesktop = picDesktop.CreateGraphics
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each move builds a new transparent bitmap of screen size that holds only the red outline,
    ''' shown as Image above the background screenshot. The previous overlay is disposed first. For
    ''' a press at (200,150) and the cursor at (50,300), the rectangle is X=50, Y=150, width 150,
    ''' height 150.
    ''' </summary>
    Private Sub picDesktop_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picDesktop.MouseMove
        If Not m_Drawing Then Return
        m_X2 = e.X
        m_Y2 = e.Y
        m_grDesktop.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim rect As Rectangle = New Rectangle(Math.Min(m_X1, m_X2), Math.Min(m_Y1, m_Y2), Math.Abs(m_X1 - m_X2), Math.Abs(m_Y1 - m_Y2))
        Dim bm As Bitmap = New Bitmap(desktop_wid, desktop_hgt)
        Dim gr As Graphics = Graphics.FromImage(bm)
        gr.DrawRectangle(Pens.Red, rect)
        gr.Dispose()
        If picDesktop.Image IsNot Nothing Then picDesktop.Image.Dispose()
        picDesktop.Image = bm
    End Sub

    Private Sub picDesktop_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picDesktop.MouseUp
        If Not m_Drawing Then Return
        m_Drawing = False
        Me.Hide()
        Dim bm As Bitmap
        Dim filename As String
        Dim usedDefault As Boolean = False

        Dim savefolder As String = System.IO.Path.GetTempPath

        ' Without a usable SavePath the temp folder is used, and usedDefault marks the file for
        ' deletion once the upload replies.
        If savePath <> "" And Directory.Exists(savePath) = True Then
            savefolder = savePath
        Else : usedDefault = True
            savefolder = System.IO.Path.GetTempPath
        End If

        If Not savefolder.EndsWith(Path.DirectorySeparatorChar) Then savefolder = savefolder & Path.DirectorySeparatorChar
        savefolder = savefolder & "Screen Grab"

        ' Names are tried in order, "Screen Grab0.jpg", "Screen Grab1.jpg" and so on, stopping at
        ' the first one not on disk, so earlier shots in the folder are kept. With 0 and 1 already
        ' present, the new file is "Screen Grab2.jpg".
        For k = 0 To 1000000
            filename = savefolder & k.ToString & ".jpg"
            Dim file As FileInfo = New FileInfo(filename)
            If Not file.Exists Then
                Exit For
            End If
        Next

        ' A click without a drag gives zero width or height, which cannot be cropped, so the form
        ' simply closes.
        If m_Y1 = m_Y2 Or m_X1 = m_X2 Then
            Me.Close()
            Exit Sub
        End If

        Dim selection As Rectangle = New Rectangle(Math.Min(m_X1, m_X2), Math.Min(m_Y1, m_Y2), Math.Abs(m_X1 - m_X2), Math.Abs(m_Y1 - m_Y2))
        ' The selection rectangle is used directly as pixel coordinates in the captured bitmap.
        bm = m_bmDesktop.Clone(selection, m_bmDesktop.PixelFormat)
        bm.Save(filename, Imaging.ImageFormat.Jpeg)
        Dim wClient As New WebClient
        Dim result As Byte()

        Try
            ' The file is posted as multipart form data. The reply bytes are decoded as ASCII and
            ' read as a status prefix followed by a payload.
            result = wClient.UploadFile("http://www.snapshare.example/up.php", "POST", filename)
            Dim reply As String = System.Text.Encoding.ASCII.GetString(result)

            If usedDefault Then
                IO.File.Delete(filename)
            End If

            Dim res() As String
            If reply.StartsWith("ERROR") Then
                res = reply.Split({"-"c}, 2)
                MsgBox(res(1))
                picDesktop.Image = Nothing
                ' Failure paths clear the overlay, pause briefly and show the form again with the
                ' same screenshot, so the user can select again.
                Threading.Thread.Sleep(500)
                Me.Show()
                Me.Focus()
                Exit Sub
            ElseIf reply.StartsWith("OK-") Then
                res = reply.Split({"-"c}, 2)
                imgUrl = res(1)
                If Not IsWebUrl(imgUrl) Then
                    MsgBox("Sorry an error has occurred, please try again. [ERROR OK0x01]")
                    picDesktop.Image = Nothing
                    Threading.Thread.Sleep(500)
                    Me.Show()
                    Me.Focus()
                    Exit Sub
                End If
                Dim action As String
                ' "open", "clipboard" and "opencopy" deal with the link and then exit. Any other
                ' value, including an unset one, disables this form and shows Form2.
                action = GetSetting("ImageToLink", "General", "action")
                If action = "open" Then
                    System.Diagnostics.Process.Start(imgUrl)
                    Application.Exit()
                ElseIf action = "clipboard" Then
                    Clipboard.Clear()
                    Clipboard.SetText(imgUrl)
                    Application.Exit()
                ElseIf action = "opencopy" Then
                    Clipboard.Clear()
                    Clipboard.SetText(imgUrl)
                    System.Diagnostics.Process.Start(imgUrl)
                    Application.Exit()
                Else
                    Me.Enabled = False
                    Form2.Show()
                End If
            Else
                MsgBox("Sorry an error has occurred, please try again. [ERROR OK0x01]")
                picDesktop.Image = Nothing
                Threading.Thread.Sleep(500)
                Me.Show()
                Me.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred while uploading your image. Couldn't connect to server, please try again.")
            picDesktop.Image = Nothing
            Threading.Thread.Sleep(500)
            Me.Show()
            Me.Focus()
            Exit Sub
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The URI must be absolute with an http or https scheme. Both the update link and the uploaded
    ''' image link pass through here before Process.Start opens them.
    ''' </summary>
    Private Shared Function IsWebUrl(ByVal url As String) As Boolean
        Dim parsed As Uri = Nothing
        Return Uri.TryCreate(url, UriKind.Absolute, parsed) AndAlso (parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps)
    End Function

#Region "Desktop Screenshot"
    ''' <summary>
    ''' The desktop window's pixels are copied into a new bitmap sized from desktop_wid and
    ''' desktop_hgt, with equal source and destination sizes so StretchBlt does no scaling. DoEvents
    ''' first lets pending messages, such as those from Hide, be handled. The bitmap's HDC is
    ''' released before the bitmap is returned, and the desktop DC is released with ReleaseDC.
    ''' </summary>
    Private Function DesktopImage() As Bitmap
        Dim lhWnd As Integer
        Dim lhDC As Integer
        lhWnd = GetDesktopWindow()
        lhDC = GetDC(lhWnd)
        Application.DoEvents()
        Dim bm As Bitmap = New Bitmap(desktop_wid, desktop_hgt)
        Dim gr As Graphics = Graphics.FromImage(bm)
        Dim hdc As IntPtr
        gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        gr.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        gr.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        hdc = gr.GetHdc()
        StretchBlt(hdc, 0, 0, desktop_wid, desktop_hgt, lhDC, 0, 0, desktop_wid, desktop_hgt, SRCCOPY)
        gr.ReleaseHdc(hdc)
        ReleaseDC(lhWnd, lhDC)
        DesktopImage = bm
    End Function
#End Region
End Class
