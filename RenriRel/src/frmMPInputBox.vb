''' <summary>
''' Input box of the "MP" button (special code 1025): the user types "Bezeichnung,Menge,,Preis";
''' with OK, mpText holds one direct-input line with "MP" and these fields in the columns csvImport
''' reads a manual position from, ending in a line break; with Abbrechen it stays empty.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class frmMPInputBox
    Inherits System.Windows.Forms.Form

    Public mpText As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim p = selectedProfile
        Dim typed = Split(txtMP.Text & ",,,", ",")
        ' The columns csvImport reads "MP", Bezeichnung, Menge and Preis from: the profile's item
        ' number (or EAN), description, quantity and price columns, else 0, 1, 2 and 4.
        Dim cols = {If(p.OrderItemNoChk, p.OrderItemNoIdx, p.ItemEANIdx), If(p.ItemBeschreibungChk, p.ItemBeschreibungIdx, 1), If(p.OrderItemQtyChk, p.OrderItemQtyIdx, 2), If(p.ItemEinzelpreisChk, p.ItemEinzelpreisIdx, 4)}
        Dim line(cols.Max) As String
        line(cols(0)) = "MP" : line(cols(1)) = typed(0) : line(cols(2)) = typed(1) : line(cols(3)) = typed(3)
        mpText = Join(line, ",") & vbCrLf
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMP = New System.Windows.Forms.Label()
        Me.txtMP = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblMP
        '
        Me.lblMP.AutoSize = True
        Me.lblMP.Location = New System.Drawing.Point(12, 9)
        Me.lblMP.Name = "lblMP"
        Me.lblMP.TabIndex = 0
        Me.lblMP.Text = "Manuelle Position: Bezeichnung,Menge,,Preis"
        '
        'txtMP
        '
        Me.txtMP.Location = New System.Drawing.Point(12, 28)
        Me.txtMP.Name = "txtMP"
        Me.txtMP.Size = New System.Drawing.Size(330, 20)
        Me.txtMP.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(186, 58)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(267, 58)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmMPInputBox
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 93)
        Me.Controls.Add(Me.lblMP)
        Me.Controls.Add(Me.txtMP)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMPInputBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Texteingabe manuelle Position"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMP As System.Windows.Forms.Label
    Friend WithEvents txtMP As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
