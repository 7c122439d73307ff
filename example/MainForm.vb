' The example host: a DirectoryTreeview beside the ListView and status label that it fills.
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The list fills the form and the tree docks left at 260 pixels; the status strip holds the
    ''' label that the tree writes to.
    ''' </summary>
    Public Sub New()
        Dim list As New ListView With {.Dock = DockStyle.Fill}
        Dim label As New ToolStripStatusLabel
        Dim status As New StatusStrip
        Dim tree As New DirectoryTreeview.DirectoryTreeview With {.Dock = DockStyle.Left, .Width = 260}
        status.Items.Add(label)
        ' Once linked, the tree fills this list with the selected folder's items. With UseLabel
        ' set, it writes the folder's path and its counts to the label.
        tree.ChildListView = list
        tree.StatusLabel = label
        tree.UseLabel = True
        tree.InitialView = DirectoryTreeview.DirectoryTreeview.ViewType.Details
        tree.AllowDrop = True
        Controls.Add(list)
        Controls.Add(tree)
        Controls.Add(status)
        Text = "DirectoryTreeview example"
        Size = New Drawing.Size(800, 500)
    End Sub

    ''' <summary>
    ''' Windows Forms drag and drop needs a single-threaded apartment, which STAThread gives the UI
    ''' thread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New MainForm())
    End Sub

End Class
