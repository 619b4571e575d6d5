''' <summary>
''' This counts the analysed pages per paper size name for the 用紙サイズ集計 line.
''' </summary>
Public Class PaperStats
    Private ReadOnly counts As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' This keeps the names in the order they were first seen, for names outside SizeOrder.
    ''' </summary>
    Private ReadOnly seen As New List(Of String)

    Public Sub Add(name As String)
        If Not counts.ContainsKey(name) Then counts(name) = 0 : seen.Add(name)
        counts(name) += 1
    End Sub

    Public Sub Clear()
        counts.Clear()
        seen.Clear()
    End Sub

    ''' <summary>
    ''' This gives each size with its page count, for example "A3: 1, A4: 2, 規格外: 1".
    ''' </summary>
    Public Function GetSummaryText() As String
        Dim order = PdfSizeHelper.SizeOrder.Where(Function(s) counts.ContainsKey(s)).Concat(seen.Except(PdfSizeHelper.SizeOrder))
        Return String.Join(", ", order.Select(Function(s) $"{s}: {counts(s)}"))
    End Function
End Class
