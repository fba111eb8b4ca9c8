<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Converter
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
        Me.WordFileLabel = New System.Windows.Forms.Label()
        Me.WordFileTextBox = New System.Windows.Forms.TextBox()
        Me.OutputFolderLabel = New System.Windows.Forms.Label()
        Me.OutputFolderTextBox = New System.Windows.Forms.TextBox()
        Me.ConvertButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'WordFileLabel
        '
        Me.WordFileLabel.AutoSize = True
        Me.WordFileLabel.Location = New System.Drawing.Point(12, 15)
        Me.WordFileLabel.Name = "WordFileLabel"
        Me.WordFileLabel.Text = "Word file:"
        '
        'WordFileTextBox
        '
        Me.WordFileTextBox.Location = New System.Drawing.Point(96, 12)
        Me.WordFileTextBox.Name = "WordFileTextBox"
        Me.WordFileTextBox.Size = New System.Drawing.Size(184, 20)
        Me.WordFileTextBox.TabIndex = 0
        '
        'OutputFolderLabel
        '
        Me.OutputFolderLabel.AutoSize = True
        Me.OutputFolderLabel.Location = New System.Drawing.Point(12, 41)
        Me.OutputFolderLabel.Name = "OutputFolderLabel"
        Me.OutputFolderLabel.Text = "Output folder:"
        '
        'OutputFolderTextBox
        '
        Me.OutputFolderTextBox.Location = New System.Drawing.Point(96, 38)
        Me.OutputFolderTextBox.Name = "OutputFolderTextBox"
        Me.OutputFolderTextBox.Size = New System.Drawing.Size(184, 20)
        Me.OutputFolderTextBox.TabIndex = 1
        '
        'ConvertButton
        '
        Me.ConvertButton.Location = New System.Drawing.Point(96, 64)
        Me.ConvertButton.Name = "ConvertButton"
        Me.ConvertButton.Size = New System.Drawing.Size(75, 23)
        Me.ConvertButton.TabIndex = 2
        Me.ConvertButton.Text = "Convert"
        '
        'Converter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 262)
        Me.Controls.Add(Me.WordFileLabel)
        Me.Controls.Add(Me.WordFileTextBox)
        Me.Controls.Add(Me.OutputFolderLabel)
        Me.Controls.Add(Me.OutputFolderTextBox)
        Me.Controls.Add(Me.ConvertButton)
        Me.Name = "Converter"
        Me.Text = "Converter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents WordFileLabel As System.Windows.Forms.Label
    Friend WithEvents WordFileTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OutputFolderLabel As System.Windows.Forms.Label
    Friend WithEvents OutputFolderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ConvertButton As System.Windows.Forms.Button

End Class
