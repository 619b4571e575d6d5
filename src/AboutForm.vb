''' <summary>
''' This is the ヘルプ > このソフトについて dialog: the program's name, subtitle and version.
''' </summary>
Public Class AboutForm
    Inherits Form

    Private LblTitle As Label
    Private LblSubTitle As Label
    Private LblVersion As Label
    Private BtnOk As Button

    ''' <summary>
    ''' Builds the whole dialog in code: a dark header panel docked at the top holds the title and
    ''' subtitle, and the version label and close button sit below it among the form's own controls.
    ''' </summary>
    Public Sub New()
        Me.Text = "このソフトについて"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(400, 190)
        Me.BackColor = Color.FromArgb(245, 246, 248)
        Me.Font = New Font("Segoe UI", 9)
        Dim header = New Panel() With {.Dock = DockStyle.Top, .Height = 90, .BackColor = Color.FromArgb(32, 35, 42)}
        LblTitle = New Label() With {.Text = "ELBELIA PDF Analyzer", .ForeColor = Color.White, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .AutoSize = True, .Location = New Point(20, 18)}
        LblSubTitle = New Label() With {.Text = "PDF用紙サイズ解析ツール", .ForeColor = Color.FromArgb(190, 195, 205), .Font = New Font("Segoe UI", 9), .AutoSize = True, .Location = New Point(24, 58)}
        header.Controls.Add(LblTitle)
        header.Controls.Add(LblSubTitle)
        ' The version comes from the assembly that declares AboutForm, so it follows that
        ' assembly's version and not a fixed string; J11 checks this same value.
        LblVersion = New Label() With {.Text = "バージョン " & GetType(AboutForm).Assembly.GetName().Version.ToString(), .ForeColor = Color.FromArgb(80, 85, 95), .AutoSize = True, .Location = New Point(24, 110)}
        ' DialogResult OK makes a click close the dialog when it is shown modally, with no Click
        ' handler needed.
        BtnOk = New Button() With {.Text = "閉じる", .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Size = New Size(100, 34), .Location = New Point(280, 142), .DialogResult = DialogResult.OK}
        BtnOk.FlatAppearance.BorderSize = 0
        Me.Controls.Add(header)
        Me.Controls.Add(LblVersion)
        Me.Controls.Add(BtnOk)
        ' AcceptButton lets Enter close the dialog through the same button.
        Me.AcceptButton = BtnOk
    End Sub
End Class
