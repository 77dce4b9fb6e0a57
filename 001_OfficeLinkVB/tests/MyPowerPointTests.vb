''' <summary>
''' Runs MyPowerPoint against a new PowerPoint from OpenPowerPoint, whose two slides each have a
''' shape "T", with slide 2 also holding a table and a notes shape that contain "{x}". Results are
''' read back through Texts, which joins each shape's text, its table's first cell or its box as
''' Left,Top,Width,Height, and then the notes texts, each followed by ";". The overloads without a
''' slide index act on the slide that is shown or selected, which is slide 1 unless a test selects
''' another.
''' </summary>
Public Class MyPowerPointTests

    <Fact>
    Public Sub ReplaceOnASlideByIndexCoversShapesTableCellsAndNotes()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        ' Only slide 2 changes: its shape text, its table cell and its notes all become 9, while
        ' slide 1 keeps "{x}".
        Call New MyPowerPoint(app).Replace(2, "{x}", "9")
        Assert.Equal("a {x};", Texts(app.ActivePresentation.Slides(1)))
        Assert.Equal("b 9;9;say 9;", Texts(app.ActivePresentation.Slides(2)))

        ' The token appears twice and the replacement contains the token, so "{y}! b {y}!" shows
        ' that each match is replaced once and inserted text is not scanned again.
        app.ActivePresentation.Slides(2).Shapes.Item("T").TextFrame.TextRange.Text = "{y} b {y}"
        Call New MyPowerPoint(app).Replace(2, "{y}", "{y}!")
        Assert.Equal("{y}! b {y}!;9;say 9;", Texts(app.ActivePresentation.Slides(2)))
    End Sub

    <Fact>
    Public Sub ReplaceOnTheShownSlide()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        ' Selecting slide 2 makes it the target of the overload without an index.
        app.ActivePresentation.Slides(2).Select()
        Call New MyPowerPoint(app).Replace("{x}", "9")
        Assert.Equal("a {x};", Texts(app.ActivePresentation.Slides(1)))
        Assert.Equal("b 9;9;say 9;", Texts(app.ActivePresentation.Slides(2)))
    End Sub

    <Fact>
    Public Sub SetPictureByIndexLaysThePictureOverTheShape()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        Dim ppt As New MyPowerPoint(app)
        ' Book stands as an existing file path, while "no-such.png" does not exist, and the second
        ' and third calls are expected to fail.
        Assert.True(ppt.SetPicture(2, "T", Book))
        Assert.False(ppt.SetPicture(2, "Nothing here", Book))
        Assert.False(ppt.SetPicture(2, "T", "no-such.png"))
        ' The expected text has exactly one extra shape, with T's box on slide 2, so failed calls
        ' add nothing.
        Assert.Equal("b {x};{x};10,20,30,40;say {x};", Texts(app.ActivePresentation.Slides(2)))
    End Sub

    <Fact>
    Public Sub SetPictureOnTheShownSlideOnlyInNormalView()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        Dim ppt As New MyPowerPoint(app)
        Assert.True(ppt.SetPicture("T", Book))
        Assert.False(ppt.SetPicture("Nothing here", Book))
        ' After the switch to the notes page view, the call without an index is expected to
        ' refuse.
        ppt.SetViewType(PowerPoint.PpViewType.ppViewNotesPage)
        Assert.Equal(PowerPoint.PpViewType.ppViewNotesPage, app.ActiveWindow.ViewType)
        Assert.False(ppt.SetPicture("T", Book))
        ' The one picture sits at 1,2,3,4, the box of T on slide 1, which comes from the call made
        ' in normal view.
        Assert.Equal("a {x};1,2,3,4;", Texts(app.ActivePresentation.Slides(1)))
    End Sub

    <Fact>
    Public Sub SetObjectByIndexFitsTheClipboardToTheShape()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        ' The 5 by 5 bitmap is the paste source, and the pasted shape is expected to take T's box
        ' rather than that size.
        Clipboard.SetImage(New System.Drawing.Bitmap(5, 5))
        Assert.True(New MyPowerPoint(app).SetObject(2, "T"))
        Assert.False(New MyPowerPoint(app).SetObject(2, "Nothing here"))
        Assert.Equal("b {x};{x};10,20,30,40;say {x};", Texts(app.ActivePresentation.Slides(2)))
    End Sub

    <Fact>
    Public Sub SetObjectByNameOnTheShownSlide()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        Clipboard.SetImage(New System.Drawing.Bitmap(5, 5))
        Assert.True(New MyPowerPoint(app).SetObject("T"))
        Assert.Equal("a {x};1,2,3,4;", Texts(app.ActivePresentation.Slides(1)))
        ' T keeps its name, so the pasted shape sits beside T and does not replace it.
        Assert.Equal("T", app.ActivePresentation.Slides(1).Shapes.Item("T").Name)
    End Sub

    <Fact>
    Public Sub SetObjectOnTheSelection()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        Clipboard.SetImage(New System.Drawing.Bitmap(5, 5))
        Dim ppt As New MyPowerPoint(app)
        ' With nothing selected, SetObject is expected to give False.
        Assert.False(ppt.SetObject())
        app.ActivePresentation.Slides(1).Shapes.Item("T").Select()
        Assert.True(ppt.SetObject())
        Assert.Equal("a {x};1,2,3,4;", Texts(app.ActivePresentation.Slides(1)))
    End Sub

    <Fact>
    Public Sub SetupNewPresentationOpensAnUntitledCopyOfTheSavedFile()
        Dim app As PowerPoint.Application = OpenPowerPoint()
        Dim original As PowerPoint.Presentation = app.ActivePresentation
        Dim copy As PowerPoint.Presentation = New MyPowerPoint(app).SetupNewPresentation()
        Assert.Same(copy, app.ActivePresentation)
        Assert.Equal("Presentation 2", copy.Name)
        Assert.Equal(Texts(original.Slides(2)), Texts(copy.Slides(2)))

        ' Renaming a shape makes the open copy differ from the saved file, which is expected to
        ' make the next call warn.
        copy.Slides(1).Shapes.Item("T").Name = "Edited"
        Dim warned As Boolean = False
        ' The answer is set up before the call because the modal dialog blocks until it closes.
        Answer(DialogResult.OK, Sub(f) warned = True)
        Assert.Null(New MyPowerPoint(app).SetupNewPresentation())
        Assert.True(warned)
        ' Only two presentations remain, so the refused call opened no third one.
        Assert.Equal(2, app.Presentations.Count)
    End Sub

End Class
