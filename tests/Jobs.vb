<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests the program end to end; settings are cleared and restored around each test, and the
''' assembly attribute runs tests one at a time because they share the registry section, the
''' clipboard and the default proxy.
''' </summary>
Public Class Jobs
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor's ClearSettings, so this holds the user's
    ''' settings as name/value rows, or Nothing when there were none.
    ''' </summary>
    Private ReadOnly saved(,) As String = GetAllSettings("ImageToLink", "General")
    ''' <summary>
    ''' The server's working folder, so a ver.upd written here is what it serves.
    ''' </summary>
    Private ReadOnly site As String = NewFolder()
    ''' <summary>
    ''' Texts of all dialogs shown in the current test, in order, across its Start calls.
    ''' </summary>
    Private ReadOnly shown As New List(Of String)
    Private server As Process
    Private rectangleColor As Color
    Private moved As Image
    Private timedOut As Boolean

    Public Sub New()
        ' FirstRun "No" keeps the first-run question out of every test except the one that clears
        ' it.
        ClearSettings()
        SaveSetting("ImageToLink", "General", "FirstRun", "No")
        Serve("1048576")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' UploadErrorsBringForm1Back may already have killed the server.
        If Not server.HasExited Then server.Kill()
        ClearSettings()
        If saved IsNot Nothing Then
            For i = 0 To saved.GetUpperBound(0)
                SaveSetting("ImageToLink", "General", saved(i, 0), saved(i, 1))
            Next
        End If
    End Sub

    Private Shared Sub ClearSettings()
        ' Checked first because DeleteSetting raises an error for a section that does not exist.
        If GetAllSettings("ImageToLink", "General") IsNot Nothing Then DeleteSetting("ImageToLink", "General")
    End Sub

    Private Shared Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    ' Starts the site's stand-in in its own folder on a free loopback port, and makes it the proxy of the program's requests
    Private Sub Serve(ByVal limit As String)
        ' Port 0 lets the system pick a free port; the probe is stopped so the server can bind it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.GetDirectoryName(GetType(Jobs).Assembly.Location) & "/SnapShare.exe"" " & port & " " & limit) With {.WorkingDirectory = site, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waits for the server's first output line, so no request goes out before it listens.
        server.StandardOutput.ReadLine()
        ' Requests through the default proxy reach the server whatever host they name.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
    End Sub

    ' Runs the program as its Main does: each dialog's text is noted and it is answered No or OK;
    ' the steps are done in turn while Form1 or Form2 shows and no dialog does
    Private Sub Start(ByVal ParamArray steps() As Action)
        Dim queue As New Queue(Of Action)(steps)
        Dim ticks As Integer
        ' Ticks every 200 ms, so 150 ticks give the program about 30 seconds before it is ended
        ' and the test fails.
        Dim answers As New Timer With {.Interval = 200}
        AddHandler answers.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(d) d.Modal).ToArray()
                                         shown.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                         For Each b As Button In f.Controls.OfType(Of Button)()
                                             ' The ampersand is removed because a button text such
                                             ' as "&No" carries a mnemonic marker.
                                             If b.Text = "OK" OrElse b.Text.Replace("&", "") = "No" Then b.PerformClick()
                                         Next
                                     Next
                                     ticks += 1
                                     If ticks > 150 Then
                                         timedOut = True
                                         Application.Exit()
                                     End If
                                 End Sub
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim forms As Form() = Application.OpenForms.Cast(Of Form).ToArray()
                               ' At most one step runs per tick, so a step queued after Drag waits
                               ' until Form2 shows or Form1 is back.
                               If queue.Count > 0 AndAlso Not forms.Any(Function(f) f.Modal) AndAlso forms.Any(Function(f) f.Visible AndAlso (TypeOf f Is Form1 OrElse TypeOf f Is Form2)) Then queue.Dequeue()()
                           End Sub
        answers.Start()
        t.Start()
        ' Runs the program's entry point on this thread; both timers tick inside its message loop,
        ' and the call returns once the application exits.
        GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        t.Dispose()
        answers.Dispose()
        Assert.False(timedOut, "the program did not end")
        ' An empty queue proves every step ran before the program ended.
        Assert.Empty(queue)
    End Sub

    Private Shared Function Main() As Form1
        ' Looked up on each call because every Start builds a new Form1.
        Return Application.OpenForms("Form1")
    End Function

    Private Shared Sub Mouse(ByVal handler As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        ' Calls the protected OnMouse handler on picDesktop directly, raising its mouse events
        ' without real input.
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main.picDesktop, New Object() {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    Private Shared Sub Press(ByVal key As Keys)
        ' The tests press Escape to end the program from Form1.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, New Object() {New KeyEventArgs(key)})
    End Sub

    Private Sub Drag()
        ' Dragging from (10,10) to (60,40) selects a 50 by 30 area, the size checked on the
        ' uploaded image.
        Mouse("OnMouseDown", MouseButtons.Left, 10, 10)
        Mouse("OnMouseMove", MouseButtons.Left, 50, 30)
        ' Kept to show that the next move disposes the previous picture.
        moved = Main.picDesktop.Image
        Mouse("OnMouseMove", MouseButtons.Left, 60, 40)
        ' Pixel (60,25) lies on the selection's right edge, halfway between y 10 and 40.
        rectangleColor = CType(Main.picDesktop.Image, Bitmap).GetPixel(60, 25)
        Mouse("OnMouseUp", MouseButtons.Left, 60, 40)
    End Sub

    <Fact>
    Public Sub StartsWithForm1AndEndsWhenItCloses()
        Dim visible As Form = Nothing
        Start(Sub() visible = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Visible),
              Sub() Press(Keys.Escape))
        Assert.IsType(Of Form1)(visible)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub FirstRunAsksOnce()
        ' Without FirstRun the question shows once; the second run finds FirstRun set to "No" and
        ' adds no dialog.
        ClearSettings()
        Start(Sub() Press(Keys.Escape))
        Assert.StartsWith("It seems that this is the first time", Assert.Single(shown))
        Assert.Equal("No", GetSetting("ImageToLink", "General", "FirstRun"))
        Assert.Equal("", GetSetting("ImageToLink", "General", "SavePath"))
        Start(Sub() Press(Keys.Escape))
        Assert.Single(shown)
    End Sub

    <Fact>
    Public Sub UpdateCheckAsksOnlyForANewerVersion()
        IO.File.WriteAllText(IO.Path.Combine(site, "ver.upd"), "<lastversion>" & Application.ProductVersion & ".1</lastversion>")
        Start(Sub() Press(Keys.Escape))
        Assert.Equal("A new version ( " & Application.ProductVersion & ".1 ) is available. Would you like to update now?", Assert.Single(shown))
        Assert.Equal("No", GetSetting("ImageToLink", "General", "checkupdates"))
        Assert.True(IsDate(GetSetting("ImageToLink", "General", "lastcheck")))
        ' Cleared so the second run starts from the same settings as the first.
        DeleteSetting("ImageToLink", "General", "checkupdates")
        DeleteSetting("ImageToLink", "General", "lastcheck")
        ' the same version with a zero added to its last number is no newer
        IO.File.WriteAllText(IO.Path.Combine(site, "ver.upd"), "<lastversion>" & Application.ProductVersion & "0</lastversion>")
        Start(Sub() Press(Keys.Escape))
        Assert.Single(shown)
        Assert.True(IsDate(GetSetting("ImageToLink", "General", "lastcheck")))
    End Sub

    <Fact>
    Public Sub ShowsTheScreenAndClosesOnAClickWithoutDrag()
        Dim folder As String = NewFolder()
        SaveSetting("ImageToLink", "General", "SavePath", folder)
        ' A borderless lime form over (0,0)-(100,100) must appear in the captured screen at
        ' (50,50) but not at (150,150).
        Dim marker As New Form With {.BackColor = Color.Lime, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(0, 0, 100, 100)}
        marker.Show()
        Dim picture As Bitmap = Nothing
        Start(Sub() picture = Main.picDesktop.BackgroundImage,
              Sub() marker.Close(),
              Sub() Mouse("OnMouseDown", MouseButtons.Left, 20, 20),
              Sub() Mouse("OnMouseUp", MouseButtons.Left, 20, 20))
        Assert.Equal(Color.Lime.ToArgb(), picture.GetPixel(50, 50).ToArgb())
        Assert.NotEqual(Color.Lime.ToArgb(), picture.GetPixel(150, 150).ToArgb())
        Assert.Empty(IO.Directory.GetFiles(folder))
        ' A right-button press alone must also end the program, or Start fails on its timeout.
        Start(Sub() Mouse("OnMouseDown", MouseButtons.Right, 20, 20))
    End Sub

    <Fact>
    Public Sub UploadsTheSelectionAndCopiesTheLink()
        Dim folder As String = NewFolder()
        SaveSetting("ImageToLink", "General", "SavePath", folder)
        ' With an action stored, the link is copied and the program ends without any step for
        ' Form2.
        SaveSetting("ImageToLink", "General", "action", "clipboard")
        Start(AddressOf Drag)
        Assert.Equal(Color.Red.ToArgb(), rectangleColor.ToArgb())
        ' Reading the size of a disposed Image raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() moved.Width)
        Dim link As String = Clipboard.GetText()
        ' WebClient also goes through the default proxy, so the link is fetched from the server.
        Using uploaded As Image = Image.FromStream(New IO.MemoryStream(New WebClient().DownloadData(link)))
            Assert.Equal(New Size(50, 30), uploaded.Size)
        End Using
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "Screen Grab0.jpg")))
        ' with no save folder, the file goes to the temp folder and is deleted after the upload
        DeleteSetting("ImageToLink", "General", "SavePath")
        ' Temp grabs before the run, compared afterwards to show the new file was deleted.
        Dim kept As String() = IO.Directory.GetFiles(IO.Path.GetTempPath(), "Screen Grab*.jpg")
        Start(AddressOf Drag)
        ' Every upload is stored under a new name, so a second upload yields a different link.
        Assert.NotEqual(link, Clipboard.GetText())
        Assert.Equal(kept, IO.Directory.GetFiles(IO.Path.GetTempPath(), "Screen Grab*.jpg"))
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub UploadErrorsBringForm1Back()
        server.Kill()
        ' A 100-byte limit makes the upload fail with the server's reason; killing it afterwards
        ' makes the next upload fail to connect, and after each dialog Form1 returns for Escape.
        Serve("100")
        Start(AddressOf Drag, Sub() Press(Keys.Escape))
        server.Kill()
        Start(AddressOf Drag, Sub() Press(Keys.Escape))
        Assert.Equal({"The image is over the 100-byte limit", "An error occurred while uploading your image. Couldn't connect to server, please try again."}, shown)
    End Sub

    <Fact>
    Public Sub Form2ShowsTheLinkAndKeepsTheCopyAction()
        Dim link As String = Nothing
        Start(AddressOf Drag,
              Sub()
                  Dim links As Form2 = Application.OpenForms("Form2")
                  link = links.txtLink.Text
                  ' Ticking chkKeep before the click makes Finish store "clipboard".
                  links.chkKeep.Checked = True
                  links.btnCopy.PerformClick()
              End Sub)
        Assert.StartsWith("http://127.0.0.1:", link)
        Assert.Equal(link, Clipboard.GetText())
        Assert.Equal("clipboard", GetSetting("ImageToLink", "General", "action"))
    End Sub
End Class
