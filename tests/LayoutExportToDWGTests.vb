Imports Bricscad.ApplicationServices

Public Class LayoutExportToDWGTests

    <Fact>
    Public Sub ExportsEveryPaperLayout()
        Dim doc As Document = OpenDrawing()
        Teigha.DatabaseServices.LayoutManager.Current.CreateLayout("A1")
        ' FILEDIA starts at 1 so the test can see that the run sets it to 0 itself, while the
        ' return to 1 only appears as a setvar line written to the command line.
        Application.SetSystemVariable("FILEDIA", 1)
        ' Drops the four characters of ".dwg": folder\Plan.dwg gives folder\Plan, so each expected
        ' target is folder\Plan_<layout>.DWG.
        Dim plan As String = doc.Name.Substring(0, doc.Name.Length - 4)

        Dim output As String = CommandLine(Sub() Call New AcScriptObjects_CADPLOT_LayoutExportToDWG().exportLayouts(doc))

        Assert.Equal(0, Application.GetSystemVariable("FILEDIA"))
        Assert.Equal({"(command ""CTAB"" ""Layout1"" ""_.EXPORTLAYOUT"" """ & plan & "_Layout1.DWG"")",
                      "(command ""CTAB"" ""A1"" ""_.EXPORTLAYOUT"" """ & plan & "_A1.DWG"")",
                      "(setvar ""FILEDIA"" 1)",
                      "Layouts exported: 2"},
                     output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub ExistingFileIsExportedOnlyWithOverwrite()
        Dim doc As Document = OpenDrawing()
        Dim target As String = doc.Name.Substring(0, doc.Name.Length - 4) & "_Layout1.DWG"
        ' An empty file already sits at the first target, so the first run must skip Layout1 and
        ' count nothing.
        File.WriteAllText(target, "")
        Dim export As New AcScriptObjects_CADPLOT_LayoutExportToDWG

        Dim output As String = CommandLine(Sub() export.exportLayouts(doc))
        Assert.DoesNotContain("EXPORTLAYOUT", output)
        Assert.Contains("Layouts exported: 0", output)

        ' The same instance is reused, so Overwrite is the only difference between the two runs.
        export.Overwrite = True
        Assert.Contains("""_.EXPORTLAYOUT"" """ & target & """", CommandLine(Sub() export.exportLayouts(doc)))
    End Sub

End Class
