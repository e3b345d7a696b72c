<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LabelsFromJson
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
        LstLabels = New ListBox()
        ButtonLoadJson = New Button()
        ButtonPreviewLabel = New Button()
        Button3 = New Button()
        Button4 = New Button()
        SuspendLayout()
        ' 
        ' LstLabels
        ' 
        LstLabels.FormattingEnabled = True
        LstLabels.Location = New Point(10, 3)
        LstLabels.Name = "LstLabels"
        LstLabels.Size = New Size(315, 439)
        LstLabels.TabIndex = 0
        ' 
        ' ButtonLoadJson
        ' 
        ButtonLoadJson.Location = New Point(660, 14)
        ButtonLoadJson.Name = "ButtonLoadJson"
        ButtonLoadJson.Size = New Size(89, 32)
        ButtonLoadJson.TabIndex = 1
        ButtonLoadJson.Text = "ButtonLoadJson"
        ButtonLoadJson.UseVisualStyleBackColor = True
        ' 
        ' ButtonPreviewLabel
        ' 
        ButtonPreviewLabel.Location = New Point(657, 62)
        ButtonPreviewLabel.Name = "ButtonPreviewLabel"
        ButtonPreviewLabel.Size = New Size(96, 31)
        ButtonPreviewLabel.TabIndex = 2
        ButtonPreviewLabel.Text = "ButtonPreviewLabel"
        ButtonPreviewLabel.UseVisualStyleBackColor = True
        ' 
        ' Button3
        ' 
        Button3.Location = New Point(652, 113)
        Button3.Name = "Button3"
        Button3.Size = New Size(102, 38)
        Button3.TabIndex = 3
        Button3.Text = "Button3"
        Button3.UseVisualStyleBackColor = True
        ' 
        ' Button4
        ' 
        Button4.Location = New Point(651, 170)
        Button4.Name = "Button4"
        Button4.Size = New Size(108, 40)
        Button4.TabIndex = 4
        Button4.Text = "Button4"
        Button4.UseVisualStyleBackColor = True
        ' 
        ' LabelsFromJson
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 619)
        Controls.Add(Button4)
        Controls.Add(Button3)
        Controls.Add(ButtonPreviewLabel)
        Controls.Add(ButtonLoadJson)
        Controls.Add(LstLabels)
        Name = "LabelsFromJson"
        Text = "LabelsFromJson"
        ResumeLayout(False)
    End Sub

    Friend WithEvents LstLabels As ListBox
    Friend WithEvents ButtonLoadJson As Button
    Friend WithEvents ButtonPreviewLabel As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
End Class
