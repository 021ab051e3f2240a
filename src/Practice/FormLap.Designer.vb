Namespace Practice
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLap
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
        Me.LabelTextBoxSession = New System.Windows.Forms.Label()
        Me.TextBoxSession = New System.Windows.Forms.TextBox()
        Me.LabelTextBoxLap = New System.Windows.Forms.Label()
        Me.TextBoxLap = New System.Windows.Forms.TextBox()
        Me.LabelTextBoxLapTime = New System.Windows.Forms.Label()
        Me.TextBoxLapTime = New System.Windows.Forms.TextBox()
        Me.LabelTextBoxState = New System.Windows.Forms.Label()
        Me.TextBoxState = New System.Windows.Forms.TextBox()
        Me.ButtonDelete = New System.Windows.Forms.Button()
        Me.ButtonUnDelete = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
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
        'TextBoxSession
        '
        Me.LabelTextBoxSession.AutoSize = True
        Me.LabelTextBoxSession.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxSession.Name = "LabelTextBoxSession"
        Me.LabelTextBoxSession.Text = "Session"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxSession, 0, 0)
        Me.TextBoxSession.Name = "TextBoxSession"
        Me.TextBoxSession.ReadOnly = True
        Me.TextBoxSession.Size = New System.Drawing.Size(120, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxSession, 1, 0)
        '
        'TextBoxLap
        '
        Me.LabelTextBoxLap.AutoSize = True
        Me.LabelTextBoxLap.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxLap.Name = "LabelTextBoxLap"
        Me.LabelTextBoxLap.Text = "Lap"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxLap, 0, 1)
        Me.TextBoxLap.Name = "TextBoxLap"
        Me.TextBoxLap.ReadOnly = True
        Me.TextBoxLap.Size = New System.Drawing.Size(120, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxLap, 1, 1)
        '
        'TextBoxLapTime
        '
        Me.LabelTextBoxLapTime.AutoSize = True
        Me.LabelTextBoxLapTime.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxLapTime.Name = "LabelTextBoxLapTime"
        Me.LabelTextBoxLapTime.Text = "Lap time"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxLapTime, 0, 2)
        Me.TextBoxLapTime.Name = "TextBoxLapTime"
        Me.TextBoxLapTime.ReadOnly = True
        Me.TextBoxLapTime.Size = New System.Drawing.Size(120, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxLapTime, 1, 2)
        '
        'TextBoxState
        '
        Me.LabelTextBoxState.AutoSize = True
        Me.LabelTextBoxState.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxState.Name = "LabelTextBoxState"
        Me.LabelTextBoxState.Text = "State"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxState, 0, 3)
        Me.TextBoxState.Name = "TextBoxState"
        Me.TextBoxState.ReadOnly = True
        Me.TextBoxState.Size = New System.Drawing.Size(120, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxState, 1, 3)
        '
        'ButtonDelete
        '
        Me.ButtonDelete.Name = "ButtonDelete"
        Me.ButtonDelete.AutoSize = True
        Me.ButtonDelete.Text = "Delete lap"
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonDelete, 0, 4)
        '
        'ButtonUnDelete
        '
        Me.ButtonUnDelete.Name = "ButtonUnDelete"
        Me.ButtonUnDelete.AutoSize = True
        Me.ButtonUnDelete.Text = "Undelete lap"
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonUnDelete, 0, 5)
        '
        'ButtonClose
        '
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.AutoSize = True
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonClose, 0, 6)
        Me.TableLayoutPanel1.RowCount = 7
        '
        'FormLap
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLap"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Lap Edit"
        Me.CancelButton = Me.ButtonClose
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelTextBoxSession As System.Windows.Forms.Label
    Friend WithEvents TextBoxSession As System.Windows.Forms.TextBox
    Friend WithEvents LabelTextBoxLap As System.Windows.Forms.Label
    Friend WithEvents TextBoxLap As System.Windows.Forms.TextBox
    Friend WithEvents LabelTextBoxLapTime As System.Windows.Forms.Label
    Friend WithEvents TextBoxLapTime As System.Windows.Forms.TextBox
    Friend WithEvents LabelTextBoxState As System.Windows.Forms.Label
    Friend WithEvents TextBoxState As System.Windows.Forms.TextBox
    Friend WithEvents ButtonDelete As System.Windows.Forms.Button
    Friend WithEvents ButtonUnDelete As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
End Class
End Namespace
