' A window that takes dropped PDF files or folders, reads every page's size with PdfPig on a
' background task, and shows one row per page with its size in millimetres and a size name, plus a
' page total and a per-size summary. The drop handler checks the input, cancels any earlier run,
' clears the shared lists and starts ProcessItems, which walks folders and hands each PDF to
' AnalyzePdf. AnalyzePdf adds pages to allResults, stats and failedFiles under a lock on
' allResults. A continuation on the UI thread then fills the list, the filter, the summary and,
' for file-only drops, the page-range copy buttons. A double-click opens the chosen page in the
' default viewer found through the registry.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports UglyToad.PdfPig

Public Class Form1
    ''' <summary>
    ''' Per-size page counts: one Add per analysed page, cleared with allResults, and read through
    ''' GetSummaryText for the summary label once a run ends.
    ''' </summary>
    Private stats As New PaperStats()
    ''' <summary>
    ''' Source for the run in progress, replaced on every drop; its Token tells the continuation
    ''' whether its own run is still the current one.
    ''' </summary>
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' Set on each drop; range buttons are built only when every dropped item is a .pdf file and
    ''' none is a folder.
    ''' </summary>
    Private isPdfOnlyDrop As Boolean = False
    ''' <summary>
    ''' One entry per analysed page in reading order; the worker fills it and it also serves as the
    ''' lock object for stats and failedFiles.
    ''' </summary>
    Private ReadOnly allResults As New List(Of PageResultItem)
    ''' <summary>
    ''' This holds the display paths of the PDFs that could not be read, for the completion message.
    ''' </summary>
    Private ReadOnly failedFiles As New List(Of String)
    ''' <summary>
    ''' Size name to page-range text such as "1-3,5", filled while the range buttons are built and
    ''' read by their click handler through the button's Tag.
    ''' </summary>
    Private ReadOnly lastAnalysisResults As New Dictionary(Of String, String)
    ''' <summary>
    ''' Folder of the first dropped item, used to turn the relative paths shown in the list back
    ''' into full paths on double-click.
    ''' </summary>
    Private currentRootPath As String = ""
    ''' <summary>
    ''' WithEvents lets the double-click handler bind with Handles although the control is created
    ''' in code.
    ''' </summary>
    Private WithEvents ListView1 As ListView

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "ELBELIA PDF Analyzer"
        Me.MinimumSize = New Size(850, 600)
        ' The window is capped at 1000 by 85% of the working-area height; on a 1920x1040 area that
        ' gives 1000x750 (884 exceeds 750), centred at x = left + 460, 40 pixels below the top.
        Dim wa = Screen.PrimaryScreen.WorkingArea
        Dim w = Math.Min(1000, wa.Width)
        Dim h = Math.Min(750, CInt(wa.Height * 0.85))
        Me.Size = New Size(w, h)
        Dim x = wa.Left + CInt((wa.Width - Me.Width) / 2)
        Dim y = wa.Top + 40
        ' If the window would run past the bottom of the working area it moves to the top edge,
        ' and Math.Max below keeps it from starting left of or above the area.
        If y + Me.Height > wa.Bottom Then y = wa.Top
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(Math.Max(wa.Left, x), Math.Max(wa.Top, y))
        Me.BackColor = Color.FromArgb(245, 246, 248)
        Me.Font = New Font("Segoe UI", 9)
        Me.AllowDrop = True
        CreateUserInterface()
    End Sub

    Private MainTable As TableLayoutPanel
    Private HeaderPanel As Panel
    Private DropPanel As Panel
    Private ResultPanel As Panel
    Private SummaryPanel As Panel
    Private FooterPanel As Panel

    Private LblTitle As Label
    Private LblSubTitle As Label
    Private LblDropIcon As Label
    Private LblDropText As Label
    Private LblPath As Label
    Private LblResultTitle As Label
    Private LblTotalTitle As Label
    Private LblTotalValue As Label
    Private LblSummary As Label
    Private FlowRangeButtons As FlowLayoutPanel
    Private ProgressBar1 As ProgressBar
    Private BtnCopy As Button
    Private BtnCancel As Button
    Private BtnClear As Button
    Private LblFilter As Label
    Private CmbFilter As ComboBox

    ''' <summary>
    ''' Builds every control in code: a five-row table holding header, drop area, result list,
    ''' summary and footer, with the menu strip added first.
    ''' </summary>
    Private Sub CreateUserInterface()
        CreateMenu()
        MainTable = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .BackColor = Color.FromArgb(245, 246, 248)
        }
        MainTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Rows 0, 1, 3 and 4 have fixed heights (78, 100, 125, 60); the result row takes all
        ' remaining height, so only the list grows with the window.
        MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
        MainTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 125))
        MainTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 60))
        HeaderPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(32, 35, 42), .Margin = New Padding(0)}
        LblTitle = New Label() With {.Text = "ELBELIA PDF Analyzer", .ForeColor = Color.White, .Font = New Font("Segoe UI", 20, FontStyle.Bold), .AutoSize = True, .Location = New Point(24, 22)}
        LblSubTitle = New Label() With {.Text = "PDF用紙サイズ解析ツール", .ForeColor = Color.FromArgb(190, 195, 205), .Font = New Font("Segoe UI", 9), .AutoSize = True, .Location = New Point(29, 58)}
        HeaderPanel.Controls.Add(LblTitle)
        HeaderPanel.Controls.Add(LblSubTitle)
        DropPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0)}
        LblDropIcon = New Label() With {.Text = "📄", .Font = New Font("Segoe UI Emoji", 24), .AutoSize = True, .Location = New Point(24, 25)}
        LblDropText = New Label() With {.Text = "PDFまたはフォルダをここにドロップしてください", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(55, 60, 70), .AutoSize = True, .Location = New Point(90, 22)}
        LblPath = New Label() With {.Text = "解析対象：未選択", .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(110, 115, 125), .AutoEllipsis = True, .AutoSize = False, .Location = New Point(90, 52), .Width = 800, .Height = 25}
        DropPanel.Controls.Add(LblDropIcon)
        DropPanel.Controls.Add(LblDropText)
        DropPanel.Controls.Add(LblPath)
        ResultPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(245, 246, 248), .Padding = New Padding(20, 10, 20, 10), .Margin = New Padding(0)}
        Dim tPanel = New Panel() With {.Dock = DockStyle.Top, .Height = 32}
        LblResultTitle = New Label() With {.Text = "解析結果", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(45, 50, 60), .AutoSize = True, .Location = New Point(0, 4)}
        LblFilter = New Label() With {.Text = "フィルタ：", .Font = New Font("Segoe UI", 9), .AutoSize = True, .Location = New Point(120, 7)}
        CmbFilter = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 9), .Width = 130, .Location = New Point(185, 3)}
        CmbFilter.Items.Add("すべて")
        CmbFilter.SelectedIndex = 0
        AddHandler CmbFilter.SelectedIndexChanged, AddressOf CmbFilter_SelectedIndexChanged
        tPanel.Controls.Add(LblResultTitle)
        tPanel.Controls.Add(LblFilter)
        tPanel.Controls.Add(CmbFilter)
        ProgressBar1 = New ProgressBar() With {.Dock = DockStyle.Top, .Height = 5, .Style = ProgressBarStyle.Marquee, .Visible = False}
        ListView1 = New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .GridLines = True, .BorderStyle = BorderStyle.None, .Font = New Font("Segoe UI", 9.5F)}
        ListView1.Columns.Add("パス", 400)
        ListView1.Columns.Add("ページ", 80, HorizontalAlignment.Right)
        ListView1.Columns.Add("横(mm)", 100, HorizontalAlignment.Right)
        ListView1.Columns.Add("縦(mm)", 100, HorizontalAlignment.Right)
        ListView1.Columns.Add("用紙種別", 140, HorizontalAlignment.Left)
        ' Later-added controls dock first, so tPanel takes the top, the thin progress bar goes
        ' just below it, and the list fills what is left.
        ResultPanel.Controls.Add(ListView1)
        ResultPanel.Controls.Add(ProgressBar1)
        ResultPanel.Controls.Add(tPanel)
        SummaryPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0)}
        LblTotalTitle = New Label() With {.Text = "TOTAL PAGES", .Font = New Font("Segoe UI", 8, FontStyle.Bold), .ForeColor = Color.FromArgb(120, 125, 135), .AutoSize = True, .Location = New Point(22, 12)}
        LblTotalValue = New Label() With {.Text = "0", .Font = New Font("Segoe UI", 24, FontStyle.Bold), .ForeColor = Color.FromArgb(35, 40, 50), .AutoSize = True, .Location = New Point(20, 30)}
        LblSummary = New Label() With {.Text = "用紙サイズ集計：---", .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(80, 85, 95), .AutoSize = False, .Location = New Point(180, 12), .Size = New Size(780, 20), .AutoEllipsis = True}
        FlowRangeButtons = New FlowLayoutPanel() With {.Location = New Point(180, 42), .Size = New Size(780, 68), .AutoScroll = True, .WrapContents = False, .BackColor = Color.White, .Visible = False}
        SummaryPanel.Controls.Add(LblTotalTitle)
        SummaryPanel.Controls.Add(LblTotalValue)
        SummaryPanel.Controls.Add(LblSummary)
        SummaryPanel.Controls.Add(FlowRangeButtons)
        FooterPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0)}
        BtnCopy = CreateButton("Excelへコピー", Color.FromArgb(0, 120, 215))
        BtnCancel = CreateButton("キャンセル", Color.FromArgb(190, 65, 65))
        BtnClear = CreateButton("クリア", Color.FromArgb(100, 105, 115))
        BtnCopy.Width = 145
        BtnCancel.Width = 110
        BtnClear.Width = 90
        BtnCancel.Enabled = False
        BtnCopy.Enabled = False
        BtnCopy.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnCancel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtnClear.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        FooterPanel.Controls.Add(BtnCopy)
        FooterPanel.Controls.Add(BtnCancel)
        FooterPanel.Controls.Add(BtnClear)
        AddHandler BtnCopy.Click, AddressOf BtnCopy_Click
        AddHandler BtnCancel.Click, AddressOf BtnCancel_Click
        AddHandler BtnClear.Click, AddressOf BtnClear_Click
        MainTable.Controls.Add(HeaderPanel, 0, 0)
        MainTable.Controls.Add(DropPanel, 0, 1)
        MainTable.Controls.Add(ResultPanel, 0, 2)
        MainTable.Controls.Add(SummaryPanel, 0, 3)
        MainTable.Controls.Add(FooterPanel, 0, 4)
        Me.Controls.Add(MainTable)
        ' Docking is laid out from the back of the z-order forward. The table is brought in front
        ' so the strip is docked first and the filled table sits below it rather than under it.
        MainTable.BringToFront()
        ' The footer buttons are placed only in the Resize handler, so it is called once here to
        ' position them before the first real resize.
        Form1_Resize(Nothing, Nothing)
    End Sub

    Private Sub CreateMenu()
        Dim ms = New MenuStrip() With {.Dock = DockStyle.Top, .Height = 28, .BackColor = Color.White}
        Dim helpMenu As New ToolStripMenuItem("ヘルプ")
        Dim aboutMenu As New ToolStripMenuItem("このソフトについて")
        AddHandler aboutMenu.Click, AddressOf AboutMenu_Click
        helpMenu.DropDownItems.Add(aboutMenu)
        ms.Items.Add(helpMenu)
        Me.MainMenuStrip = ms
        Me.Controls.Add(ms)
    End Sub

    Private Sub AboutMenu_Click(sender As Object, e As EventArgs)
        Using frm As New AboutForm()
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Footer buttons share one flat, borderless look; callers set the width, and the Resize
    ''' handler sets the location.
    ''' </summary>
    Private Function CreateButton(text As String, backColor As Color) As Button
        Dim btn = New Button() With {.Text = text, .BackColor = backColor, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .Height = 36, .Width = 120}
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    ''' <summary>
    ''' Resize also fires while the form is being sized in Load, before the panels exist, hence the
    ''' null checks.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If FooterPanel IsNot Nothing Then
            ' Buttons are laid out right to left with a 20-pixel right margin and 10-pixel gaps;
            ' at a 984-pixel footer, Clear sits at 874, Cancel at 754 and Copy at 599.
            Dim f As Integer = FooterPanel.ClientSize.Width - 20
            BtnClear.Location = New Point(f - BtnClear.Width, 12)
            BtnCancel.Location = New Point(BtnClear.Left - BtnCancel.Width - 10, 12)
            BtnCopy.Location = New Point(BtnCancel.Left - BtnCopy.Width - 10, 12)
            If SummaryPanel IsNot Nothing AndAlso FlowRangeButtons IsNot Nothing Then
                ' Summary label and range strip take the panel width less 200 for the total on the
                ' left; widths of 100 or less leave them unchanged.
                Dim lw As Integer = SummaryPanel.ClientSize.Width - 200
                If lw > 100 Then
                    LblSummary.Width = lw
                    FlowRangeButtons.Width = lw
                End If
            End If
        End If
    End Sub

    Private Sub Form1_DragEnter(sender As Object, e As DragEventArgs) Handles MyBase.DragEnter
        ' Only file-system drops are accepted; other data shows the no-drop cursor.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy Else e.Effect = DragDropEffects.None
    End Sub

    Private Sub Form1_DragDrop(sender As Object, e As DragEventArgs) Handles MyBase.DragDrop
        Try
            ' The Object from GetData is converted to a path array implicitly; text drops fail the
            ' DragEnter test and never get here.
            Dim droppedPaths() As String = e.Data.GetData(DataFormats.FileDrop)
            If droppedPaths Is Nothing OrElse droppedPaths.Length = 0 Then Return
            ' Worked out from extensions alone, before anything is read; a drop of one PDF and one
            ' folder gives False.
            isPdfOnlyDrop = IsAllPdfFiles(droppedPaths)
            Dim hasTarget As Boolean = False
            ' At least one dropped PDF, or a folder holding one in any subfolder, is required
            ' before the current results are discarded; an empty drop leaves the form as it was.
            For Each itemPath In droppedPaths
                If File.Exists(itemPath) Then
                    If Path.GetExtension(itemPath).Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then
                        hasTarget = True
                        Exit For
                    End If
                ElseIf Directory.Exists(itemPath) Then
                    If Directory.GetFiles(itemPath, "*.pdf", SearchOption.AllDirectories).Length > 0 Then
                        hasTarget = True
                        Exit For
                    End If
                End If
            Next
            If Not hasTarget Then
                MessageBox.Show("対象となる PDF ファイルが見つかりませんでした。" & vbCrLf & "※PDFファイル、またはPDFが含まれるフォルダをドロップしてください。", "対象ファイルなし", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Only the first dropped item sets the root: a folder becomes the root itself, and a
            ' file gives its parent folder.
            If Directory.Exists(droppedPaths(0)) Then
                currentRootPath = droppedPaths(0)
            Else
                currentRootPath = Path.GetDirectoryName(droppedPaths(0))
            End If
            ' Each drop replaces the previous results rather than adding to them. A run still going
            ' is cancelled, and the lists are cleared under the worker's lock, so it adds no more.
            If cts IsNot Nothing Then cts.Cancel()
            ListView1.Items.Clear()
            SyncLock allResults
                allResults.Clear()
                stats.Clear()
                failedFiles.Clear()
            End SyncLock
            ClearRangeButtons()
            CmbFilter.Items.Clear()
            CmbFilter.Items.Add("すべて")
            CmbFilter.SelectedIndex = 0
            LblPath.Text = "解析対象：" & droppedPaths(0)
            LblTotalValue.Text = "0"
            LblSummary.Text = "用紙サイズ集計：解析中..."
            ProgressBar1.Visible = True
            BtnCancel.Enabled = True
            BtnCopy.Enabled = False
            cts = New CancellationTokenSource()
            Dim token As CancellationToken = cts.Token
            ' The token is captured for this run; ContinueWith has no options, so it runs whether
            ' the task finishes, is cancelled or throws, and Invoke moves the update to the UI
            ' thread.
            Task.Run(Sub() ProcessItems(droppedPaths, token), token).ContinueWith(Sub(t)
                                                                                      Me.Invoke(Sub()
                                                                                                    ' A run that a later drop replaced leaves the form to it.
                                                                                                    If cts.Token <> token Then Return
                                                                                                    ProgressBar1.Visible = False
                                                                                                    BtnCancel.Enabled = False
                                                                                                    ' A cancellation request makes
                                                                                                    ' ThrowIfCancellationRequested throw
                                                                                                    ' OperationCanceledException for this token, which
                                                                                                    ' ends the task as canceled; any other exception
                                                                                                    ' that escapes ProcessItems ends it as faulted.
                                                                                                    If t.IsCanceled Then
                                                                                                        LblSummary.Text = "用紙サイズ集計：キャンセルされました"
                                                                                                    ElseIf t.IsFaulted Then
                                                                                                        LblSummary.Text = "用紙サイズ集計：エラーが発生しました"
                                                                                                    Else
                                                                                                        ListView1.BeginUpdate()
                                                                                                        Dim itemsToAdd As New List(Of ListViewItem)()
                                                                                                        For Each r In allResults
                                                                                                            Dim li As New ListViewItem(r.FilePath)
                                                                                                            li.SubItems.Add(r.PageNum.ToString())
                                                                                                            li.SubItems.Add(r.WidthMm.ToString("0.0"))
                                                                                                            li.SubItems.Add(r.HeightMm.ToString("0.0"))
                                                                                                            li.SubItems.Add(r.SizeName)
                                                                                                            ' Odd-numbered rows (second, fourth, …) are shaded,
                                                                                                            ' the same banding the filter handler uses.
                                                                                                            If itemsToAdd.Count Mod 2 = 1 Then li.BackColor = Color.FromArgb(248, 249, 251)
                                                                                                            itemsToAdd.Add(li)
                                                                                                        Next
                                                                                                        ListView1.Items.AddRange(itemsToAdd.ToArray())
                                                                                                        ListView1.EndUpdate()
                                                                                                        LblTotalValue.Text = allResults.Count.ToString()
                                                                                                        LblSummary.Text = "用紙サイズ集計：" & stats.GetSummaryText()
                                                                                                        ' Setting the combo back to its first entry raises
                                                                                                        ' SelectedIndexChanged, whose handler rebuilds the
                                                                                                        ' list from allResults.
                                                                                                        UpdateFilterCombo()
                                                                                                        CreateRangeButtonsFromResults()
                                                                                                        BtnCopy.Enabled = allResults.Count > 0
                                                                                                        ' The unreadable files are listed one per line under
                                                                                                        ' a heading, and the icon becomes a warning whenever
                                                                                                        ' the list is not empty.
                                                                                                        Dim failedText = If(failedFiles.Count > 0, vbCrLf & "読み込めなかったファイル：" & vbCrLf & String.Join(vbCrLf, failedFiles), "")
                                                                                                        MessageBox.Show("PDFの解析が完了しました。" & failedText, "完了", MessageBoxButtons.OK, If(failedFiles.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
                                                                                                    End If
                                                                                                End Sub)
                                                                                  End Sub)
        Catch ex As Exception
            MessageBox.Show("ファイルの処理中にエラーが発生しました:" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' True only when every path has a .pdf extension (in any case) and none is an existing folder;
    ''' null or empty input gives False.
    ''' </summary>
    Private Function IsAllPdfFiles(ByVal paths As String()) As Boolean
        If paths Is Nothing OrElse paths.Length = 0 Then Return False
        For Each itemPath In paths
            If Directory.Exists(itemPath) Then Return False
            Dim ext As String = Path.GetExtension(itemPath)
            If String.IsNullOrEmpty(ext) OrElse Not ext.Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Private Sub UpdateFilterCombo()
        ' Known sizes come first in PdfSizeHelper.SizeOrder order; other names follow in the order
        ' they first appear in the results.
        Dim existing = allResults.Select(Function(x) x.SizeName).Distinct().ToList()
        Dim order = PdfSizeHelper.SizeOrder.Where(Function(s) existing.Contains(s)).ToList()
        For Each s In existing : If Not order.Contains(s) Then order.Add(s)
        Next
        CmbFilter.Items.Clear()
        CmbFilter.Items.Add("すべて")
        For Each s In order : CmbFilter.Items.Add(s)
        Next
        CmbFilter.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Runs only after a completed run; page numbers from all dropped files are pooled into one
    ''' list per size name before being turned into range text.
    ''' </summary>
    Private Sub CreateRangeButtonsFromResults()
        ClearRangeButtons()
        If Not isPdfOnlyDrop Then
            FlowRangeButtons.Visible = False
            Return
        End If
        Dim rangesBySize As New Dictionary(Of String, List(Of Integer))()
        For Each r In allResults
            If Not rangesBySize.ContainsKey(r.SizeName) Then rangesBySize(r.SizeName) = New List(Of Integer)()
            rangesBySize(r.SizeName).Add(r.PageNum)
        Next
        ' Same ordering as the filter: known sizes in SizeOrder order, then unknown names in
        ' first-seen order.
        Dim order = PdfSizeHelper.SizeOrder.Where(Function(k) rangesBySize.ContainsKey(k)).ToList()
        For Each k In rangesBySize.Keys : If Not order.Contains(k) Then order.Add(k)
        Next
        For Each s In order
            ' Stored under the size name so the click handler copies this exact text whatever the
            ' button's caption says at the time.
            Dim rs = ConvertToRangeString(rangesBySize(s))
            lastAnalysisResults(s) = rs
            Dim btn = New Button() With {
                .Text = $"{s} をコピー ({rs})", .Tag = s, .AutoSize = True, .Height = 32, .Margin = New Padding(0, 0, 8, 0), .BackColor = Color.FromArgb(230, 242, 255), .ForeColor = Color.FromArgb(0, 80, 160), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold), .Cursor = Cursors.Hand, .Padding = New Padding(8, 2, 8, 2)
            }
            btn.FlatAppearance.BorderColor = Color.FromArgb(180, 210, 245)
            AddHandler btn.Click, AddressOf RangeButton_Click
            FlowRangeButtons.Controls.Add(btn)
        Next
        FlowRangeButtons.Visible = FlowRangeButtons.Controls.Count > 0
    End Sub

    Private Sub RangeButton_Click(sender As Object, e As EventArgs)
        Dim btn = CType(sender, Button)
        Dim sz = btn.Tag.ToString()
        If lastAnalysisResults.ContainsKey(sz) Then
            ' The range text alone is copied, e.g. "1-3,5,7-8", so it can be pasted into a
            ' page-range field of another program.
            Clipboard.SetText(lastAnalysisResults(sz))
            ' A click while the button still shows the copied state copies again but keeps the
            ' first click's timer, which restores the real text and colour.
            If btn.Text = "コピーしました！" Then Return
            Dim originalText = btn.Text
            Dim originalColor = btn.BackColor
            btn.Text = "コピーしました！"
            btn.BackColor = Color.LightGreen
            ' A one-shot Windows Forms timer ticks on the UI thread, so after one second it can
            ' restore the caption and colour directly, then stops and disposes itself.
            Dim t = New System.Windows.Forms.Timer() With {.Interval = 1000}
            AddHandler t.Tick, Sub()
                                   btn.Text = originalText
                                   btn.BackColor = originalColor
                                   t.Stop()
                                   t.Dispose()
                               End Sub
            t.Start()
        End If
    End Sub

    ''' <summary>
    ''' Turns page numbers into comma-separated runs: 5,1,2,3,7,8 sorts to 1,2,3,5,7,8 and gives
    ''' "1-3,5,7-8"; an empty or null list gives "".
    ''' </summary>
    Private Function ConvertToRangeString(pageNumbers As List(Of Integer)) As String
        If pageNumbers Is Nothing OrElse pageNumbers.Count = 0 Then Return ""
        ' Sorts the caller's list in place; the run detection below needs ascending order.
        pageNumbers.Sort()
        Dim result As New List(Of String)
        Dim s = pageNumbers(0)
        Dim e = pageNumbers(0)
        ' A number that is one more than the current end extends the run; anything else closes it,
        ' writing a lone number as "5" and a longer run as "s-e".
        For i = 1 To pageNumbers.Count - 1
            If pageNumbers(i) = e + 1 Then
                e = pageNumbers(i)
            Else
                result.Add(If(s = e, s.ToString(), $"{s}-{e}"))
                s = pageNumbers(i)
                e = pageNumbers(i)
            End If
        Next
        result.Add(If(s = e, s.ToString(), $"{s}-{e}"))
        Return String.Join(",", result)
    End Function

    ''' <summary>
    ''' Also empties the stored range texts so no old size can be copied after the buttons are
    ''' rebuilt.
    ''' </summary>
    Private Sub ClearRangeButtons()
        lastAnalysisResults.Clear()
        ' Clear alone keeps the removed buttons' window handles and fonts, so they are disposed.
        For Each c In FlowRangeButtons.Controls.Cast(Of Control)().ToList() : c.Dispose() : c.Font.Dispose() : Next
        FlowRangeButtons.Controls.Clear()
        FlowRangeButtons.Visible = False
    End Sub

    ''' <summary>
    ''' The first column holds the display path and the second the page number, as written by the
    ''' continuation and the filter handler.
    ''' </summary>
    Private Sub ListView1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ListView1.MouseDoubleClick
        If ListView1.SelectedItems.Count = 0 Then Return
        Dim item = ListView1.SelectedItems(0)
        Dim pathInList As String = item.Text
        If pathInList.StartsWith("Error:") Then Return
        Dim fullPath As String = pathInList
        ' Relative display paths are joined to the root; if the root is not an existing folder,
        ' its parent folder is used instead.
        If Not Path.IsPathRooted(pathInList) Then
            If Directory.Exists(currentRootPath) Then
                fullPath = Path.Combine(currentRootPath, pathInList)
            Else
                Dim parentDir As String = Path.GetDirectoryName(currentRootPath)
                If Not String.IsNullOrEmpty(parentDir) Then
                    fullPath = Path.Combine(parentDir, pathInList)
                End If
            End If
        End If
        Dim pageNum As Integer = 1
        If item.SubItems.Count > 1 Then
            ' Rows are always written with a page column; if the text did not parse, TryParse
            ' would leave 0 rather than the default 1.
            Integer.TryParse(item.SubItems(1).Text, pageNum)
        End If
        If File.Exists(fullPath) Then
            OpenPdfAtPage(fullPath, pageNum)
        Else
            MessageBox.Show("指定されたファイルが見つかりません。" & vbCrLf & fullPath, "ファイル不在", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Tries three routes in turn: the registry default viewer started directly, then a file URI
    ''' with a page fragment through the shell, then the plain file through the shell.
    ''' </summary>
    Private Sub OpenPdfAtPage(fullPath As String, pageNumber As Integer)
        Try
            Dim pdfAppPath As String = GetDefaultPdfAppPath()
            If Not String.IsNullOrEmpty(pdfAppPath) AndAlso File.Exists(pdfAppPath) Then
                Dim appName As String = Path.GetFileName(pdfAppPath).ToLower()
                Dim psi = New ProcessStartInfo() With {.FileName = pdfAppPath, .UseShellExecute = False}
                ' The two executable names checked here take the page as an /A "page=N" switch;
                ' any other viewer gets the path with a #page=N suffix as its only argument.
                If appName.Contains("acrord32.exe") OrElse appName.Contains("acrobat.exe") Then
                    psi.Arguments = $"/A ""page={pageNumber}"" ""{fullPath}"""
                Else
                    psi.Arguments = $"""{fullPath}#page={pageNumber}"""
                End If
                Process.Start(psi)
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            Dim fileUrl As String = New Uri(fullPath).AbsoluteUri & $"#page={pageNumber}"
            Dim psi = New ProcessStartInfo() With {.FileName = fileUrl, .UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            ' Last route opens the file with no page; an exception here is not caught, so it
            ' reaches the event handler's caller.
            Process.Start(New ProcessStartInfo(fullPath) With {.UseShellExecute = True})
        End Try
    End Sub

    ''' <summary>
    ''' Reads the user's chosen ProgId for .pdf, then that ProgId's open command, and returns only
    ''' the executable part; any missing key or error returns an empty string.
    ''' </summary>
    Private Function GetDefaultPdfAppPath() As String
        Try
            Using userChoiceKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.pdf\UserChoice")
                If userChoiceKey IsNot Nothing Then
                    Dim progId = userChoiceKey.GetValue("ProgId")
                    If progId IsNot Nothing Then
                        Using commandKey = Registry.ClassesRoot.OpenSubKey($"{progId.ToString()}\shell\open\command")
                            If commandKey IsNot Nothing Then
                                Dim commandStr As String = Convert.ToString(commandKey.GetValue(""))
                                If Not String.IsNullOrEmpty(commandStr) Then
                                    ' For a quoted command such as "C:\Program Files\App\app.exe"
                                    ' "%1", the text between the first two quotes is returned.
                                    If commandStr.StartsWith("""") Then
                                        Dim endQuote = commandStr.IndexOf("""", 1)
                                        If endQuote > 0 Then Return commandStr.Substring(1, endQuote - 1)
                                    Else
                                        ' An unquoted command is cut at its first space, so it
                                        ' works only for executable paths with no spaces.
                                        Dim spaceIndex = commandStr.IndexOf(" ")
                                        If spaceIndex > 0 Then Return commandStr.Substring(0, spaceIndex)
                                        Return commandStr
                                    End If
                                End If
                            End If
                        End Using
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Private Sub CmbFilter_SelectedIndexChanged(sender As Object, e As EventArgs)
        If CmbFilter.SelectedItem Is Nothing Then Return
        Dim filter As String = CmbFilter.SelectedItem.ToString()
        ListView1.BeginUpdate()
        ListView1.Items.Clear()
        ' "すべて" shows every result; any other entry shows only pages whose size name matches
        ' exactly.
        Dim filtered = If(filter = "すべて", allResults, allResults.Where(Function(x) x.SizeName = filter).ToList())
        For Each res In filtered
            Dim item As New ListViewItem(res.FilePath)
            item.SubItems.Add(res.PageNum.ToString())
            item.SubItems.Add(res.WidthMm.ToString("0.0"))
            item.SubItems.Add(res.HeightMm.ToString("0.0"))
            item.SubItems.Add(res.SizeName)
            ' Banding follows the count of rows already added, so it stays even after filtering.
            If ListView1.Items.Count Mod 2 = 0 Then item.BackColor = Color.White Else item.BackColor = Color.FromArgb(248, 249, 251)
            ListView1.Items.Add(item)
        Next
        ListView1.EndUpdate()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        ' The continuation, not this handler, writes the cancelled text once the worker stops at
        ' its next token check.
        If cts IsNot Nothing Then cts.Cancel() : BtnCancel.Enabled = False
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs)
        ' A run still going is cancelled, as on a new drop, so it adds nothing after the clear.
        If cts IsNot Nothing Then cts.Cancel()
        ListView1.Items.Clear()
        SyncLock allResults
            allResults.Clear()
            stats.Clear()
        End SyncLock
        ClearRangeButtons()
        ' Resets the range-button mode so nothing from the cleared run is used again.
        isPdfOnlyDrop = False
        CmbFilter.Items.Clear()
        CmbFilter.Items.Add("すべて")
        CmbFilter.SelectedIndex = 0
        LblPath.Text = "解析対象：未選択"
        LblTotalValue.Text = "0"
        LblSummary.Text = "用紙サイズ集計：---"
        BtnCopy.Enabled = False
    End Sub

    ''' <summary>
    ''' Copies only the rows the list shows, so an active filter limits the copy; tab-separated
    ''' lines with a header row paste into spreadsheet columns.
    ''' </summary>
    Private Sub BtnCopy_Click(sender As Object, e As EventArgs)
        If ListView1.Items.Count = 0 Then MessageBox.Show("コピーする解析結果がありません。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("パス" & vbTab & "ページ" & vbTab & "横(mm)" & vbTab & "縦(mm)" & vbTab & "用紙種別")
        For Each i As ListViewItem In ListView1.Items
            sb.AppendLine(i.SubItems(0).Text & vbTab & i.SubItems(1).Text & vbTab & i.SubItems(2).Text & vbTab & i.SubItems(3).Text & vbTab & i.SubItems(4).Text)
        Next
        Clipboard.SetText(sb.ToString())
        MessageBox.Show("解析結果をクリップボードにコピーしました。" & vbCrLf & "Excelに貼り付けできます。", "コピー完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Runs on the worker task; folders are searched recursively and dropped files are analysed
    ''' directly, with the token checked before each item and each file.
    ''' </summary>
    Private Sub ProcessItems(ByVal droppedPaths As String(), token As CancellationToken)
        For Each itemPath In droppedPaths
            token.ThrowIfCancellationRequested()
            If Directory.Exists(itemPath) Then
                Dim files = Directory.GetFiles(itemPath, "*.pdf", SearchOption.AllDirectories)
                ' For "C:\docs\" the trimmed length is 7, so "C:\docs\sub\a.pdf" becomes
                ' "\sub\a.pdf" and then "sub\a.pdf" once the leading separator is removed.
                Dim baseLen = itemPath.TrimEnd(Path.DirectorySeparatorChar).Length
                For Each f In files
                    token.ThrowIfCancellationRequested()
                    Dim rel = f.Substring(baseLen).TrimStart(Path.DirectorySeparatorChar)
                    AnalyzePdf(f, rel, token)
                Next
            ElseIf File.Exists(itemPath) AndAlso itemPath.ToLower().EndsWith(".pdf") Then
                AnalyzePdf(itemPath, Path.GetFileName(itemPath), token)
            End If
        Next
        token.ThrowIfCancellationRequested()
    End Sub

    Private Sub AnalyzePdf(fullPath As String, displayPath As String, token As CancellationToken)
        ' An unreadable PDF adds no rows; its path goes to failedFiles for the completion message.
        ' A cancel raised inside the page loop ends only this document; the next token check in
        ' ProcessItems, or the one after its last item, then stops the run.
        Try
            Using doc = PdfDocument.Open(fullPath)
                Dim pageNum As Integer = 1
                For Each pg In doc.GetPages()
                    token.ThrowIfCancellationRequested()
                    Dim pName = PdfSizeHelper.GetPaperSizeName(pg.Width, pg.Height)
                    ' PDF page sizes are in points of 1/72 inch, so mm = pt × 25.4 / 72; an A4
                    ' page of 595.28 × 841.89 pt gives 210.0 × 297.0 mm. The size name is looked
                    ' up from the raw point values.
                    Dim wMm = Math.Round(pg.Width * 25.4 / 72.0, 1)
                    Dim hMm = Math.Round(pg.Height * 25.4 / 72.0, 1)
                    Dim ri = New PageResultItem With {.FilePath = displayPath, .PageNum = pageNum, .WidthMm = wMm, .HeightMm = hMm, .SizeName = pName}
                    ' The list is filled on the worker task and read on the UI thread only after
                    ' the continuation runs. A drop or clear cancels the run before it clears the
                    ' lists under this lock, so the check here keeps a stale page out.
                    SyncLock allResults : token.ThrowIfCancellationRequested() : stats.Add(pName) : allResults.Add(ri) : End SyncLock
                    pageNum += 1
                Next
            End Using
        Catch ex As Exception
            SyncLock allResults
                If Not token.IsCancellationRequested Then failedFiles.Add(displayPath)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' One row of output for one page: FilePath is the display path (relative to a dropped folder,
    ''' or just the file name), PageNum counts from 1, and the sizes are rounded to 0.1 mm.
    ''' </summary>
    Private Class PageResultItem
        Public Property FilePath As String
        Public Property PageNum As Integer
        Public Property WidthMm As Double
        Public Property HeightMm As Double
        Public Property SizeName As String
    End Class
End Class
