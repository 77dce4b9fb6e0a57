''' <summary>
''' Opens presentations and workbooks written for the tests, and answers modal dialogs.
''' </summary>
Public Module TestHost
    ''' <summary>
    ''' Written once to a new temp file, with the sheet names, cells and shape name that the Excel
    ''' tests look up.
    ''' </summary>
    Public ReadOnly Book As String = WriteFile("<Workbook><Worksheet Name='Sheet1'><Cell Address='B3'>1,234</Cell>" &
        "<Shape Name='Chart 1'/></Worksheet><Worksheet Name='Second'><Cell Address='A1'>two</Cell></Worksheet></Workbook>")

    ''' <summary>
    ''' T has a different box on each slide, 1,2,3,4 and 10,20,30,40, so a new shape's box shows
    ''' which slide got it, and only slide 2 has the table and notes.
    ''' </summary>
    Public Const Slides As String = "<Slide><Shape Name='T' Left='1' Top='2' Width='3' Height='4'>a {x}</Shape></Slide>" &
        "<Slide><Shape Name='T' Left='10' Top='20' Width='30' Height='40'>b {x}</Shape>" &
        "<Table Name='Tbl' Left='0' Top='0' Width='9' Height='9'><Row><Cell>{x}</Cell></Row></Table>" &
        "<Notes><Shape Name='N'>say {x}</Shape></Notes></Slide>"

    Public Function WriteFile(ByVal xml As String) As String
        WriteFile = System.IO.Path.GetTempFileName()
        System.IO.File.WriteAllText(WriteFile, xml)
    End Function

    ''' <summary>A PowerPoint with the test presentation open, its first slide shown.</summary>
    Public Function OpenPowerPoint() As PowerPoint.Application
        ' Each call starts its own Application, so tests do not share PowerPoint state.
        OpenPowerPoint = New PowerPoint.Application()
        OpenPowerPoint.Presentations.Open(WriteFile("<Presentation>" & Slides & "</Presentation>"))
    End Function

    ''' <summary>The text, or the box, of each shape of a slide.</summary>
    Public Function Texts(ByVal sld As PowerPoint.Slide) As String
        Texts = ""
        For Each sp As PowerPoint.Shape In sld.Shapes
            ' The text frame is checked first, then the table, and any other shape, such as a
            ' picture, is reported by its box.
            If sp.HasTextFrame = MsoTriState.msoTrue Then
                Texts &= sp.TextFrame.TextRange.Text & ";"
            ElseIf sp.HasTable = MsoTriState.msoTrue Then
                ' Only cell (1,1) of a table is read.
                Texts &= sp.Table.Cell(1, 1).Shape.TextFrame.TextRange.Text & ";"
            Else
                Texts &= String.Join(",", sp.Left, sp.Top, sp.Width, sp.Height) & ";"
            End If
        Next
        ' Every notes-page shape is read as text, with no HasTextFrame check.
        For Each sp As PowerPoint.Shape In sld.NotesPage.Shapes
            Texts &= sp.TextFrame.TextRange.Text & ";"
        Next
    End Function

    ''' <summary>Answers the next modal dialog, after handing it to seen.</summary>
    Public Sub Answer(ByVal result As DialogResult, ByVal seen As Action(Of Form))
        ' The modal dialog blocks the caller, so a Forms timer polls every 50 ms. Its Tick runs
        ' through the message loop, which the dialog keeps pumping.
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    If f.Modal Then
                        ' The timer is stopped first so that only one dialog is answered, and
                        ' setting DialogResult then closes that dialog.
                        tmr.Stop()
                        seen(f)
                        f.DialogResult = result
                        Exit For
                    End If
                Next
            End Sub
        tmr.Start()
    End Sub
End Module
