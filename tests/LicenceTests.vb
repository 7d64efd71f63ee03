Imports Bricscad.ApplicationServices

Public Class LicenceTests

    <Fact>
    Public Sub TheCommandListsBothFunctionsAndEachRefusesWithoutActivation()
        OpenDrawing()
        ' The list gives the two functions in this order, with these display names.
        Dim items As List(Of CBoxBase) = CBoxCommands.getScriptItems()
        Assert.Equal({"Layout creation based on blocks in modelspace", "Layouts export as DWGs"}, items.Select(Function(item) item.AcScriptItemName_DISPLAY))

        For Each item As CBoxBase In items
            ' Each item gets a fresh drawing with a matching frame, so only the missing activation
            ' can stop it.
            Dim doc As Document = FrameDrawing()
            AddFrame(doc, 0, 0, "FRAMES", "S1")
            Dim result As Boolean = True
            Dim output As String = CommandLine(Sub() result = item.executeFunction(doc))
            Assert.False(result)
            ' A refused item reports this message, returns False and adds no layout.
            Assert.Contains("Module not activated", output)
            Assert.Equal({"Model", "Layout1"}, Layouts(doc).Keys)
        Next
    End Sub

End Class
