''' <summary>
''' Wraps text in a StringReader, returning Nothing if construction throws.
''' </summary>
Public Class MyVBLib

    Public Function OpenText(ByVal Text As String) As System.IO.StringReader
        OpenText = Nothing
        Try
            OpenText = New System.IO.StringReader(Text)
        Catch ex As Exception
        End Try
    End Function

End Class
