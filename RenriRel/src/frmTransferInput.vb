''' <summary>
''' Log window beside the direct input; while it is visible, frmTransferImport.AddLog mirrors every
''' message into it (used through the default instance).
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class frmTransferInput
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub AddLog(msg As String, row As String, icon As frmTransferImport.LogIcons)
        ' The first column shows the icon's enum name only for values above NoIcon, so NoIcon
        ' leaves it blank.
        Dim li As ListViewItem = lstLog.Items.Add(If(icon > frmTransferImport.LogIcons.NoIcon, icon.ToString, ""))
        li.SubItems.Add(msg)
        ' An empty row value is replaced by the current time, so "" shows as e.g. "14:05:09".
        li.SubItems.Add(If(row = "", Now.ToString("HH:mm:ss"), row))
        ' Scrolls the list so the newest entry stays in view.
        li.EnsureVisible()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = New System.Windows.Forms.ColumnHeader()
        Me.colDesc = New System.Windows.Forms.ColumnHeader()
        Me.colRow = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'lstLog
        '
        Me.lstLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colIcon, Me.colDesc, Me.colRow})
        Me.lstLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstLog.FullRowSelect = True
        Me.lstLog.HideSelection = False
        Me.lstLog.MultiSelect = False
        Me.lstLog.Name = "lstLog"
        Me.lstLog.TabIndex = 0
        Me.lstLog.UseCompatibleStateImageBehavior = False
        Me.lstLog.View = System.Windows.Forms.View.Details
        '
        'colIcon
        '
        Me.colIcon.Text = ""
        Me.colIcon.Width = 70
        '
        'colDesc
        '
        Me.colDesc.Text = "Ausgabe"
        Me.colDesc.Width = 390
        '
        'colRow
        '
        Me.colRow.Text = "Zeile/Zeit"
        '
        'frmTransferInput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(540, 360)
        Me.Controls.Add(Me.lstLog)
        Me.Name = "frmTransferInput"
        Me.Text = "Logdatei"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRow As System.Windows.Forms.ColumnHeader
End Class
