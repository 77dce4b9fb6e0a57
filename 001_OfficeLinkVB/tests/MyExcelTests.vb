''' <summary>
''' Checks the MyExcel wrapper against the workbook that TestHost writes to Book, which has two
''' sheets: Sheet1 holds cell B3 and the shape "Chart 1", and Second holds A1. Each test makes its
''' own MyExcel, opens Book and ends with Quit. Lookups that miss are expected to give Nothing or
''' False rather than throw.
''' </summary>
Public Class MyExcelTests

    <Fact>
    Public Sub OpenGivesTheWorkbookOrNothing()
        Dim xls As New MyExcel()
        Assert.NotNull(xls.Open(Book, False))
        Assert.Null(xls.Open("no-such.xml", False))
        xls.Quit()
    End Sub

    <Fact>
    Public Sub WorkSheetByNameAndByNumber()
        Dim xls As New MyExcel()
        xls.Open(Book, False)
        ' Sheets are picked by 1-based position, so 2 is "Second", whose A1 holds "two", and 3
        ' fails because Book has only two sheets.
        Assert.True(xls.WorkSheet(2))
        Assert.Equal("two", xls.Range("A1").Text)
        Assert.True(xls.WorkSheet("Sheet1"))
        Assert.Equal("1,234", xls.Range("B3").Text)
        Assert.False(xls.WorkSheet("Nope"))
        Assert.False(xls.WorkSheet(3))
        xls.Quit()
    End Sub

    <Fact>
    Public Sub RangeChartAndShapeGiveNothingWhereThereIsNone()
        Dim xls As New MyExcel()
        ' Quit runs before any Open, so Range has no workbook to read and is expected to give
        ' Nothing.
        xls.Quit()
        Assert.Null(xls.Range("A1"))
        xls.Open(Book, False)
        ' A range of many cells is expected to give an empty Text, not the text of its first cell.
        Assert.Equal("", xls.Range("A1:C4").Text)
        Assert.Null(xls.Range("not an address"))
        Assert.NotNull(xls.Chart("Chart 1"))
        Assert.Null(xls.Chart("Chart 9"))
        Assert.Equal("Chart 1", xls.Shape("Chart 1").Name)
        Assert.Null(xls.Shape("Chart 9"))
        xls.Quit()
    End Sub

    <Fact>
    Public Sub CopyObjectAndGetObjectAsPicturePutAPictureOnTheClipboard()
        Dim xls As New MyExcel()
        xls.Open(Book, False)
        ' A chart shape name and a cell address go through the same two calls.
        For Each name As String In {"Chart 1", "B3"}
            ' The clipboard is cleared first, so ContainsImage can only be true because of the
            ' call that follows.
            Clipboard.Clear()
            Assert.True(xls.CopyObject(name))
            Assert.True(Clipboard.ContainsImage())
            Clipboard.Clear()
            Assert.True(xls.GetObjectAsPicture(name))
            Assert.True(Clipboard.ContainsImage())
        Next
        Assert.False(xls.CopyObject("Chart 9"))
        Assert.False(xls.GetObjectAsPicture("Chart 9"))
        xls.Quit()
    End Sub

    <Fact>
    Public Sub CloseClosesTheActiveWorkbookAndQuitClosesAll()
        Dim xls As New MyExcel()
        xls.Open(Book, False)
        xls.Open(Book, True)
        Assert.True(xls.EXL.Visible)
        ' Close is expected to close only the second, active workbook, which leaves the first one
        ' open.
        xls.Close()
        Assert.NotNull(xls.EXL.ActiveWorkbook)
        ' The first Application is kept so that its state can still be checked after Quit.
        Dim first As Microsoft.Office.Interop.Excel.Application = xls.EXL
        xls.Quit()
        Assert.Null(first.ActiveWorkbook)
        Assert.False(first.Visible)
        ' Open after Quit is expected to start a new Application rather than reuse the one that
        ' was quit.
        Assert.NotNull(xls.Open(Book, False))
        Assert.NotSame(first, xls.EXL)
        xls.Quit()
    End Sub

End Class
