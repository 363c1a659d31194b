<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XeroQuoteResult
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(XeroQuoteResult))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.qResult = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.qFile = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.qCust = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.qNum = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Button1.Image = My.Resources.Resources.TheTick
        Me.Button1.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.Button1.Location = New System.Drawing.Point(120, 250)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(107, 81)
        Me.Button1.TabIndex = 15
        Me.Button1.Text = "Continue"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'qResult
        '
        Me.qResult.BackColor = System.Drawing.SystemColors.Menu
        Me.qResult.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.qResult.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.qResult.Location = New System.Drawing.Point(120, 151)
        Me.qResult.Multiline = True
        Me.qResult.Name = "qResult"
        Me.qResult.Size = New System.Drawing.Size(309, 76)
        Me.qResult.TabIndex = 14
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 105)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(98, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Measure File Name"
        '
        'qFile
        '
        Me.qFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.qFile.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.qFile.Location = New System.Drawing.Point(120, 103)
        Me.qFile.Name = "qFile"
        Me.qFile.Size = New System.Drawing.Size(309, 24)
        Me.qFile.TabIndex = 12
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(63, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Customer"
        '
        'qCust
        '
        Me.qCust.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.qCust.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.qCust.Location = New System.Drawing.Point(120, 62)
        Me.qCust.Name = "qCust"
        Me.qCust.Size = New System.Drawing.Size(309, 24)
        Me.qCust.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(38, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Quote Number"
        '
        'qNum
        '
        Me.qNum.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.qNum.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.qNum.Location = New System.Drawing.Point(120, 23)
        Me.qNum.Name = "qNum"
        Me.qNum.Size = New System.Drawing.Size(309, 24)
        Me.qNum.TabIndex = 8
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'XeroQuoteResult
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(548, 388)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.qResult)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.qFile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.qCust)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.qNum)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "XeroQuoteResult"
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Xero Quote Loading App Ver 1.0.0"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button1 As Button
    Friend WithEvents qResult As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents qFile As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents qCust As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents qNum As TextBox
    Friend WithEvents Timer1 As Timer
End Class
