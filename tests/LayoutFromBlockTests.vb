Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class LayoutFromBlockTests

    Private Shared Function FramesToLayouts() As AcScriptObjects_CADPLOT_LayoutFromBlock
        ' Each filter matches what FrameDrawing and AddFrame build: block FRAME, layer FRAMES,
        ' attribute SHEET for the layout name, and the page setup A3.
        Return New AcScriptObjects_CADPLOT_LayoutFromBlock With {.BlocknameFilter = "FRAME", .LayernameFilter = "FRAMES", .LayoutNameFromATT = "SHEET", .PageSetupNameFilter = "A3"}
    End Function

    ''' <summary>
    ''' Coordinates are compared to six decimal places, since rotated positions come from sines and
    ''' cosines.
    ''' </summary>
    Private Shared Sub AssertAt(X As Double, Y As Double, Point As Point3d)
        Assert.Equal(X, Point.X, 6)
        Assert.Equal(Y, Point.Y, 6)
    End Sub

    <Fact>
    Public Sub CreatesALayoutWithViewportPerFrame()
        Dim doc As Document = FrameDrawing()
        AddFrame(doc, 0, 0, "FRAMES", "S1")
        ' The second frame is turned by 0.5 radians about its insertion point at 1000, 0.
        Dim turned As BlockReference = AddFrame(doc, 1000, 0.5, "FRAMES", "S2")
        Dim job As AcScriptObjects_CADPLOT_LayoutFromBlock = FramesToLayouts()
        job.ScaleFactor = 0.5
        job.ViewportLayer = "VIEWPORTS"
        Dim result As Boolean

        Dim output As String = CommandLine(Sub() result = job.createLayoutsFromBlocks(doc))

        Assert.True(result)
        Assert.Contains("Layouts created: 2", output)
        Assert.Equal({"Model", "Layout1", "S1", "S2"}, Layouts(doc).Keys)
        Assert.Equal("A3.pc3", Layouts(doc)("S2").PlotConfigurationName)
        ' The SHEET attribute of the turned frame still reads S2, so making the layout leaves the
        ' block reference as it was.
        Assert.Equal("S2", DirectCast(doc.Database.TransactionManager.StartTransaction().GetObject(turned.AttributeCollection.Cast(Of ObjectId).Single(), OpenMode.ForRead), AttributeReference).TextString)
        ' An unturned 420 x 297 frame at the origin has its centre at 210, 148.5, which becomes
        ' the view target.
        AssertAt(210, 148.5, ViewportOf(doc, "S1").ViewTarget)
        Dim vp As Viewport = ViewportOf(doc, "S2")
        ' The viewport is the frame times ScaleFactor: 420 x 0.5 = 210 wide, 297 x 0.5 = 148.5
        ' high.
        Assert.Equal(210, vp.Width, 6)
        Assert.Equal(148.5, vp.Height, 6)
        ' The centre lies at half the width and half the height, so the viewport's lower left
        ' corner sits at the paper origin.
        AssertAt(105, 74.25, vp.CenterPoint)
        ' The frame centre 210, 148.5 is turned by 0.5 about 1000, 0: x = 1000 + cos·210 −
        ' sin·148.5, y = sin·210 + cos·148.5.
        AssertAt(1000 + Math.Cos(0.5) * 210 - Math.Sin(0.5) * 148.5, Math.Sin(0.5) * 210 + Math.Cos(0.5) * 148.5, vp.ViewTarget)
        ' The twist is the frame rotation taken from a full turn, 2π − 0.5, which undoes the turn
        ' on the paper.
        Assert.Equal(2 * Math.PI - 0.5, vp.TwistAngle, 6)
        Assert.Equal(0.5, vp.CustomScale)
        Assert.True(vp.Locked)
        Assert.Equal("VIEWPORTS", vp.Layer)
    End Sub

    <Fact>
    Public Sub EmptyAndTakenNamesAreNumbered()
        Dim doc As Document = FrameDrawing()
        AddFrame(doc, 0, 0, "FRAMES", "S1")
        ' The second S1 and the empty name at 2000 test how taken and empty names are handled.
        AddFrame(doc, 1000, 0, "FRAMES", "S1")
        AddFrame(doc, 2000, 0, "FRAMES", "")

        CommandLine(Sub() FramesToLayouts().createLayoutsFromBlocks(doc))

        ' A taken name gets 001 appended (S1001) and an empty name becomes 001; with ViewportLayer
        ' left unset, the viewport lands on layer 0.
        Assert.Equal({"Model", "Layout1", "001", "S1", "S1001"}, Layouts(doc).Keys)
        Assert.Equal("0", ViewportOf(doc, "001").Layer)
    End Sub

    <Fact>
    Public Sub FiltersLeaveOutWhatTheyDoNotMatch()
        Dim job As AcScriptObjects_CADPLOT_LayoutFromBlock = FramesToLayouts()
        ' Filters are lists split by "; " with wildcards, matched without regard to case: fr?me
        ' matches FRAME and FRAME* matches FRAMES.
        job.BlocknameFilter = "X; fr?me"
        job.LayernameFilter = "FRAME*"
        Assert.Equal({"Model", "Layout1", "IN"}, LayoutsFromThreeFrames(job))

        ' Empty filters let every block and layer through, and the attribute tag itself may be a
        ' wildcard.
        job.BlocknameFilter = ""
        job.LayernameFilter = ""
        job.LayoutNameFromATT = "SHE*"
        Assert.Equal({"Model", "Layout1", "IN", "ON_LAYER_0", "OTHER_BLOCK"}, LayoutsFromThreeFrames(job))
    End Sub

    ''' <summary>
    ''' Each frame misses a different filter: IN matches all of them, ON_LAYER_0 lies on layer 0,
    ''' and OTHER_BLOCK uses the block OTHER.
    ''' </summary>
    Private Shared Function LayoutsFromThreeFrames(Job As AcScriptObjects_CADPLOT_LayoutFromBlock) As IEnumerable(Of String)
        Dim doc As Document = FrameDrawing()
        AddFrame(doc, 0, 0, "FRAMES", "IN")
        AddFrame(doc, 1000, 0, "0", "ON_LAYER_0")
        AddFrame(doc, 2000, 0, "FRAMES", "OTHER_BLOCK", "OTHER")
        CommandLine(Sub() Job.createLayoutsFromBlocks(doc))
        Return Layouts(doc).Keys
    End Function

    <Fact>
    Public Sub PageSetupIsFoundAmongTheLayouts()
        Dim doc As Document = FrameDrawing()
        AddFrame(doc, 0, 0, "FRAMES", "S1")
        Layouts(doc)("Layout1").PlotConfigurationName = "L1.pc3"
        Dim job As AcScriptObjects_CADPLOT_LayoutFromBlock = FramesToLayouts()
        ' "LAYOUT1" names no page setup but does match the layout Layout1, regardless of case.
        job.PageSetupNameFilter = "LAYOUT1"

        Assert.True(job.createLayoutsFromBlocks(doc))

        Assert.Equal("L1.pc3", Layouts(doc)("S1").PlotConfigurationName)
        Dim setups As DBDictionary = doc.Database.TransactionManager.StartTransaction().GetObject(doc.Database.PlotSettingsDictionaryId, OpenMode.ForRead)
        ' The settings taken from Layout1 are also added as a named page setup beside A3.
        Assert.Equal({"A3", "Layout1"}, setups.Cast(Of DBDictionaryEntry).Select(Function(e) e.Key))
    End Sub

    <Fact>
    Public Sub NoFrameOrNoPageSetupStopsTheJob()
        Dim doc As Document = FrameDrawing()
        ' The only frame lies on layer 0, which the FRAMES filter rejects.
        AddFrame(doc, 0, 0, "0", "S1")
        Dim job As AcScriptObjects_CADPLOT_LayoutFromBlock = FramesToLayouts()
        ' Result starts True, so a False can only come from the method.
        Dim result As Boolean = True

        Assert.Contains("No Blocks to evaluate for layout creation.", CommandLine(Sub() result = job.createLayoutsFromBlocks(doc)))
        Assert.False(result)

        job.LayernameFilter = "0"
        ' A4 matches no page setup, so the job stops before any layout is made.
        job.PageSetupNameFilter = "A4"
        Assert.Contains("No pagesetups evaluated.", CommandLine(Sub() result = job.createLayoutsFromBlocks(doc)))
        Assert.False(result)
        Assert.Equal({"Model", "Layout1"}, Layouts(doc).Keys)

        ' A1 is made, then the taken name Layout1 fails: the run is shown as failed, with no layout counted.
        AddFrame(doc, 1000, 0, "0", "A1")
        AddFrame(doc, 2000, 0, "0", "Layout1")
        job.PageSetupNameFilter = "A3"
        Dim output As String = CommandLine(Sub() result = job.createLayoutsFromBlocks(doc))
        Assert.Contains("Layouts created: 0", output)
        Assert.Contains("Error creating layouts.", output)
        Assert.False(result)
    End Sub

End Class
