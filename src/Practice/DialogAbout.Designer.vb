Namespace Practice
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAbout
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelName = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.LabelLicense = New System.Windows.Forms.Label()
        Me.LabelTextBoxPassCode = New System.Windows.Forms.Label()
        Me.TextBoxPassCode = New System.Windows.Forms.TextBox()
        Me.ButtonRegist = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'LabelName
        '
        Me.LabelName.Name = "LabelName"
        Me.LabelName.AutoSize = True
        Me.TableLayoutPanel1.Controls.Add(Me.LabelName, 0, 0)
        '
        'LabelVersion
        '
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.AutoSize = True
        Me.TableLayoutPanel1.Controls.Add(Me.LabelVersion, 0, 1)
        '
        'LabelLicense
        '
        Me.LabelLicense.Name = "LabelLicense"
        Me.LabelLicense.AutoSize = True
        Me.TableLayoutPanel1.Controls.Add(Me.LabelLicense, 0, 2)
        '
        'TextBoxPassCode
        '
        Me.LabelTextBoxPassCode.AutoSize = True
        Me.LabelTextBoxPassCode.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxPassCode.Name = "LabelTextBoxPassCode"
        Me.LabelTextBoxPassCode.Text = "Pass code"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxPassCode, 0, 3)
        Me.TextBoxPassCode.Name = "TextBoxPassCode"
        Me.TextBoxPassCode.Size = New System.Drawing.Size(200, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxPassCode, 1, 3)
        '
        'ButtonRegist
        '
        Me.ButtonRegist.Name = "ButtonRegist"
        Me.ButtonRegist.AutoSize = True
        Me.ButtonRegist.Text = "Register licence"
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonRegist, 0, 4)
        '
        'ButtonOK
        '
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.AutoSize = True
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonOK, 0, 5)
        Me.TableLayoutPanel1.RowCount = 6
        '
        'DialogAbout
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogAbout"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.AcceptButton = Me.ButtonOK
        Me.CancelButton = Me.ButtonOK
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents LabelLicense As System.Windows.Forms.Label
    Friend WithEvents LabelTextBoxPassCode As System.Windows.Forms.Label
    Friend WithEvents TextBoxPassCode As System.Windows.Forms.TextBox
    Friend WithEvents ButtonRegist As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
End Class
End Namespace
