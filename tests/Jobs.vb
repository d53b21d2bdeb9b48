<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Jobs
    Implements IDisposable

    Private ReadOnly saved(,) As String = GetAllSettings("ImageToLink", "General")
    Private ReadOnly shown As New List(Of String)
    Private answer As String = "No"
    Private timedOut As Boolean

    Public Sub New()
        ClearSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClearSettings()
        If saved IsNot Nothing Then
            For i = 0 To saved.GetUpperBound(0)
                SaveSetting("ImageToLink", "General", saved(i, 0), saved(i, 1))
            Next
        End If
    End Sub

    Private Shared Sub ClearSettings()
        If GetAllSettings("ImageToLink", "General") IsNot Nothing Then DeleteSetting("ImageToLink", "General")
    End Sub

    ' Runs the program as its Main does; each dialog is noted and answered, then the steps are done in turn
    Private Sub Start(ByVal ParamArray steps() As Action)
        Dim queue As New Queue(Of Action)(steps)
        Dim busy As Boolean
        Dim ticks As Integer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim dialog As Boolean = Not Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible)
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                   If f.Modal Then
                                       dialog = True
                                       shown.Add(f.Text & ": " & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f))
                                       For Each b As Button In f.Controls.OfType(Of Button)()
                                           If b.Text.Replace("&", "") = answer Then b.PerformClick()
                                       Next
                                   End If
                               Next
                               ticks += 1
                               If ticks > 150 Then
                                   timedOut = True
                                   Application.Exit()
                               ElseIf Not dialog AndAlso Not busy AndAlso queue.Count > 0 Then
                                   busy = True
                                   queue.Dequeue()()
                                   busy = False
                               End If
                           End Sub
        t.Start()
        GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        t.Dispose()
        Assert.False(timedOut, "the program did not end")
        Assert.Empty(queue)
    End Sub

    Private Shared Function Main() As Form1
        Return Application.OpenForms("Form1")
    End Function

    Private Shared Sub Mouse(ByVal handler As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main.picDesktop, New Object() {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    Private Shared Sub Press(ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main, New Object() {New KeyEventArgs(key)})
    End Sub

    <Fact>
    Public Sub StartsWithForm1AndEndsWhenItCloses()
        SaveSetting("ImageToLink", "General", "FirstRun", "No")
        SaveSetting("ImageToLink", "General", "checkupdates", "No")
        Dim visible As Form = Nothing
        Start(Sub() visible = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Visible),
              Sub() Press(Keys.Escape))
        Assert.IsType(Of Form1)(visible)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub FirstRunAsksOnce()
        SaveSetting("ImageToLink", "General", "checkupdates", "No")
        Start(Sub() Press(Keys.Escape))
        Assert.Equal("First Run: It seems that this is the first time you've run this software. Do you wish to keep a copy of all the screenshots in your computer?", Assert.Single(shown))
        Assert.Equal("No", GetSetting("ImageToLink", "General", "FirstRun"))
        Assert.Equal("", GetSetting("ImageToLink", "General", "SavePath"))
        Start(Sub() Press(Keys.Escape))
        Assert.Single(shown)
    End Sub

    <Fact>
    Public Sub ShowsTheScreenAndClosesOnAClickWithoutDrag()
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        SaveSetting("ImageToLink", "General", "FirstRun", "No")
        SaveSetting("ImageToLink", "General", "checkupdates", "No")
        SaveSetting("ImageToLink", "General", "SavePath", folder)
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
        Start(Sub() Mouse("OnMouseDown", MouseButtons.Right, 20, 20))
    End Sub
End Class
