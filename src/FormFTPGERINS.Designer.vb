<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormFTPGERINS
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
        Me.BTREMOVE = New System.Windows.Forms.Button()
        Me.BTSAIR = New System.Windows.Forms.Button()
        Me.LSTLISTAINS = New System.Windows.Forms.ListBox()
        Me.LBLNSE = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'BTREMOVE
        '
        Me.BTREMOVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BTREMOVE.Location = New System.Drawing.Point(12, 224)
        Me.BTREMOVE.Name = "BTREMOVE"
        Me.BTREMOVE.Size = New System.Drawing.Size(227, 29)
        Me.BTREMOVE.TabIndex = 0
        Me.BTREMOVE.Text = "REMOVER"
        Me.BTREMOVE.UseVisualStyleBackColor = True
        '
        'BTSAIR
        '
        Me.BTSAIR.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BTSAIR.Location = New System.Drawing.Point(265, 224)
        Me.BTSAIR.Name = "BTSAIR"
        Me.BTSAIR.Size = New System.Drawing.Size(134, 29)
        Me.BTSAIR.TabIndex = 1
        Me.BTSAIR.Text = "SAIR"
        Me.BTSAIR.UseVisualStyleBackColor = True
        '
        'LSTLISTAINS
        '
        Me.LSTLISTAINS.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LSTLISTAINS.FormattingEnabled = True
        Me.LSTLISTAINS.ItemHeight = 16
        Me.LSTLISTAINS.Location = New System.Drawing.Point(12, 41)
        Me.LSTLISTAINS.Name = "LSTLISTAINS"
        Me.LSTLISTAINS.Size = New System.Drawing.Size(387, 148)
        Me.LSTLISTAINS.TabIndex = 2
        '
        'LBLNSE
        '
        Me.LBLNSE.AutoSize = True
        Me.LBLNSE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLNSE.Location = New System.Drawing.Point(12, 9)
        Me.LBLNSE.Name = "LBLNSE"
        Me.LBLNSE.Size = New System.Drawing.Size(65, 16)
        Me.LBLNSE.TabIndex = 3
        Me.LBLNSE.Text = "LBLNSE"
        '
        'FormFTPGERINS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Highlight
        Me.ClientSize = New System.Drawing.Size(421, 268)
        Me.Controls.Add(Me.LBLNSE)
        Me.Controls.Add(Me.LSTLISTAINS)
        Me.Controls.Add(Me.BTSAIR)
        Me.Controls.Add(Me.BTREMOVE)
        Me.Name = "FormFTPGERINS"
        Me.Text = "GERENCIAR INSTALAÇÕES"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BTREMOVE As System.Windows.Forms.Button
    Friend WithEvents BTSAIR As System.Windows.Forms.Button
    Friend WithEvents LSTLISTAINS As System.Windows.Forms.ListBox
    Friend WithEvents LBLNSE As System.Windows.Forms.Label
End Class
