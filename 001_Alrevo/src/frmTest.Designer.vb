Namespace Alrevo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTest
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
        Me.txtTest = New System.Windows.Forms.TextBox()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.btnFixIDs = New System.Windows.Forms.Button()
        Me.btnFixText = New System.Windows.Forms.Button()
        Me.btnAutoCreate = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnFixConcurrency = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtTest
        '
        Me.txtTest.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTest.Location = New System.Drawing.Point(16, 120)
        Me.txtTest.Multiline = True
        Me.txtTest.Name = "txtTest"
        Me.txtTest.ReadOnly = True
        Me.txtTest.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTest.Size = New System.Drawing.Size(464, 96)
        Me.txtTest.TabIndex = 0
        '
        'btnTest
        '
        Me.btnTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTest.Location = New System.Drawing.Point(16, 232)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(144, 32)
        Me.btnTest.TabIndex = 1
        Me.btnTest.Text = "Test"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'btnFixIDs
        '
        Me.btnFixIDs.Location = New System.Drawing.Point(176, 16)
        Me.btnFixIDs.Name = "btnFixIDs"
        Me.btnFixIDs.Size = New System.Drawing.Size(144, 32)
        Me.btnFixIDs.TabIndex = 2
        Me.btnFixIDs.Text = "Fix IDs"
        Me.btnFixIDs.UseVisualStyleBackColor = True
        '
        'btnFixText
        '
        Me.btnFixText.Location = New System.Drawing.Point(336, 16)
        Me.btnFixText.Name = "btnFixText"
        Me.btnFixText.Size = New System.Drawing.Size(144, 32)
        Me.btnFixText.TabIndex = 3
        Me.btnFixText.Text = "Fix Text"
        Me.btnFixText.UseVisualStyleBackColor = True
        '
        'btnAutoCreate
        '
        Me.btnAutoCreate.Location = New System.Drawing.Point(16, 16)
        Me.btnAutoCreate.Name = "btnAutoCreate"
        Me.btnAutoCreate.Size = New System.Drawing.Size(144, 32)
        Me.btnAutoCreate.TabIndex = 4
        Me.btnAutoCreate.Text = "Auto Create Links"
        Me.btnAutoCreate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(336, 232)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(144, 32)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnFixConcurrency
        '
        Me.btnFixConcurrency.Location = New System.Drawing.Point(16, 64)
        Me.btnFixConcurrency.Name = "btnFixConcurrency"
        Me.btnFixConcurrency.Size = New System.Drawing.Size(144, 32)
        Me.btnFixConcurrency.TabIndex = 6
        Me.btnFixConcurrency.Text = "Fix Concurrency"
        Me.btnFixConcurrency.UseVisualStyleBackColor = True
        '
        'frmTest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 281)
        Me.Controls.Add(Me.btnFixConcurrency)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnAutoCreate)
        Me.Controls.Add(Me.btnFixText)
        Me.Controls.Add(Me.btnFixIDs)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.txtTest)
        Me.Name = "frmTest"
        Me.Text = "Test and Debug"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtTest As System.Windows.Forms.TextBox
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents btnFixIDs As System.Windows.Forms.Button
    Friend WithEvents btnFixText As System.Windows.Forms.Button
    Friend WithEvents btnAutoCreate As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnFixConcurrency As System.Windows.Forms.Button
End Class
End Namespace
