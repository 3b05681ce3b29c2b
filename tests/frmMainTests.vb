' Tests of frmMain's jobs. They run on an X display (Xvfb), where xdotool answers the picture
' dialog as a user would.
Public Class frmMainTests

    ''' <summary>
    ''' The program's shared default settings: each test writes FilePath, and sometimes Left and
    ''' Top, before it builds a Frame, then reads back what the form stored there.
    ''' </summary>
    Private Shared ReadOnly Settings As PhotoFrame.My.MySettings = PhotoFrame.My.MySettings.Default
    ''' <summary>
    ''' Created once, under a random name in the temp folder, so that every picture the tests write
    ''' lands in a folder no earlier run has used.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' frmMain, with its mouse events raised as the window raises them.
    Private Class Frame
        Inherits frmMain

        ''' <summary>
        ''' Calls the protected handlers directly with a single-click event, so no real pointer is
        ''' needed; an unknown Kind does nothing.
        ''' </summary>
        Public Sub MouseAt(ByVal Kind As String, ByVal Button As MouseButtons, Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0)
            Dim e As New MouseEventArgs(Button, 1, X, Y, 0)
            Select Case Kind
                Case "Down" : OnMouseDown(e)
                Case "Move" : OnMouseMove(e)
                Case "Click" : OnMouseClick(e)
                Case "DoubleClick" : OnMouseDoubleClick(e)
            End Select
        End Sub

        Public Sub TrayClick(ByVal Button As MouseButtons)
            ' NotifyIcon's OnMouseClick is not public, so reflection invokes it on ntiMain to
            ' raise MouseClick as a click on the tray icon would.
            GetType(NotifyIcon).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ntiMain, {New MouseEventArgs(Button, 1, 0, 0, 0)})
        End Sub
    End Class

    ''' <summary>
    ''' Writes a blank PNG of the given size; the sizes the tests assert come from these numbers,
    ''' and a repeated Name overwrites the file.
    ''' </summary>
    Private Shared Function Picture(ByVal Name As String, ByVal Width As Integer, ByVal Height As Integer) As String
        Dim FilePath As String = Path.Combine(Folder, Name)
        Using Pict As New Bitmap(Width, Height)
            Pict.Save(FilePath, Imaging.ImageFormat.Png)
        End Using
        Return FilePath
    End Function

    ' Runs Action while a user answers the picture dialog that it opens: types FilePath and
    ' presses Return, or clicks Cancel when FilePath is Nothing. xdotool's search fails now and
    ' then while windows come and go, so it is tried until it answers or Action is over.
    Private Shared Sub Answering(ByVal FilePath As String, ByVal Action As Action)
        ' The search matches a visible window named exactly Cancel; with Nothing, the chained
        ' mousemove clicks at 5,5 inside the first match (%1), otherwise it waits half a second,
        ' types FilePath as one argument and presses Return.
        Dim Reply As String = If(FilePath Is Nothing, "mousemove --window %1 5 5 click 1", "sleep 0.5 type --args 1 " & FilePath & " key Return")
        ' Set only after Action returns, telling the loop to stop trying.
        Dim Over As Boolean = False
        Dim User As Task = Task.Run(Sub()
                                        Do Until Over
                                            Using Xdo As Process = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ^Cancel$ " & Reply) With {.UseShellExecute = False})
                                                Xdo.WaitForExit()
                                                ' Exit code 0 means the search found the window and
                                                ' the chained reply ran, so the user is done; any
                                                ' other code retries after 200 ms.
                                                If Xdo.ExitCode = 0 Then Return
                                            End Using
                                            Threading.Thread.Sleep(200)
                                        Loop
                                    End Sub)
        Try
            Action()
        Finally
            ' Runs even when an assertion in Action throws, and the wait keeps an xdotool call
            ' from reaching into the next test.
            Over = True
            User.Wait()
        End Try
    End Sub

    Private Shared Function StartAnswering(ByVal FilePath As String) As Frame
        Dim frm As Frame = Nothing
        ' Building the Frame is what opens the dialog here, so construction must run inside
        ' Answering.
        Answering(FilePath, Sub() frm = New Frame())
        Return frm
    End Function

    <Fact>
    Public Sub StartShowsSavedPictureAtSavedPosition()
        ' A readable saved picture of 30 by 20 gives the form that size, and Left 123 and Top 45
        ' give its location.
        Settings.FilePath = Picture("saved.png", 30, 20)
        Settings.Left = 123
        Settings.Top = 45
        Using frm As New Frame()
            Assert.Equal(New Size(30, 20), frm.Size)
            Assert.Equal(New Point(123, 45), frm.Location)
            Assert.Equal(New Size(30, 20), frm.BackgroundImage.Size)
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartAsksForPictureAndRemembersIt()
        Dim Chosen As String = Picture("first.png", 40, 25)
        ' A saved path that does not exist makes the form ask, and the chosen path replaces the
        ' saved one.
        Settings.FilePath = Path.Combine(Folder, "missing.png")
        Using frm As Frame = StartAnswering(Chosen)
            Assert.Equal(New Size(40, 25), frm.Size)
            Assert.Equal(Chosen, Settings.FilePath)
        End Using
    End Sub

    <Fact>
    Public Sub UnreadablePictureAsksAgain()
        Dim Chosen As String = Picture("instead.png", 35, 15)
        Settings.FilePath = Path.Combine(Folder, "text.png")
        ' The file exists but is not a picture, which must also lead to the dialog.
        File.WriteAllText(Settings.FilePath, "not a picture")
        Using frm As Frame = StartAnswering(Chosen)
            Assert.Equal(New Size(35, 15), frm.Size)
        End Using
    End Sub

    <Fact>
    Public Sub CancelAtFirstStartEndsProgram()
        ' Runs the real program as its own process, since its ending must not end the test run.
        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PhotoFrame.exe") & """") With {.UseShellExecute = False}
        ' A new, empty folder as XDG_DATA_HOME gives the child a first start; Cancel must then end
        ' it within 30 seconds with exit code 0.
        Start.EnvironmentVariables("XDG_DATA_HOME") = Directory.CreateDirectory(Path.Combine(Folder, "empty")).FullName
        Using Program As Process = Process.Start(Start)
            Answering(Nothing, Sub() Assert.True(Program.WaitForExit(30000)))
            Assert.Equal(0, Program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickPicksAnotherPicture()
        Settings.FilePath = Picture("before.png", 30, 20)
        Dim Chosen As String = Picture("after.png", 50, 10)
        Using frm As New Frame()
            Answering(Chosen, Sub() frm.MouseAt("DoubleClick", MouseButtons.Left))
            Assert.Equal(New Size(50, 10), frm.Size)
            Assert.Equal(Chosen, Settings.FilePath)
            ' Cancelling a later dialog keeps both the shown picture and the saved path.
            Answering(Nothing, Sub() frm.MouseAt("DoubleClick", MouseButtons.Left))
            Assert.Equal(New Size(50, 10), frm.Size)
            Assert.Equal(Chosen, Settings.FilePath)
        End Using
    End Sub

    <Fact>
    Public Sub DragWithLeftButtonMovesFrame()
        Settings.FilePath = Picture("drag.png", 30, 20)
        Using frm As New Frame()
            Dim Before As Point = frm.Location
            frm.MouseAt("Down", MouseButtons.Left, 10, 10)
            ' With the left button held, the form moves by the pointer's change from 10,10 to
            ' 13,8, that is 3 right and 2 up; a move without a button changes nothing.
            frm.MouseAt("Move", MouseButtons.Left, 13, 8)
            Assert.Equal(New Point(Before.X + 3, Before.Y - 2), frm.Location)
            frm.MouseAt("Move", MouseButtons.None, 30, 30)
            Assert.Equal(New Point(Before.X + 3, Before.Y - 2), frm.Location)
        End Using
    End Sub

    <Fact>
    Public Sub RightClickHidesToTrayWithFileName()
        Settings.FilePath = Picture("tray.png", 30, 20)
        Using frm As New Frame()
            frm.Show()
            frm.MouseAt("Click", MouseButtons.Right)
            Assert.False(frm.Visible)
            Assert.True(frm.ntiMain.Visible)
            Assert.Equal("PhotoFrame: " & Settings.FilePath, frm.ntiMain.Text)
            ' The tray text takes only the part after the last backslash, here cat.png.
            Settings.FilePath = "C:\写真\cat.png"
            frm.MouseAt("Click", MouseButtons.Right)
            Assert.Equal("PhotoFrame: cat.png", frm.ntiMain.Text)
            ' The text is capped at 63 characters: the 12 of "PhotoFrame: " plus 51 of the
            ' 64-character file name.
            Settings.FilePath = "C:\写真\" & New String("a"c, 60) & ".png"
            frm.MouseAt("Click", MouseButtons.Right)
            Assert.Equal("PhotoFrame: " & New String("a"c, 51), frm.ntiMain.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TrayClicksShowFrameAndCloseSavingPosition()
        Settings.FilePath = Picture("close.png", 30, 20)
        Using frm As New Frame()
            frm.Show()
            frm.MouseAt("Click", MouseButtons.Right)
            ' A left click on the icon shows the form again and hides the icon.
            frm.TrayClick(MouseButtons.Left)
            Assert.True(frm.Visible)
            Assert.False(frm.ntiMain.Visible)
            frm.Location = New Point(210, 220)
            frm.MouseAt("Click", MouseButtons.Right)
            ' A right click on the icon closes and disposes the form; the next Frame must open at
            ' the 210,220 saved on the way.
            frm.TrayClick(MouseButtons.Right)
            Assert.True(frm.IsDisposed)
        End Using
        Using Again As New Frame()
            Assert.Equal(New Point(210, 220), Again.Location)
        End Using
    End Sub

End Class
