<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_TextEditor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txt_EditText = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.TXT_DefaultFont = New System.Windows.Forms.TextBox()
        Me.TXT_FixedSpaceFont = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txt_EditText
        '
        Me.txt_EditText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_EditText.Location = New System.Drawing.Point(2, 2)
        Me.txt_EditText.Margin = New System.Windows.Forms.Padding(2)
        Me.txt_EditText.Multiline = True
        Me.txt_EditText.Name = "txt_EditText"
        Me.txt_EditText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txt_EditText.Size = New System.Drawing.Size(596, 340)
        Me.txt_EditText.TabIndex = 0
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightSkyBlue
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightSkyBlue
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Location = New System.Drawing.Point(449, 343)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(149, 21)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightSkyBlue
        Me.cmdCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightSkyBlue
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Location = New System.Drawing.Point(381, 343)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(67, 21)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'TXT_DefaultFont
        '
        Me.TXT_DefaultFont.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TXT_DefaultFont.BackColor = System.Drawing.Color.Red
        Me.TXT_DefaultFont.Location = New System.Drawing.Point(2, 343)
        Me.TXT_DefaultFont.Margin = New System.Windows.Forms.Padding(2)
        Me.TXT_DefaultFont.Multiline = True
        Me.TXT_DefaultFont.Name = "TXT_DefaultFont"
        Me.TXT_DefaultFont.Size = New System.Drawing.Size(81, 21)
        Me.TXT_DefaultFont.TabIndex = 3
        Me.TXT_DefaultFont.Visible = False
        '
        'TXT_FixedSpaceFont
        '
        Me.TXT_FixedSpaceFont.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TXT_FixedSpaceFont.BackColor = System.Drawing.Color.Red
        Me.TXT_FixedSpaceFont.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_FixedSpaceFont.Location = New System.Drawing.Point(82, 343)
        Me.TXT_FixedSpaceFont.Margin = New System.Windows.Forms.Padding(2)
        Me.TXT_FixedSpaceFont.Multiline = True
        Me.TXT_FixedSpaceFont.Name = "TXT_FixedSpaceFont"
        Me.TXT_FixedSpaceFont.Size = New System.Drawing.Size(81, 21)
        Me.TXT_FixedSpaceFont.TabIndex = 4
        Me.TXT_FixedSpaceFont.Visible = False
        '
        'F_TextEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 366)
        Me.Controls.Add(Me.TXT_FixedSpaceFont)
        Me.Controls.Add(Me.TXT_DefaultFont)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txt_EditText)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "F_TextEditor"
        Me.Text = "CBox Text Editor"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txt_EditText As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents TXT_DefaultFont As System.Windows.Forms.TextBox
    Friend WithEvents TXT_FixedSpaceFont As System.Windows.Forms.TextBox
End Class
