''' <summary>
''' This names a page's paper size from its size in points (1/72 inch).
''' </summary>
Public Class PdfSizeHelper
    ''' <summary>
    ''' This is how far, in millimetres, each side may be from a size and still match it. It
    ''' allows for points rounded by a writer, but US Letter (215.9 x 279.4 mm) is not A4.
    ''' </summary>
    Private Const ToleranceMm As Double = 3.0

    ''' <summary>
    ''' This lists each size name with its short and long side in millimetres: ISO 216 A sizes and
    ''' JIS B sizes, in the order that the filter list and range buttons use.
    ''' </summary>
    Private Shared ReadOnly Sizes As (Name As String, ShortMm As Double, LongMm As Double)() = {
        ("A0", 841, 1189), ("A1", 594, 841), ("A2", 420, 594), ("A3", 297, 420), ("A4", 210, 297), ("A5", 148, 210),
        ("B0", 1030, 1456), ("B1", 728, 1030), ("B2", 515, 728), ("B3", 364, 515), ("B4", 257, 364), ("B5", 182, 257)
    }

    ''' <summary>
    ''' This is every name that GetPaperSizeName gives, in display order.
    ''' </summary>
    Public Shared ReadOnly SizeOrder As String() = Sizes.Select(Function(s) s.Name).Concat({"規格外"}).ToArray()

    Public Shared Function GetPaperSizeName(width As Double, height As Double) As String
        ' Portrait and landscape give the same name, so the sides are compared short to short.
        Dim shortMm = Math.Min(width, height) * 25.4 / 72.0
        Dim longMm = Math.Max(width, height) * 25.4 / 72.0
        For Each s In Sizes
            If Math.Abs(shortMm - s.ShortMm) <= ToleranceMm AndAlso Math.Abs(longMm - s.LongMm) <= ToleranceMm Then Return s.Name
        Next
        Return "規格外"
    End Function
End Class
