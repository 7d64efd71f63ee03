Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Stand-in drawings for the tests, and what their command line shows.</summary>
Friend Module Drawings

    ''' <summary>A new drawing, Plan.dwg in a folder of its own, made the active document; the UI in English.</summary>
    Function OpenDrawing() As Document
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        Dim doc As New Document(IO.Path.Combine(folder, "Plan.dwg"))
        Application.DocumentManager.MdiActiveDocument = doc
        Return doc
    End Function

    ''' <summary>What Action writes to the command line.</summary>
    Function CommandLine(Action As Action) As String
        Dim console As TextWriter = System.Console.Out
        Dim written As New StringWriter()
        System.Console.SetOut(written)
        Try
            Action()
        Finally
            System.Console.SetOut(console)
        End Try
        Return written.ToString()
    End Function

    ''' <summary>
    ''' A new drawing (OpenDrawing) with a 420 x 297 frame block FRAME, a block OTHER, a layer FRAMES
    ''' and a named page setup A3 (plot configuration A3.pc3).
    ''' </summary>
    Function FrameDrawing() As Document
        Dim doc As Document = OpenDrawing()
        Dim tr As Transaction = doc.Database.TransactionManager.StartTransaction()
        Dim blocks As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite)
        Dim frame As New BlockTableRecord With {.Name = "FRAME"}
        blocks.Add(frame)
        Dim corners() As Point3d = {New Point3d(0, 0, 0), New Point3d(420, 0, 0), New Point3d(420, 297, 0), New Point3d(0, 297, 0)}
        For i As Integer = 0 To 3
            frame.AppendEntity(New Line(corners(i), corners((i + 1) Mod 4)))
        Next
        Dim other As New BlockTableRecord With {.Name = "OTHER"}
        blocks.Add(other)
        other.AppendEntity(New Line(corners(0), corners(2)))
        DirectCast(tr.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable).Add(New LayerTableRecord With {.Name = "FRAMES"})
        DirectCast(tr.GetObject(doc.Database.PlotSettingsDictionaryId, OpenMode.ForWrite), DBDictionary).SetAt("A3", New PlotSettings(False) With {.PlotSettingsName = "A3", .PlotConfigurationName = "A3.pc3"})
        Return doc
    End Function

    ''' <summary>Inserts Block at X, 0 in model space, turned by Rotation, with the attribute SHEET = Sheet.</summary>
    Function AddFrame(Doc As Document, X As Double, Rotation As Double, Layer As String, Sheet As String, Optional Block As String = "FRAME") As BlockReference
        Dim tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
        Dim blocks As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
        Dim layers As LayerTable = tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
        Dim frame As New BlockReference(New Point3d(X, 0, 0), blocks(Block)) With {.Rotation = Rotation, .LayerId = layers(Layer)}
        DirectCast(tr.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord).AppendEntity(frame)
        frame.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = "SHEET", .TextString = Sheet})
        Return frame
    End Function

    Function Layouts(Doc As Document) As Dictionary(Of String, Layout)
        Dim tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
        Dim dict As DBDictionary = tr.GetObject(Doc.Database.LayoutDictionaryId, OpenMode.ForRead)
        Return dict.Cast(Of DBDictionaryEntry).ToDictionary(Function(e) e.Key, Function(e) DirectCast(tr.GetObject(e.Value, OpenMode.ForRead), Layout))
    End Function

    ''' <summary>The one viewport on the layout LayoutName.</summary>
    Function ViewportOf(Doc As Document, LayoutName As String) As Viewport
        Dim tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
        Dim space As BlockTableRecord = tr.GetObject(Layouts(Doc)(LayoutName).BlockTableRecordId, OpenMode.ForRead)
        Return space.Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of Viewport).Single()
    End Function

End Module
