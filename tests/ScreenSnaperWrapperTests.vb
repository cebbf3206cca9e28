''' <summary>
''' Runs ScreenSnaperWrapper.GetSnap end to end and checks what it returns and what it saves. An
''' image test adds an extension to a random temp path, starts a 200 ms timer and calls GetSnap in
''' ToImage mode. While the Save dialog runs, the timer fills in the path and presses the button
''' named by Choice. Fixtures put a red borderless form at known bounds, and then the saved bitmap's
''' size, pixels or first bytes are checked. FileName, Choice and DialogShown are instance state
''' that tests change before or between calls.
''' </summary>
Public Class ScreenSnaperWrapperTests
    Private ReadOnly Snaper As New ScreenSnaperWrapper
    Private WithEvents Answer As New Timer With {.Interval = 200}
    Private FileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private Choice As String = "Save"
    Private DialogShown As Boolean

    ' Ticks inside the Save dialog's loop: types FileName, then clicks Choice.
    Private Sub Answer_Tick() Handles Answer.Tick
        For Each Dialog As Form In Application.OpenForms
            If Dialog.Text = "Save Snap To Image" Then
                Answer.Stop()
                DialogShown = True
                ' Find drops "&" access-key markers, so a caption such as "&Save" still matches
                ' "Save".
                Find(Dialog, "Image").Text = FileName
                CType(Find(Dialog, Choice), Button).PerformClick()
                Exit For
            End If
        Next
    End Sub

    Private Shared Function Find(ByVal Parent As Control, ByVal Text As String) As Control
        For Each Child As Control In Parent.Controls
            ' Searches depth first, so a matching child wins over that child's descendants; it
            ' yields Nothing when no control in the subtree matches.
            Find = If(Child.Text.Replace("&", "") = Text, Child, Find(Child, Text))
            If Find IsNot Nothing Then Return Find
        Next
        Return Nothing
    End Function

    Private Function SnapToFile(ByVal SnapType As Integer, Optional ByVal Extension As String = ".png") As Boolean
        ' Each call appends again, so a second call in one test saves under a doubled extension.
        FileName &= Extension
        Answer.Start()
        SnapToFile = Snaper.GetSnap(SnapType, ScreenSnaperWrapper.eSnapMode.ToImage)
        ' Stops the timer if no dialog appeared, so it cannot fire during a later call.
        Answer.Stop()
    End Function

    Private Shared Function ShowForm(ByVal Bounds As Rectangle) As Form
        ShowForm = New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                  .Bounds = Bounds, .BackColor = Color.Red}
        ShowForm.Show()
        ' Pumps messages for about 500 ms so the form is painted before the snap.
        For i As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
    End Function

    Private Function SavedSize() As Size
        ' Disposing the bitmap releases its lock on the file.
        Using Snap As New Bitmap(FileName)
            Return Snap.Size
        End Using
    End Function

    <Fact>
    Public Sub DesktopToClipboard()
        Assert.True(Snaper.GetSnap(0, ScreenSnaperWrapper.eSnapMode.ToClipBoard))
    End Sub

    <Fact>
    Public Sub DesktopToImage()
        Using ShowForm(New Rectangle(100, 100, 200, 150))
            Assert.True(SnapToFile(0))
        End Using
        Using Snap As New Bitmap(FileName)
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, Snap.Size)
            ' (150,150) lies inside the form at x 100–300 and y 100–250, so it must be red.
            Assert.Equal(Color.Red.ToArgb(), Snap.GetPixel(150, 150).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ActiveWindowToImage()
        Using ShowForm(New Rectangle(300, 200, 240, 120))
            ' The pointer at (400,250) falls inside the form's 300–540 by 200–320 area.
            Cursor.Position = New Point(400, 250)
            Assert.True(SnapToFile(1))
        End Using
        Assert.Equal(New Size(240, 120), SavedSize())
    End Sub

    <Fact>
    Public Sub RegionToImage()
        ' Drags in a loop, as GetSnap grabs the pointer later.
        Dim Dragger As Process = Process.Start("sh", "-c ""while xdotool mousemove 10 20 mousedown 1 mousemove 110 70 mouseup 1 sleep 1; do :; done""")
        Try
            Assert.True(SnapToFile(2))
        Finally
            Dragger.Kill()
        End Try
        ' Dragging from (10,20) to (110,70) spans 100 by 50.
        Assert.Equal(New Size(100, 50), SavedSize())
    End Sub

    <Theory>
    <InlineData(".JPG", "FF-D8")>
    <InlineData(".gif", "47-49")>
    <InlineData(".tif", "49-49")>
    <InlineData(".emf", "01-00")>
    <InlineData(".wmf", "D7-CD")>
    <InlineData("", "42-4D")>
    <InlineData(".xyz", "89-50")>
    Public Sub FormatFollowsExtension(ByVal Extension As String, ByVal Leading As String)
        Assert.True(SnapToFile(0, Extension))
        ' An empty extension is expected to be saved with ".bmp" added.
        If Extension = "" Then FileName &= ".bmp"
        ' Two bytes become hyphenated hex, e.g. "FF-D8"; an unknown extension is expected to give
        ' PNG.
        Assert.Equal(Leading, BitConverter.ToString(File.ReadAllBytes(FileName), 0, 2))
    End Sub

    <Fact>
    Public Sub FailuresReturnFalse()
        Choice = "Cancel"
        Assert.False(SnapToFile(0))
        Assert.True(DialogShown And Not File.Exists(FileName))
        DialogShown = False
        ' Snap type 5 is expected to fail before any dialog opens.
        Assert.False(SnapToFile(5))
        Assert.False(DialogShown)
    End Sub
End Class
