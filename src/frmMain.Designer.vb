<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    '注: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.opfImage = New System.Windows.Forms.OpenFileDialog()
        Me.ntiMain = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.SuspendLayout()
        '
        'opfImage
        '
        Me.opfImage.FileName = "OpenFileDialog1"
        '
        'ntiMain
        '
        Me.ntiMain.Icon = CType(resources.GetObject("ntiMain.Icon"), System.Drawing.Icon)
        Me.ntiMain.Text = "PhotoFrame"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(31, 30)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "PhotoFrame"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents opfImage As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ntiMain As System.Windows.Forms.NotifyIcon

End Class
