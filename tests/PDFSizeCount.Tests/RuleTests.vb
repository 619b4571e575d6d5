''' <summary>
''' The rules that the jobs rest on: size names, the summary's order and the page range text.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Converts millimetres to points, the inverse of the helper's conversion, so each case is
    ''' stated in millimetres.
    ''' </summary>
    Private Shared Function Pt(mm As Double) As Double
        Return mm * 72.0 / 25.4
    End Function

    <Fact>
    Public Sub PaperSizeNamesAllowBothOrientationsAndAFewMillimetres()
        Dim name As Func(Of Double, Double, String) = AddressOf PDF_SizeCount.PdfSizeHelper.GetPaperSizeName
        Assert.Equal("A4", name(595, 842))
        Assert.Equal("A4", name(842, 595))
        Assert.Equal("A0", name(Pt(841), Pt(1189)))
        Assert.Equal("B0", name(Pt(1456), Pt(1030)))
        Assert.Equal("B5", name(Pt(182), Pt(257)))
        ' 2.9 mm off on both sides stays within the 3.0 mm tolerance, while 3.5 mm off on the
        ' short side does not.
        Assert.Equal("A5", name(Pt(148 + 2.9), Pt(210 - 2.9)))
        Assert.Equal("規格外", name(Pt(148 + 3.5), Pt(210)))
        Assert.Equal("規格外", name(612, 792))
        ' 176 x 250 mm is 6 and 7 mm short of B5's 182 x 257, well outside tolerance.
        Assert.Equal("規格外", name(Pt(176), Pt(250)))
    End Sub

    <Fact>
    Public Sub SummaryListsSizesInFilterOrderThenOthersAsSeen()
        Dim stats As New PDF_SizeCount.PaperStats()
        ' Z and Y are not in SizeOrder, so they come after it in first-seen order, Z before Y, and
        ' the two A4s count as 2.
        For Each n In {"Z", "規格外", "A4", "B5", "A4", "A3", "Y"}
            stats.Add(n)
        Next
        Assert.Equal("A3: 1, A4: 2, B5: 1, 規格外: 1, Z: 1, Y: 1", stats.GetSummaryText())
        stats.Clear()
        stats.Add("A5")
        Assert.Equal("A5: 1", stats.GetSummaryText())
    End Sub

    <Fact>
    Public Sub RangeTextJoinsConsecutivePages()
        Using f As New PDF_SizeCount.Form1()
            Dim range = Function(pages As Integer()) CStr(CallHidden(f, "ConvertToRangeString", pages.ToList()))
            ' Unsorted pages are sorted first, so 1, 2, 3 join into 1-3 and 7, 8 into 7-8.
            Assert.Equal("1-3,5,7-8", range({8, 5, 1, 7, 2, 3}))
            ' Duplicates are expected to stay as separate entries.
            Assert.Equal("3,3", range({3, 3}))
            Assert.Equal("4", range({4}))
            Assert.Equal("", range({}))
        End Using
    End Sub
End Class
