''' <summary>
''' One test for each job of JOBS.md, through Form1 as the program joins it.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Checks the first screen before any drop: the table sits below the menu, the list has its
    ''' five columns, the filter shows only すべて, the totals are empty and the About item is first in
    ''' the first menu.
    ''' </summary>
    <Fact>
    Public Sub J1_StartShowsTheMainWindow()
        Using f = ShowForm()
            Dim table = Field(Of TableLayoutPanel)(f, "MainTable")
            Assert.True(table.Top >= f.MainMenuStrip.Bottom, "the menu strip covers the header")
            Assert.Equal(5, table.Controls.Count)
            Dim list = Field(Of ListView)(f, "_ListView1")
            Assert.Equal({"パス", "ページ", "横(mm)", "縦(mm)", "用紙種別"}, list.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text))
            Assert.Equal("すべて", Field(Of ComboBox)(f, "CmbFilter").Text)
            Assert.Equal("0", Field(Of Label)(f, "LblTotalValue").Text)
            Assert.Equal("用紙サイズ集計：---", Field(Of Label)(f, "LblSummary").Text)
            Dim copy = Field(Of Button)(f, "BtnCopy"), cancel = Field(Of Button)(f, "BtnCancel"), clear = Field(Of Button)(f, "BtnClear")
            ' Each button's right edge must be left of the next one's left edge, so copy, cancel
            ' and clear run left to right without overlap and the last stays inside its parent's
            ' client area.
            Assert.True(copy.Left > 0 AndAlso copy.Right < cancel.Left AndAlso cancel.Right < clear.Left AndAlso clear.Right <= clear.Parent.ClientSize.Width)
            Assert.Equal("このソフトについて", CType(f.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(0).Text)
        End Using
    End Sub

    ''' <summary>
    ''' Expects a drop of three files to list every page except those of a file that is not a PDF,
    ''' and to fill the totals, summary, filter and range buttons from them.
    ''' </summary>
    <Fact>
    Public Sub J2_DroppedPdfFilesListEveryPage()
        Dim dir = NewFolder()
        ' 595.28 x 841.89 pt gives 210.0 x 297.0 mm and 1190.55 pt gives 420.0 mm, while 515.91 x
        ' 728.5 pt gives 182.0 x 257.0 mm, all within tolerance of A4, A3 and B5.
        Dim a = MakePdf(Path.Combine(dir, "a.pdf"), A4W, A4H, A3L, A4H, 515.91, 728.5)
        ' 300 pt is 105.8 mm, which matches no size and so falls under 規格外.
        Dim b = MakePdf(Path.Combine(dir, "b.pdf"), 300, 300, A4W, A4H)
        Dim bad = Path.Combine(dir, "bad.pdf")
        File.WriteAllText(bad, "not a pdf")
        Using f = ShowForm()
            Dim message = ""
            ' The dialog's text is read before it is closed; the single 完了 dialog is expected to
            ' end with the unreadable file's name on its own line.
            Assert.Equal({"完了"}, Dialogs(Sub() Drop(f, a, bad, b), onDialog:=Sub(d)
                                                                             message = Field(Of String)(d, "msgbox_text")
                                                                             d.Close()
                                                                         End Sub))
            Assert.EndsWith(vbCrLf & "bad.pdf", message)
            ' The bad file adds no row, the pages of a and b keep drop order, and the path column
            ' shows only the file name here.
            Assert.Equal({"a.pdf|1|210.0|297.0|A4", "a.pdf|2|420.0|297.0|A3", "a.pdf|3|182.0|257.0|B5", "b.pdf|1|105.8|105.8|規格外", "b.pdf|2|210.0|297.0|A4"}, Rows(f))
            Assert.Equal("5", Field(Of Label)(f, "LblTotalValue").Text)
            Assert.Equal("用紙サイズ集計：A3: 1, A4: 2, B5: 1, 規格外: 1", Field(Of Label)(f, "LblSummary").Text)
            Assert.Equal({"すべて", "A3", "A4", "B5", "規格外"}, Field(Of ComboBox)(f, "CmbFilter").Items.Cast(Of String)())
            ' Range buttons follow SizeOrder and hold page numbers alone, so A4's page 1 of a.pdf
            ' and page 2 of b.pdf are expected to join into 1-2.
            Assert.Equal({"A3 をコピー (2)", "A4 をコピー (1-2)", "B5 をコピー (3)", "規格外 をコピー (1)"}, Field(Of FlowLayoutPanel)(f, "FlowRangeButtons").Controls.Cast(Of Control)().Select(Function(c) c.Text))
        End Using
    End Sub

    ''' <summary>
    ''' A folder drop is expected to reach PDFs in subfolders and skip note.txt; 595.28 x 419.53 pt
    ''' is 210.0 x 148.0 mm, a landscape A5.
    ''' </summary>
    <Fact>
    Public Sub J3_DroppedFolderListsPdfsBelowIt()
        Dim dir = NewFolder()
        MakePdf(Path.Combine(dir, "x.pdf"), A4W, A4H)
        MakePdf(Path.Combine(dir, "sub", "y.pdf"), A4W, 419.53)
        File.WriteAllText(Path.Combine(dir, "note.txt"), "not a pdf")
        Using f = ShowForm()
            Assert.Equal({"完了"}, Analyse(f, dir))
            ' Rows are sorted ordinally so the check does not depend on the order the files are
            ' found; paths are expected relative to the dropped folder, with the platform's
            ' separator.
            Assert.Equal({"sub" & Path.DirectorySeparatorChar & "y.pdf|1|210.0|148.0|A5", "x.pdf|1|210.0|297.0|A4"}, Rows(f).OrderBy(Function(r) r, StringComparer.Ordinal))
            Assert.Equal("用紙サイズ集計：A4: 1, A5: 1", Field(Of Label)(f, "LblSummary").Text)
            ' Unlike the file drop of J2, this folder drop is expected to produce no range
            ' buttons.
            Assert.Empty(Field(Of FlowLayoutPanel)(f, "FlowRangeButtons").Controls)
        End Using
    End Sub

    ''' <summary>
    ''' A drop with no PDF in it, here a text file and an empty folder, must warn with 対象ファイルなし and
    ''' leave the earlier rows and path label unchanged.
    ''' </summary>
    <Fact>
    Public Sub J4_DropWithoutPdfWarnsAndKeepsTheResults()
        Dim dir = NewFolder()
        Dim pdf = MakePdf(Path.Combine(dir, "a.pdf"), A4W, A4H)
        Dim txt = Path.Combine(dir, "note.txt")
        File.WriteAllText(txt, "not a pdf")
        Using f = ShowForm()
            Analyse(f, pdf)
            Assert.Equal({"対象ファイルなし"}, Dialogs(Sub() Drop(f, txt, Directory.CreateDirectory(Path.Combine(dir, "empty")).FullName)))
            Assert.Equal({"a.pdf|1|210.0|297.0|A4"}, Rows(f))
            Assert.Equal("解析対象：" & pdf, Field(Of Label)(f, "LblPath").Text)
        End Using
    End Sub

    <Fact>
    Public Sub J5_FilterShowsOneSize()
        Dim pdf = MakePdf(Path.Combine(NewFolder(), "a.pdf"), A4W, A4H, A3L, A4H, A4W, A4H)
        Using f = ShowForm()
            Analyse(f, pdf)
            Dim filter = Field(Of ComboBox)(f, "CmbFilter")
            ' The rows are read right after SelectedItem is set, with no messages pumped, so the
            ' list is expected to refilter synchronously on the change.
            filter.SelectedItem = "A3"
            Assert.Equal({"a.pdf|2|420.0|297.0|A3"}, Rows(f))
            filter.SelectedItem = "すべて"
            Assert.Equal(3, Rows(f).Length)
        End Using
    End Sub

    <Fact>
    Public Sub J6_CopyPutsTheVisibleRowsOnTheClipboard()
        Dim pdf = MakePdf(Path.Combine(NewFolder(), "a.pdf"), A4W, A4H, A3L, A4H, A4W, A4H)
        Using f = ShowForm()
            ' BtnCopy_Click is called through reflection because PerformClick raises no click on a
            ' disabled button, and J9 shows the button disabled when there are no results.
            Assert.Equal({"確認"}, Dialogs(Sub() CallHidden(f, "BtnCopy_Click", Nothing, EventArgs.Empty)))
            Analyse(f, pdf)
            Field(Of ComboBox)(f, "CmbFilter").SelectedItem = "A4"
            Assert.Equal({"コピー完了"}, Dialogs(Sub() Field(Of Button)(f, "BtnCopy").PerformClick()))
            Dim nl = Environment.NewLine
            ' The copy holds the header and each visible row, tab-separated, each line ending in
            ' Environment.NewLine, so the filtered-out A3 page 2 is absent.
            Assert.Equal("パス	ページ	横(mm)	縦(mm)	用紙種別" & nl & "a.pdf	1	210.0	297.0	A4" & nl & "a.pdf	3	210.0	297.0	A4" & nl, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub J7_RangeButtonCopiesThePages()
        ' Pages 1 to 3 and 5 are A4 and page 4 is A3, so the A3 button comes first in SizeOrder
        ' and the last, A4, button shows 1-3,5.
        Dim pdf = MakePdf(Path.Combine(NewFolder(), "a.pdf"), A4W, A4H, A4W, A4H, A4W, A4H, A3L, A4H, A4W, A4H)
        Using f = ShowForm()
            Analyse(f, pdf)
            Dim btn = Field(Of FlowLayoutPanel)(f, "FlowRangeButtons").Controls.Cast(Of Button)().First()
            Assert.Equal("A3 をコピー (4)", btn.Text)
            btn = Field(Of FlowLayoutPanel)(f, "FlowRangeButtons").Controls.Cast(Of Button)().Last()
            btn.PerformClick()
            Assert.Equal("1-3,5", Clipboard.GetText())
            Assert.Equal("コピーしました！", btn.Text)
            ' The caption changes back only while messages are pumped, so Dialogs runs an empty
            ' action just to pump until the text differs, 30 s at most.
            Dialogs(Sub() Return, Function() btn.Text <> "コピーしました！")
            Assert.Equal("A4 をコピー (1-3,5)", btn.Text)
        End Using
    End Sub

    <Fact>
    Public Sub J8_CancelStopsTheRun()
        ' 3000 A4 pages keep the run going long enough for the cancel click that follows the drop
        ' to land mid-run.
        Dim pages = Enumerable.Repeat({A4W, A4H}, 3000).SelectMany(Function(p) p).ToArray()
        Dim pdf = MakePdf(Path.Combine(NewFolder(), "big.pdf"), pages)
        Using f = ShowForm()
            ' The wait ends when the progress bar hides, and a cancelled run is expected to show
            ' no dialog at all.
            Dim captions = Dialogs(Sub()
                                       Drop(f, pdf)
                                       Field(Of Button)(f, "BtnCancel").PerformClick()
                                   End Sub, Function() Not Field(Of ProgressBar)(f, "ProgressBar1").Visible)
            Assert.Empty(captions)
            Assert.Equal("用紙サイズ集計：キャンセルされました", Field(Of Label)(f, "LblSummary").Text)
            ' A drop during a run replaces it: only the new drop's pages are listed.
            Dim a = MakePdf(Path.Combine(Path.GetDirectoryName(pdf), "a.pdf"), A4W, A4H)
            ' Waiting until allResults holds something makes sure the big run is under way before
            ' the next drop.
            Dialogs(Sub() Drop(f, pdf), Function() Field(Of ICollection)(f, "allResults").Count > 0)
            Assert.Equal({"完了"}, Analyse(f, a))
            Assert.Equal({"a.pdf|1|210.0|297.0|A4"}, Rows(f))
            Assert.Equal("用紙サイズ集計：A4: 1", Field(Of Label)(f, "LblSummary").Text)
            ' A clear during a run stops it too: nothing comes back after the clear.
            Dialogs(Sub() Drop(f, pdf), Function() Field(Of ICollection)(f, "allResults").Count > 0)
            ' A clear during the run is expected to raise no dialog and leave the list empty once
            ' the progress bar hides.
            Assert.Empty(Dialogs(Sub() Field(Of Button)(f, "BtnClear").PerformClick(), Function() Not Field(Of ProgressBar)(f, "ProgressBar1").Visible))
            Assert.Empty(Rows(f))
        End Using
    End Sub

    <Fact>
    Public Sub J9_ClearResetsEverything()
        Dim pdf = MakePdf(Path.Combine(NewFolder(), "a.pdf"), A4W, A4H)
        Using f = ShowForm()
            Analyse(f, pdf)
            Field(Of Button)(f, "BtnClear").PerformClick()
            Assert.Empty(Rows(f))
            Assert.Equal("0", Field(Of Label)(f, "LblTotalValue").Text)
            Assert.Equal("用紙サイズ集計：---", Field(Of Label)(f, "LblSummary").Text)
            Assert.Equal("解析対象：未選択", Field(Of Label)(f, "LblPath").Text)
            Assert.Equal({"すべて"}, Field(Of ComboBox)(f, "CmbFilter").Items.Cast(Of String)())
            Assert.Empty(Field(Of FlowLayoutPanel)(f, "FlowRangeButtons").Controls)
            Assert.False(Field(Of Button)(f, "BtnCopy").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A registered viewer is expected to be started with the selected row's page number and full
    ''' path, and a missing file is expected to warn instead.
    ''' </summary>
    <Fact>
    Public Sub J10_DoubleClickOpensThePageInTheRegisteredViewer()
        Dim dir = NewFolder()
        Dim pdf = MakePdf(Path.Combine(dir, "sub", "p.pdf"), A4W, A4H, A4W, A4H)
        ' The viewer that the registry names records the arguments it is started with.
        Dim viewer = Path.Combine(dir, "AcroRd32.exe"), args = Path.Combine(dir, "args.txt")
        ' The viewer is a shell script that echoes its arguments, with a trailing newline, into
        ' args.txt, and chmod makes it executable.
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & args & """" & vbLf)
        Process.Start("chmod", "+x """ & viewer & """").WaitForExit()
        Const choice = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.pdf\UserChoice"
        ' A new ProgId on each run keeps the test from touching an existing file association.
        Dim progId = "PDFSizeCountTest." & Guid.NewGuid().ToString("N")
        Try
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(choice).SetValue("ProgId", progId)
            Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(progId & "\shell\open\command").SetValue("", """" & viewer & """ ""%1""")
            Using f = ShowForm()
                Analyse(f, dir)
                Dim list = Field(Of ListView)(f, "_ListView1")
                Dim doubleClick = Sub() CallHidden(list, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
                ' The folder holds only p.pdf, so row 1 is its page 2.
                list.Items(1).Selected = True
                ' The wait ends once args.txt ends with the newline that echo writes, so the file
                ' is complete before it is read.
                Assert.Empty(Dialogs(doubleClick, Function() File.Exists(args) AndAlso File.ReadAllText(args).EndsWith(vbLf)))
                Assert.Equal("/A page=2 " & pdf & vbLf, File.ReadAllText(args))
                File.Delete(pdf)
                ' With the file gone, the same double-click is expected to warn with ファイル不在
                ' instead of starting the viewer.
                Assert.Equal({"ファイル不在"}, Dialogs(doubleClick))
            End Using
        Finally
            ' With throwOnMissingSubKey False, cleanup does not throw if a key was never created.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(choice, False)
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(progId, False)
        End Try
    End Sub

    <Fact>
    Public Sub J11_AboutShowsNameAndVersionAndCloses()
        Using f = ShowForm()
            Dim texts As String = ""
            Dim captions = Dialogs(Sub() CType(f.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems(0).PerformClick(),
                                   onDialog:=Sub(about)
                                                 ' Each top-level control's text and its children's
                                                 ' texts are joined, so the labels inside the header
                                                 ' panel are included.
                                                 texts = String.Join("|", about.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Append(c)).Select(Function(c) c.Text))
                                                 ' The dialog holds exactly one top-level button, and
                                                 ' clicking it closes the dialog through its
                                                 ' DialogResult.
                                                 about.Controls.OfType(Of Button)().Single().PerformClick()
                                             End Sub)
            Assert.Equal({"このソフトについて"}, captions)
            Assert.Contains("ELBELIA PDF Analyzer", texts)
            Assert.Contains(GetType(PDF_SizeCount.AboutForm).Assembly.GetName().Version.ToString(), texts)
            ' No AboutForm may stay open once its button is clicked.
            Assert.False(Application.OpenForms.Cast(Of Form)().Any(Function(x) TypeOf x Is PDF_SizeCount.AboutForm))
        End Using
    End Sub
End Class
