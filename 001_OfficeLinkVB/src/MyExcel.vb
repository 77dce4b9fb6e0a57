' Drives one shared Excel automation instance that opens a workbook read-only and fetches objects
' from whichever sheet is active. Open must run first, since it starts Excel on demand. WorkSheet
' changes the active sheet, which Range, Chart, Shape and the copy methods all read through
' ActiveSheet. Lookups swallow errors and return Nothing or False, so callers test results instead
' of catching exceptions.
Imports Microsoft.Office.Interop.Excel
Public Class MyExcel
    Private mSheetNum As Integer
    ''' <summary>
    ''' Shared, so every MyExcel object drives the same Excel instance, which Open creates where
    ''' there is none.
    ''' </summary>
    Private Shared m_EXL As Microsoft.Office.Interop.Excel.Application
    Public ReadOnly Property EXL() As Microsoft.Office.Interop.Excel.Application
        Get
            Return m_EXL
        End Get
    End Property
    ''' <summary>
    ''' The third Workbooks.Open argument opens the file read-only. Any failure, including starting
    ''' Excel, yields Nothing.
    ''' </summary>
    Public Function Open(ByVal path As String, ByVal ViewFlag As Boolean) As Workbook
        Try
            If m_EXL Is Nothing Then
                m_EXL = New Microsoft.Office.Interop.Excel.Application()
                m_EXL.DisplayAlerts = False
            End If
            Open = m_EXL.Workbooks.Open(path, , True)
            m_EXL.Visible = ViewFlag
        Catch ex As Exception
            Open = Nothing
        End Try
    End Function
    Public Sub Close()
        m_EXL.ActiveWorkbook.Close()
    End Sub
    Public Sub Quit()
        If Not m_EXL Is Nothing Then
            m_EXL.Quit()
            ' A quit Excel can't be used again, so the next Open starts a new one.
            m_EXL = Nothing
        End If
    End Sub
    ''' <summary>
    ''' num is passed untyped to Worksheets, so a sheet index or a sheet name both work. False means
    ''' Excel is not running or the sheet was not found.
    ''' </summary>
    Public Function WorkSheet(ByVal num) As Boolean
        WorkSheet = False
        If m_EXL Is Nothing Then Return WorkSheet

        Dim ws As Microsoft.Office.Interop.Excel.Worksheet
        Try
            ws = m_EXL.ActiveWorkbook.Worksheets(num)
            ws.Activate()
            WorkSheet = True
        Catch ex As Exception
            ws = Nothing
        End Try
    End Function
    Public Function Range(ByVal str As String) As Microsoft.Office.Interop.Excel.Range
        Dim Wsheet As Microsoft.Office.Interop.Excel.Worksheet
        Range = Nothing
        Try
            Wsheet = m_EXL.ActiveSheet
            Range = Wsheet.Range(str)

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' The lookup also selects the chart, so it becomes Excel's current selection.
    ''' </summary>
    Public Function Chart(ByVal str As String) As Microsoft.Office.Interop.Excel.ChartObject
        Dim WSheet As Microsoft.Office.Interop.Excel.Worksheet
        Chart = Nothing
        Try
            WSheet = m_EXL.ActiveSheet
            Chart = WSheet.ChartObjects(str)
            Chart.Select()
        Catch ex As Exception
        End Try
    End Function
    Public Function Shape(ByVal str As String) As Microsoft.Office.Interop.Excel.Shape
        Dim Wsheet As Microsoft.Office.Interop.Excel.Worksheet
        Shape = Nothing
        Try
            Wsheet = m_EXL.ActiveSheet
            Shape = Wsheet.Shapes.Item(str)
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Shapes are tried first, so a shape named like a cell address, such as A1, wins over the
    ''' range. Shapes are copied with Copy, and ranges as a picture.
    ''' </summary>
    Public Function CopyObject(ByVal str As String) As Boolean
        Dim Range As Microsoft.Office.Interop.Excel.Range
        Dim Obj As Object = Nothing
        Range = Nothing
        Obj = Shape(str)
        If Obj Is Nothing Then
            Range = Me.Range(str)
            If Not (Range Is Nothing) Then
                Range.CopyPicture()
                Return True
            End If
        Else
            Obj.Copy()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unlike CopyObject, both shapes and ranges are copied as pictures. The untyped result is
    ''' always True or False.
    ''' </summary>
    Public Function GetObjectAsPicture(ByVal str As String)
        Dim Obj As Object = Nothing

        Obj = Shape(str)
        If Obj Is Nothing Then
            Obj = Range(str)
        End If

        If Not Obj Is Nothing Then
            Obj.CopyPicture()
            Return True
        Else
            Return False
        End If
    End Function

End Class
