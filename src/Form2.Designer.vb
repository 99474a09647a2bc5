<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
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
        Me.TLP_Parametry = New System.Windows.Forms.TableLayoutPanel()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.Button_Anuluj = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TLP_Parametry
        '
        Me.TLP_Parametry.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLP_Parametry.AutoScroll = True
        Me.TLP_Parametry.ColumnCount = 2
        Me.TLP_Parametry.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60.0!))
        Me.TLP_Parametry.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TLP_Parametry.Location = New System.Drawing.Point(12, 12)
        Me.TLP_Parametry.Name = "TLP_Parametry"
        Me.TLP_Parametry.Size = New System.Drawing.Size(560, 150)
        Me.TLP_Parametry.TabIndex = 0
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.Location = New System.Drawing.Point(416, 176)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(75, 23)
        Me.Button_Zapisz.TabIndex = 1
        Me.Button_Zapisz.Text = "Zapisz"
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'Button_Anuluj
        '
        Me.Button_Anuluj.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Anuluj.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_Anuluj.Location = New System.Drawing.Point(497, 176)
        Me.Button_Anuluj.Name = "Button_Anuluj"
        Me.Button_Anuluj.Size = New System.Drawing.Size(75, 23)
        Me.Button_Anuluj.TabIndex = 2
        Me.Button_Anuluj.Text = "Anuluj"
        Me.Button_Anuluj.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AcceptButton = Me.Button_Zapisz
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button_Anuluj
        Me.ClientSize = New System.Drawing.Size(584, 211)
        Me.Controls.Add(Me.Button_Anuluj)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.TLP_Parametry)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Konfiguracja"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TLP_Parametry As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents Button_Anuluj As System.Windows.Forms.Button

End Class
