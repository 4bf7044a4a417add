Imports System.Windows.Forms
Imports Datacubist.simplebim.Developer.Desktop
Imports Infragistics.Documents.Excel

''' <summary>
''' Export of the material rows to Excel, and import of results from Excel.
''' </summary>
Public Class ExcelTests

    ''' <summary>
    ''' Exports the opened model through the private ExportToExcelFile method, fails the test unless
    ''' that method reports success, and returns the first worksheet of the written file.
    ''' </summary>
    Private Shared Function Export(o As Opened) As Worksheet
        ' GetTempFileName creates an empty file at its own path, so appending the extension gives
        ' a fresh name for the export to write a new workbook to.
        Dim path = IO.Path.GetTempFileName() & ".xls"
        ' The path and Nothing fill the two parameters, so Call finds the two-parameter overload
        ' by argument count.
        Dim args As Object() = {path, Nothing}
        Assert.True(CBool(o.Call("ExportToExcelFile", args)))
        Return Workbook.Load(path).Worksheets(0)
    End Function

    Private Shared Function Line(s As Worksheet, row As Integer) As Object()
        ' Reads cells 0 to 11 of one row: the twelve columns up to the extra-data column, whose
        ' header "Fire rating" sits in cell 11 of row 0.
        Return Enumerable.Range(0, 12).Select(Function(c) s.Rows(row).Cells(c).Value).ToArray()
    End Function

    <Fact>
    Public Sub ExportWritesOneRowPerMergedMaterial()
        Dim o As New Opened
        Dim path = IO.Path.GetTempFileName() & ".xlsx"
        ' The ribbon tool opens a modal save dialog, and WhileClosing types the path and presses
        ' Save so that the click returns.
        WhileClosing(Of Form)(Sub() o.View.RibbonToolClick("Main", "UNREADABLE_7092"), ChoosingFile(path))
        Assert.Equal("info: Select save location for excel file: Export to excel file completed.", Messages.Shown.Last())
        Dim s = Workbook.Load(path).Worksheets(0)
        Assert.Equal("Fire rating", s.Rows(0).Cells(11).Value)
        ' Row 12 is the merged concrete wall: dim-1 and dim-3 are equal records whose quantities
        ' add up to 9. Column 7 is the thickness, 200 under the default quantity source.
        Assert.Equal(New Object() {"Wall", "Concrete", 9.0, "Gross", True, "TRUE", True, 200.0, "Basic Wall 250", "", "Concrete C30/37", "EI60"}, Line(s, 12))
        ' The brick wall has no thickness, so column 7 is empty, and it has no fire rating, so
        ' column 11 is an empty string.
        Assert.Equal(New Object() {"Wall", "Brick", 3.0, "Gross", True, "FALSE", False, Nothing, "Brick Wall", "", "Brick", ""}, Line(s, 14))
        ' The slab row takes the net quantity 4 from dim-5.
        Assert.Equal(New Object() {"Slab", "Concrete", 4.0, "Net"}, Line(s, 15).Take(4))
        ' The broken-geometry steel row is left out; the one without a quantity counts as one.
        Assert.Equal(New Object() {"Beam", "Steel", 1.0, "Broken"}, Line(s, 17).Take(4))
        ' Openings merged from two types and two fire ratings show the counts.
        Assert.Equal(New Object() {"Opening", "Air", 2.0, "Gross", True, "FALSE", False, Nothing, "2 items found", "", "", "2 items found"}, Line(s, 18))
        ' Only the first three cells of the covering row are compared, and its quantity is 0.1.
        Assert.Equal(New Object() {"Covering", "Gypsum board", 0.1}, Line(s, 19).Take(3))
        ' An empty quantity-type cell in row 20 shows that no material row follows the covering.
        Assert.Null(s.Rows(20).Cells(3).Value)
        ' The material rows come below the header block and keep it whole.
        Assert.Equal("simplebim addon knowledge", s.GetCell("A3").Value)
        Assert.Equal("Exported :", s.GetCell("A10").Value)
        ' Cell B10 holds the export time as a date, beside the label in A10.
        Assert.IsType(Of DateTime)(s.GetCell("B10").Value)
    End Sub

    <Fact>
    Public Sub QuantitySourcePicksTheIfcColumns()
        Dim o As New Opened
        o.View.RibbonToolClick("Main", "UNREADABLE_3142")
        ' Each export reads column 7 of the first material row: 250 after the first tool and 200
        ' after the second. These are the two thickness columns that MaterialSeltaDex also chooses
        ' between.
        Assert.Equal(250.0, Export(o).Rows(12).Cells(7).Value)
        o.View.RibbonToolClick("Main", "UNREADABLE_3030")
        Assert.Equal(200.0, Export(o).Rows(12).Cells(7).Value)
    End Sub

    <Fact>
    Public Sub ImportMakesAGroupPerResult()
        Dim o As New Opened
        ' Of the three results, the bitumen one has status UNRECOGNIZED and no values, so its
        ' group gets no absolute value.
        Dim sheet = Opened.ResultsSheet({"Wall", "Concrete", 200.0, "SUCCESS", 2700.0, 300.0, "FACTOR-CONCRETE", "Concrete C30/37"},
                                        {"WALL", "mineral wool", "50", "SUCCESS", 90.0, 45.0, "FACTOR-MINERAL-WOOL", "Mineral wool 50"},
                                        {"Slab", "Bitumen", Nothing, "UNRECOGNIZED", Nothing, Nothing, Nothing, "Bitumen membrane"})
        o.View.GetRibbonTabs()
        ' The import tool opens a file dialog, which ChoosingFile answers with the sheet's path
        ' and Open.
        WhileClosing(Of Form)(Sub() o.View.RibbonToolClick("Main", "UNREADABLE_3782"), ChoosingFile(sheet))
        Assert.True(DirectCast(o.Field("_buttonMaterialDetails"), Datacubist.simplebim.Developer.Desktop.Ribbon.RibbonButton).Enabled)
        Dim concrete = o.Group("Class: Wall, Material: Concrete, Thickness: 200 mm")
        Assert.Equal({"dim-1", "dim-3"}, concrete.ModelGroup.Rows.Select(Function(r) r.Reference))
        ' The share 96.8 is the concrete's absolute 2700 over the total of absolutes, 2700 + 90 =
        ' 2790, as a percentage rounded to one decimal. Bitumen's empty value adds nothing to the
        ' total.
        Assert.Equal(New Object() {"Wall", "Concrete", "Concrete C30/37", 2700.0, 300.0, 96.8},
                     {1256, 1316, 1430, 11478, 7250, 7198}.Select(Function(i) Opened.Prop(concrete, i)))
        ' The mineral wool share is 90 / 2790 = 3.2 %. The class and material keep their case from
        ' the sheet, and the thickness text "50" becomes 50 mm.
        Assert.Equal(3.2, Opened.Prop(o.Group("Class: WALL, Material: mineral wool, Thickness: 50 mm"), 7198))
        Dim bitumen = o.Group("Class: Slab, Material: Bitumen")
        Assert.Null(Opened.Prop(bitumen, 11478))
        ' The rows that no result claims make the leftover group.
        Dim rest = o.Group("UNREADABLE_6282")
        ' These are the seven rows that no result claims.
        Assert.Equal({"dim-4", "dim-5", "dim-7", "dim-8", "dim-9", "dim-10", "dim-11"}, rest.ModelGroup.Rows.Select(Function(r) r.Reference))
        Assert.Equal("Results", Opened.Prop(rest, 1256))
        ' The details ids the browser opens, by material row.
        Dim ids = DirectCast(o.Field("_matIdDic"), Dictionary(Of Datacubist.simplebim.Developer.Core.DataCube.DataModel.Row, String))
        ' The dictionary maps each material row to the details text of the result that claims it,
        ' here the concrete result's.
        Assert.Equal("FACTOR-CONCRETE", ids(o.Model.FindRow("dim-3")))
        ' dim-6 is in neither the concrete group nor the leftover group, and it has no entry.
        Assert.False(ids.ContainsKey(o.Model.FindRow("dim-6")))

        ' A second import replaces the groups, also when no result has a by-volume value to
        ' cluster.
        o.Import({"Wall", "Brick", Nothing, "SUCCESS", 1.0, Nothing, "", "Brick"})
        ' Only the new result's group and the leftover group remain.
        Assert.Equal({"Class: Wall, Material: Brick", "UNREADABLE_6282"}, o.Groups().Select(Function(g) g.Name))
    End Sub

    <Fact>
    Public Sub ImportSortsResultsIntoQuartileClusters()
        Dim o As New Opened
        ' Eight distinct values by volume: two per quartile, the border value going to the lower one.
        o.Import({"Wall", "Concrete", 200.0, "SUCCESS", 1.0, 1.0, "", "Concrete C30/37"},
                 {"Wall", "Mineral wool", 50.0, "SUCCESS", 1.0, 2.0, "", "Mineral wool 50"},
                 {"Wall", "Brick", Nothing, "SUCCESS", 1.0, 3.0, "", "Brick"},
                 {"Slab", "Concrete", 200.0, "SUCCESS", 1.0, 4.0, "", "Concrete C30/37"},
                 {"Slab", "Bitumen", Nothing, "SUCCESS", 1.0, 5.0, "", "Bitumen membrane"},
                 {"Beam", "Steel", Nothing, "SUCCESS", 1.0, 6.0, "", "Steel S355"},
                 {"Opening", "Air", Nothing, "SUCCESS", 1.0, 7.0, "", ""},
                 {"Covering", "Gypsum board", 13.0, "SUCCESS", 1.0, 8.0, "", "Gypsum board 13"})
        ' The groups are sorted by property 7250, which holds the by-volume value, and their
        ' labels are then read from property 7398 in that order.
        Dim names = o.Groups().OrderBy(Function(g) CDbl(Opened.Prop(g, 7250))).Select(Function(g) CStr(Opened.Prop(g, 7398)))
        ' Sorted ascending, the eight groups take four labels in runs of three, two, two and one.
        Assert.Equal({7466, 7466, 7466, 7484, 7484, 7510, 7510, 7534}.Select(Function(i) "UNREADABLE_" & i), names)
        ' Every absolute is 1, so each of the eight groups holds 1 / 8 = 12.5 % of the total.
        Assert.Equal(12.5, Opened.Prop(o.Groups()(0), 7198))
    End Sub

    <Fact>
    Public Sub UnreadableFileChangesNothing()
        Dim o As New Opened
        o.Import({"Wall", "Brick", Nothing, "SUCCESS", 1.0, 1.0, "", "Brick"})
        Dim before = o.Groups().Count
        Dim garbage = IO.Path.GetTempFileName()
        ' The file holds plain text that is not a workbook, so the import fails while reading it.
        IO.File.WriteAllText(garbage, "not a workbook")
        o.Call("ImportResultsFromExcel", garbage)
        ' The failure comes back as an error message rather than being thrown out of the call.
        Assert.Equal("error: UNREADABLE_10570: UNREADABLE_10878", Messages.Shown.Last())
        ' The groups from the first import survive the failed one.
        Assert.Equal(before, o.Groups().Count)
    End Sub
End Class
