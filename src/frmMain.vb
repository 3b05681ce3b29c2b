''' <summary>
''' Shows one picture file as a window sized to the image and places that window inside the desktop
''' shell's window. The constructor first works out the top-left origin of the screen layout, then
''' restores position and image from My.Settings, then reparents the form; ApplySettings relies on
''' BaseLeft and BaseTop already being set. Position is stored relative to that origin and saved
''' when the form closes. A left drag moves the picture, a double-click picks another file, and a
''' right click hides the form behind a tray icon, whose left click restores it and whose right
''' click closes it.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    '==============================================================================
    ' Private Member Declarations 
    '==============================================================================
    Private BaseLeft As Integer = 0
    ''' <summary>
    ''' BaseLeft and BaseTop hold the origin from GetBaseCoords; saved positions are offsets from
    ''' it.
    ''' </summary>
    Private BaseTop As Integer = 0
    ''' <summary>
    ''' Client-area point where the left button went down, used by MouseMove to keep the pointer at
    ''' the same spot on the picture.
    ''' </summary>
    Private DragPoint As Point
    '==============================================================================
    ' Triggered Function 
    '==============================================================================
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        GetBaseCoords()
        ' Must come after GetBaseCoords, because the saved position is converted with BaseLeft and
        ' BaseTop.
        ApplySettings()
        SetBottom()
    End Sub

    '------------------------------------------------------------------------------
    Private Sub ApplySettings()
        ' Turns the saved offset into screen coordinates, e.g. origin (-1920, 0) and saved Left
        ' 100 give Left -1820.
        Left = My.Settings.Left + BaseLeft
        Top = My.Settings.Top + BaseTop
        Dim FilePath As String = My.Settings.FilePath
        If System.IO.File.Exists(FilePath) Then         '画像ファイルがある
            If Not LoadPicture(FilePath) Then           '画像のロードに失敗した場合
                If Not SelectFile("") Then              '画像ファイル選択へ
                    End                                 'それもキャンセルした場合は終了
                Else
                    ' SelectFile has already written the chosen path to My.Settings, so the image
                    ' is read back from there.
                    LoadPicture(My.Settings.FilePath)   '画像選択成功
                End If
            End If
        Else '画像ファイルが無い場合
            If Not SelectFile("") Then                  '画像ファイル選択へ
                End                                     'それもキャンセルした場合は終了
            Else
                LoadPicture(My.Settings.FilePath)       '画像選択成功
            End If
        End If
    End Sub
    '------------------------------------------------------------------------------
    Private Sub SetBottom()
        Dim hProg As IntPtr
        Dim hDefView As IntPtr

        ' Walks the top-level WorkerW windows and takes the first one that has a SHELLDLL_DefView
        ' child, the desktop icon view.
        Dim hWorkerW As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "WorkerW", Nothing)
        While Not (hWorkerW.Equals(IntPtr.Zero))
            Dim hView As IntPtr = FindWindowEx(hWorkerW, IntPtr.Zero, "SHELLDLL_DefView", Nothing)
            If Not (hView.Equals(IntPtr.Zero)) Then
                SetParent(Me.Handle, hWorkerW)
                Return
            End If
            ' Passing the current handle as hWndChildAfter continues the search from the next
            ' sibling.
            hWorkerW = FindWindowEx(IntPtr.Zero, hWorkerW, "WorkerW", Nothing)
        End While

        ' Progman is tried only when no WorkerW hosts the view; if neither does, the form stays a
        ' top-level window.
        hProg = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "Progman", Nothing)
        While Not (hProg.Equals(IntPtr.Zero))
            hDefView = FindWindowEx(hProg, IntPtr.Zero, "SHELLDLL_DefView", Nothing)
            If Not (hDefView.Equals(IntPtr.Zero)) Then
                SetParent(Me.Handle, hProg)
                Return
            End If
            hProg = FindWindowEx(IntPtr.Zero, hProg, "Progman", Nothing)
        End While

    End Sub
    '------------------------------------------------------------------------------
    Private Function LoadPicture(ByVal FilePath As String) As Boolean
        Dim Pict As System.Drawing.Bitmap
        Try
            ' Only ArgumentException is caught, which the Bitmap constructor raises for data it
            ' cannot read as an image; other exceptions reach the caller.
            Pict = New Bitmap(FilePath)
        Catch ex As ArgumentException
            Return False
        End Try
        If Pict Is Nothing Then
            Return False
        Else
            ' The form takes the image's pixel size, so the picture fills it exactly.
            Width = Pict.Width
            Height = Pict.Height
            ' Disposing the old bitmap frees it and, for a file-based Bitmap, releases its hold on
            ' that file.
            If BackgroundImage IsNot Nothing Then BackgroundImage.Dispose() '前の画像を解放
            BackgroundImage = Pict
            Return True
        End If
    End Function
    '------------------------------------------------------------------------------
    Private Function SelectFile(ByVal CurrentFile As String) As Boolean
        With opfImage
            .CheckFileExists = True
            .CheckPathExists = True
            .FileName = CurrentFile
            .Filter = "画像(*.bmp;*.jpg;*.png;*.gif)|*.bmp;*.jpg;*.png;*.gif"
            .Multiselect = False
            .RestoreDirectory = True
            .ShowReadOnly = False
            .Title = "画像ファイルの選択"
            ' Only OK saves the path, at once, so callers can read it from My.Settings afterwards.
            If .ShowDialog() = DialogResult.OK Then
                My.Settings.FilePath = .FileName
                My.Settings.Save()
                Return True
            End If
        End With
        Return False
    End Function
    '------------------------------------------------------------------------------
    Private Sub GetBaseCoords()
        Dim LeftMin As Integer = 0
        Dim TopMin As Integer = 0
        ' Starting from (0, 0), a screen replaces the origin only when its Left and Top are both
        ' at or below it; screens at (0, 0) and (-1920, 0) give (-1920, 0), while one at (-1920,
        ' 200) fails the Top test and leaves (0, 0).
        For Each ThisScreen As Screen In Screen.AllScreens
            If ThisScreen.Bounds.Left <= LeftMin Then
                If ThisScreen.Bounds.Top <= TopMin Then
                    LeftMin = ThisScreen.Bounds.Left
                    TopMin = ThisScreen.Bounds.Top
                End If
            End If
        Next
        BaseLeft = LeftMin
        BaseTop = TopMin
    End Sub
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' The inverse of ApplySettings, so the saved offset stays relative to the screen layout's
        ' origin.
        My.Settings.Left = Left - BaseLeft
        My.Settings.Top = Top - BaseTop
        My.Settings.Save()
    End Sub

    Private Sub frmMain_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' If the path has no backslash, InStrRev gives 0 and the whole path is shown. The tray
            ' icon takes at most 63 characters, so a longer text is cut there.
            ntiMain.Text = Mid("PhotoFrame: " & Mid(My.Settings.FilePath, InStrRev(My.Settings.FilePath, "\") + 1), 1, 63)
            ' The tray icon is made visible before hiding, since it is then the only way back to
            ' the form.
            ntiMain.Visible = True
            Hide()
        End If
    End Sub

    Private Sub frmMain_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If SelectFile(My.Settings.FilePath) Then
                ' Reloads only when a file was chosen; Cancel keeps the current picture.
                LoadPicture(My.Settings.FilePath)
            End If
        End If
    End Sub

    Private Sub frmMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            DragPoint = e.Location
        End If
    End Sub

    Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' e is in client coordinates and the form moves by the full offset, so pressing at
            ' (10, 10) and moving to (15, 12) shifts it 5 right and 2 down.
            Left += e.X - DragPoint.X
            Top += e.Y - DragPoint.Y
        End If
    End Sub

    Private Sub ntiMain_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ntiMain.MouseClick
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                Show()
                ntiMain.Visible = False
            Case Windows.Forms.MouseButtons.Right
                ntiMain.Visible = False
                ' Closing raises FormClosing, which saves the position.
                Me.Close()
        End Select
    End Sub

    '------------------------------------------------------------------------------
    Private Declare Auto Function FindWindow Lib "USER32.DLL" Alias "FindWindow" _
      (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point for the platform; passing Nothing as the window
    ''' name matches a window of any title.
    ''' </summary>
    Private Declare Auto Function FindWindowEx Lib "USER32.DLL" Alias "FindWindowEx" _
             (ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Auto Function SetParent Lib "USER32.DLL" Alias "SetParent" _
        (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr


End Class
