' Drives a running PowerPoint instance passed to the constructor. It can make an untitled copy of
' the active presentation and replace text in a slide's shapes, table cells and notes. It can also
' place a picture or the clipboard contents over a named or selected shape. Overloads that take a
' slide index use the active presentation's slides. The other overloads use the slide shown in the
' active window, and only in normal view, which SetViewType can switch to first.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Interop.PowerPoint

Public Class MyPowerPoint
    ''' <summary>
    ''' Every member uses this field, but only SetupNewPresentation checks it for Nothing.
    ''' </summary>
    Public PPT As Microsoft.Office.Interop.PowerPoint.Application

    Public Sub New(ByVal TargetPpt As Microsoft.Office.Interop.PowerPoint.Application)
        PPT = TargetPpt
    End Sub

    ''' <summary>
    ''' Returns an untitled copy of the active presentation, opened from its saved file, so edits to
    ''' the copy leave the source file alone. Returns Nothing if there is no application, no
    ''' matching presentation, or unsaved edits.
    ''' </summary>
    Public Function SetupNewPresentation() As Presentation
        Dim objPresent, objNewPpt As Presentation

        If PPT Is Nothing Then Return Nothing

        Dim pptName As String = PPT.ActivePresentation.Name

        objPresent = PPT.Presentations(pptName)
        If objPresent Is Nothing Then Return Nothing

        ' The copy is read from disk through FullName, so unsaved edits would be missing from it;
        ' the user is warned that edits are unsaved and nothing is opened.
        If objPresent.Saved = Core.MsoTriState.msoFalse Then
            MsgBox("編集後のセーブがされていません。", MsgBoxStyle.Exclamation)
            Return Nothing
        End If

        Dim fullName As String = objPresent.FullName
        ' Untitled:=msoTrue opens the file as a new untitled presentation, so saving it asks for a
        ' name instead of overwriting the source.
        objNewPpt = PPT.Presentations.Open(fullName, Untitled:=Core.MsoTriState.msoTrue)

        Return objNewPpt
    End Function

    ''' <summary>
    ''' Covers slide sId (a 1-based index into the active presentation): each shape's text frame,
    ''' each text-bearing table cell, and the same on the slide's notes page.
    ''' </summary>
    Public Sub Replace(ByVal sId As Integer, ByVal FindWhat As String, ByVal ReplaceWhat As String)

        Dim Range As TextRange
        Dim PresProj As Presentation = PPT.ActivePresentation
        Dim SldProj As Slide = PresProj.Slides(sId)

        For Each sp As Shape In SldProj.Shapes
            If sp.HasTextFrame = Core.MsoTriState.msoTrue Then
                Range = sp.TextFrame.TextRange
                ReplaceAll(Range, FindWhat, ReplaceWhat)
            End If

            If sp.HasTable = Core.MsoTriState.msoTrue Then
                With sp.Table
                    ' Rows and columns are 1-based, so a 2 by 3 table visits (1,1) through (2,3),
                    ' six cells.
                    For Sr As Long = 1 To .Rows.Count
                        For Sc As Long = 1 To .Columns.Count
                            If .Cell(Sr, Sc).Shape.HasTextFrame = Core.MsoTriState.msoTrue Then
                                Range = .Cell(Sr, Sc).Shape.TextFrame.TextRange
                                ReplaceAll(Range, FindWhat, ReplaceWhat)
                            End If
                        Next Sc
                    Next Sr
                End With
            End If
        Next

        For Each sp As Shape In SldProj.NotesPage.Shapes
            If sp.HasTextFrame = Core.MsoTriState.msoTrue Then
                Range = sp.TextFrame.TextRange
                ReplaceAll(Range, FindWhat, ReplaceWhat)
            End If

            If sp.HasTable = Core.MsoTriState.msoTrue Then
                With sp.Table
                    For Sr As Long = 1 To .Rows.Count
                        For Sc As Long = 1 To .Columns.Count
                            If .Cell(Sr, Sc).Shape.HasTextFrame = Core.MsoTriState.msoTrue Then
                                Range = .Cell(Sr, Sc).Shape.TextFrame.TextRange
                                ReplaceAll(Range, FindWhat, ReplaceWhat)
                            End If
                        Next Sc
                    Next Sr
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as the indexed overload, applied to the slide shown in the active window.
    ''' </summary>
    Public Sub Replace(ByVal FindWhat As String, ByVal ReplaceWhat As String)
        Dim Range As TextRange
        Dim WndProj As DocumentWindow = PPT.ActiveWindow
        Dim SldProj As Slide = WndProj.View.Slide

        For Each sp As Shape In SldProj.Shapes
            If sp.HasTextFrame = Core.MsoTriState.msoTrue Then
                Range = sp.TextFrame.TextRange
                ReplaceAll(Range, FindWhat, ReplaceWhat)
            End If

            If sp.HasTable = Core.MsoTriState.msoTrue Then
                With sp.Table
                    For Sr As Long = 1 To .Rows.Count
                        For Sc As Long = 1 To .Columns.Count
                            If .Cell(Sr, Sc).Shape.HasTextFrame = Core.MsoTriState.msoTrue Then
                                Range = .Cell(Sr, Sc).Shape.TextFrame.TextRange
                                ReplaceAll(Range, FindWhat, ReplaceWhat)
                            End If
                        Next Sc
                    Next Sr
                End With
            End If
        Next

        For Each sp As Shape In SldProj.NotesPage.Shapes
            If sp.HasTextFrame = Core.MsoTriState.msoTrue Then
                Range = sp.TextFrame.TextRange
                ReplaceAll(Range, FindWhat, ReplaceWhat)
            End If

            If sp.HasTable = Core.MsoTriState.msoTrue Then
                With sp.Table
                    For Sr As Long = 1 To .Rows.Count
                        For Sc As Long = 1 To .Columns.Count
                            If .Cell(Sr, Sc).Shape.HasTextFrame = Core.MsoTriState.msoTrue Then
                                Range = .Cell(Sr, Sc).Shape.TextFrame.TextRange
                                ReplaceAll(Range, FindWhat, ReplaceWhat)
                            End If
                        Next Sc
                    Next Sr
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces every occurrence in the range. Each search starts after the text just put in, so
    ''' text that holds FindWhat is not replaced again.
    ''' </summary>
    Private Sub ReplaceAll(ByVal Range As TextRange, ByVal FindWhat As String, ByVal ReplaceWhat As String)
        ' Replace returns the changed range, or Nothing when no match is left, which ends the
        ' loop.
        Dim Found As TextRange = Range.Replace(FindWhat, ReplaceWhat)
        Do Until Found Is Nothing
            ' A replacement at Start 5 with Length 3 gives After = 7, so the next search begins at
            ' character 8.
            Found = Range.Replace(FindWhat, ReplaceWhat, Found.Start + Found.Length - 1)
        Loop
    End Sub

    ''' <summary>
    ''' Adds the picture at fPath to slide sId with the named shape's position and size, leaving
    ''' that shape in place. An unknown name throws inside the Try and yields False, as does an
    ''' AddPicture failure.
    ''' </summary>
    Public Function SetPicture(ByVal sId As Integer, ByVal shapeName As String, ByVal fPath As String) As Boolean
        Dim ppPresentation As Presentation = PPT.ActivePresentation
        Dim ppSlide As Slide = ppPresentation.Slides(sId)

        Dim ret As Boolean = False

        Try
            Dim ppShape As Shape = ppSlide.Shapes.Item(shapeName)
            If ppShape Is Nothing Then Return ret
            ' LinkToFile False with SaveWithDocument True stores a copy of the image in the
            ' presentation.
            ppSlide.Shapes.AddPicture(fPath, False, True, ppShape.Left, ppShape.Top, ppShape.Width, ppShape.Height)
            ret = True
        Catch
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Like the indexed overload but for the active window's slide, and only in normal view;
    ''' notes-page and other views return False unchanged.
    ''' </summary>
    Public Function SetPicture(ByVal shapeName As String, ByVal fPath As String) As Boolean
        Dim ppWindow As DocumentWindow = PPT.ActiveWindow

        Dim ret As Boolean = False
        Dim ppSlide As Slide
        Dim ppShape As Shape

        Try
            Select Case ppWindow.ViewType
                Case PpViewType.ppViewNormal
                    ppSlide = ppWindow.View.Slide

                    ppShape = ppSlide.Shapes.Item(shapeName)
                    If ppShape Is Nothing Then Return ret
                    ppShape.Select()

                    ppSlide.Shapes.AddPicture(fPath, False, True, ppShape.Left, ppShape.Top, ppShape.Width, ppShape.Height)
                    ret = True
                Case PpViewType.ppViewNotesPage
            End Select

        Catch
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Pastes the clipboard onto slide sId and fits the result to the named shape's box. A missing
    ''' shape gives False; there is no Try around the paste, so paste errors reach the caller.
    ''' </summary>
    Public Function SetObject(ByVal sId As Integer, ByVal shapeName As String) As Boolean
        Dim PresProj As Presentation = PPT.ActivePresentation
        Dim SldProj As Slide = PresProj.Slides(sId)
        Dim BaseShape As Shape = Nothing
        Try
            BaseShape = SldProj.Shapes.Item(shapeName)
        Catch
        End Try

        If BaseShape Is Nothing Then Return False

        ' Paste returns the pasted shapes; holding them as Object resolves the property sets at
        ' run time. The aspect-ratio lock is left as pasted.
        Dim kari As Object = SldProj.Shapes.Paste
        kari.Top = BaseShape.Top
        kari.Left = BaseShape.Left
        kari.Width = BaseShape.Width
        kari.Height = BaseShape.Height
        Return True
    End Function


    ''' <summary>
    ''' Pastes the clipboard onto the active window's slide and fits it to the named shape's box, in
    ''' normal view only. Any failure, including a missing shape, returns False.
    ''' </summary>
    Public Function SetObject(ByVal shapeName As String) As Boolean
        Dim WndProj As DocumentWindow = PPT.ActiveWindow

        Dim ret As Boolean = False

        Try
            Select Case WndProj.ViewType
                Case PpViewType.ppViewNormal
                    Dim SldProj As Slide = WndProj.View.Slide

                    Dim BaseShape As Shape = SldProj.Shapes.Item(shapeName)
                    If BaseShape Is Nothing Then Return ret
                    BaseShape.Select()

                    Dim data As IDataObject = Clipboard.GetDataObject()
                    ' Formats are tried in this order: enhanced metafile, metafile picture,
                    ' bitmap, then the default. Vector data wins when several formats are on the
                    ' clipboard.
                    If data.GetDataPresent(DataFormats.EnhancedMetafile) Then
                        WndProj.View.PasteSpecial(PpPasteDataType.ppPasteEnhancedMetafile)
                    ElseIf data.GetDataPresent(DataFormats.MetafilePict) Then
                        WndProj.View.PasteSpecial(PpPasteDataType.ppPasteMetafilePicture)
                    ElseIf data.GetDataPresent(DataFormats.Bitmap) Then
                        WndProj.View.PasteSpecial(PpPasteDataType.ppPasteBitmap)
                    Else
                        WndProj.View.PasteSpecial(PpPasteDataType.ppPasteDefault)
                    End If

                    ' PasteSpecial leaves the pasted shapes selected, so the selection reaches
                    ' them here.
                    With WndProj.Selection.ShapeRange
                        ' Unlocking first stops the Width set from rescaling the height, so the
                        ' box matches exactly.
                        .LockAspectRatio = Core.MsoTriState.msoFalse
                        .Width = BaseShape.Width
                        .Height = BaseShape.Height
                        .Top = BaseShape.Top
                        .Left = BaseShape.Left
                    End With

                    ret = True
                Case PpViewType.ppViewNotesPage
            End Select
        Catch
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Pastes the clipboard over the shapes selected in the active window and fits it to their
    ''' combined box. An empty selection or a paste error returns False.
    ''' </summary>
    Public Function SetObject() As Boolean
        Dim WndProj As DocumentWindow = PPT.ActiveWindow

        Dim ret As Boolean = False

        Try
            Dim SldProj As Slide = WndProj.View.Slide
            Dim data As IDataObject = Clipboard.GetDataObject()

            ' This is captured before pasting because the paste replaces the selection.
            Dim BaseRange As ShapeRange = WndProj.Selection.ShapeRange
            If data.GetDataPresent(DataFormats.EnhancedMetafile) Then
                WndProj.View.PasteSpecial(PpPasteDataType.ppPasteEnhancedMetafile)
            ElseIf data.GetDataPresent(DataFormats.MetafilePict) Then
                WndProj.View.PasteSpecial(PpPasteDataType.ppPasteMetafilePicture)
            ElseIf data.GetDataPresent(DataFormats.Bitmap) Then
                WndProj.View.PasteSpecial(PpPasteDataType.ppPasteBitmap)
            Else
                WndProj.View.PasteSpecial(PpPasteDataType.ppPasteDefault)
            End If

            With WndProj.Selection.ShapeRange
                .LockAspectRatio = Core.MsoTriState.msoFalse
                .Width = BaseRange.Width
                .Height = BaseRange.Height
                .Top = BaseRange.Top
                .Left = BaseRange.Left
            End With
            ret = True
        Catch
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The window-based overloads act only in normal view, so callers can switch here first.
    ''' </summary>
    Public Sub SetViewType(ByVal type As Microsoft.Office.Interop.PowerPoint.PpViewType)
        Dim WndProj As DocumentWindow = PPT.ActiveWindow
        WndProj.ViewType = type
    End Sub

End Class
