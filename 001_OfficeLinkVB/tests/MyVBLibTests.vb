''' <summary>
''' Checks that OpenText reads lines from the given text and gives Nothing for Nothing.
''' </summary>
Public Class MyVBLibTests

    <Fact>
    Public Sub OpenTextReadsTheTextOrGivesNothing()
        Dim vbLib As New MyVBLib()
        Assert.Equal("a", vbLib.OpenText("a" & vbLf & "b").ReadLine())
        Assert.Null(vbLib.OpenText(Nothing))
    End Sub

End Class
