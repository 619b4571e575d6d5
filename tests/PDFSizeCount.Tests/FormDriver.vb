Imports System.Threading
Imports UglyToad.PdfPig.Writer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' This drives Form1 as a user would: it shows the form, raises its events, closes the dialogs it
''' opens and makes the PDFs it reads.
''' </summary>
Friend Module FormDriver
    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Function ShowForm() As PDF_SizeCount.Form1
        Dim f As New PDF_SizeCount.Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, Hidden).GetValue(target), T)
    End Function

    Function CallHidden(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Hidden).Invoke(target, args)
    End Function

    ''' <summary>
    ''' This raises a drop of the given paths on the form, as the OS does.
    ''' </summary>
    Sub Drop(form As Form, ParamArray paths() As String)
        Dim data As New DataObject(DataFormats.FileDrop, paths)
        CallHidden(form, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>
    ''' This runs action, then pumps messages until done() is true or, without done, until a
    ''' dialog has shown (30 s at most). Each modal dialog is handed to onDialog, or closed. It
    ''' returns the dialogs' captions.
    ''' </summary>
    Function Dialogs(action As Action, Optional done As Func(Of Boolean) = Nothing, Optional onDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim captions As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim t As New System.Windows.Forms.Timer() With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso handled.Add(x)).ToList()
                                   captions.Add(f.Text)
                                   If onDialog Is Nothing Then f.Close() Else onDialog(f)
                               Next
                           End Sub
        t.Start()
        Try
            action()
            Dim sw = Stopwatch.StartNew()
            Do Until If(done Is Nothing, captions.Count > 0, done()) OrElse sw.ElapsedMilliseconds > 30000
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return captions
    End Function

    ''' <summary>
    ''' This drops the paths and waits for the analysis to end; it returns the dialogs' captions.
    ''' </summary>
    Function Analyse(form As Form, ParamArray paths() As String) As List(Of String)
        Return Dialogs(Sub() Drop(form, paths))
    End Function

    ''' <summary>
    ''' This gives each row of the result list as "path|page|width|height|size".
    ''' </summary>
    Function Rows(form As Form) As String()
        Return Field(Of ListView)(form, "_ListView1").Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
    End Function

    Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "pdfsizecount-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' This writes a PDF with one page per width and height pair, in points.
    ''' </summary>
    Function MakePdf(file As String, ParamArray widthsAndHeights() As Double) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim builder As New PdfDocumentBuilder()
        For i = 0 To widthsAndHeights.Length - 1 Step 2
            builder.AddPage(widthsAndHeights(i), widthsAndHeights(i + 1))
        Next
        IO.File.WriteAllBytes(file, builder.Build())
        Return file
    End Function

    Public Const A4W As Double = 595.28, A4H As Double = 841.89, A3L As Double = 1190.55
End Module
