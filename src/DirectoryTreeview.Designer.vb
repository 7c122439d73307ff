Partial Class DirectoryTreeview
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents DragDropHandler As TVDragWrapper
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblloading As System.Windows.Forms.Label
    Friend WithEvents bg_worker_addinlistview As System.ComponentModel.BackgroundWorker
    Public lbl As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tv1 As System.Windows.Forms.TreeView

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tv1 = New System.Windows.Forms.TreeView
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblloading = New System.Windows.Forms.Label
        Me.bg_worker_addinlistview = New System.ComponentModel.BackgroundWorker
        Me.SuspendLayout()
        '
        'tv1
        '
        Me.tv1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tv1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv1.HideSelection = False
        Me.tv1.Location = New System.Drawing.Point(0, 0)
        Me.tv1.Name = "tv1"
        Me.tv1.ShowRootLines = False
        Me.tv1.Size = New System.Drawing.Size(217, 264)
        Me.tv1.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 125)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(18, 18)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "A"
        '
        'lblloading
        '
        Me.lblloading.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblloading.BackColor = System.Drawing.Color.White
        Me.lblloading.Font = New System.Drawing.Font("Segoe UI Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblloading.Image = My.Resources.Resources.LoaderIcon
        Me.lblloading.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblloading.Location = New System.Drawing.Point(28, 115)
        Me.lblloading.Name = "lblloading"
        Me.lblloading.Size = New System.Drawing.Size(160, 34)
        Me.lblloading.TabIndex = 5
        Me.lblloading.Text = "     Loading..."
        Me.lblloading.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblloading.Visible = False
        '
        'bg_worker_addinlistview
        '
        '
        'DirectoryTreeview
        '
        Me.Controls.Add(Me.lblloading)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tv1)
        Me.Name = "DirectoryTreeview"
        Me.Size = New System.Drawing.Size(217, 264)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
