Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry

''' <summary>
''' Colouring, selecting and picking objects by the imported results.
''' </summary>
Public Class ResultsViewTests

    ''' <summary>
    ''' The sample with results: absolute and by-volume values per material, the covering left
    ''' without a result.
    ''' </summary>
    Private Shared Function WithResults() As Opened
        ' The absolutes 2700, 90, 1200, 1200 and 12000 and the by-volume values 300, 45, 400, 300
        ' and 12000 are the numbers that the colouring and selection tests below trace.
        Dim o As New Opened
        o.Import({"Wall", "Concrete", 200.0, "SUCCESS", 2700.0, 300.0, "FACTOR-CONCRETE", "Concrete C30/37"},
                 {"Wall", "Mineral wool", 50.0, "SUCCESS", 90.0, 45.0, "FACTOR-MINERAL-WOOL", "Mineral wool 50"},
                 {"Wall", "Brick", Nothing, "SUCCESS", 1200.0, 400.0, "FACTOR-BRICK", "Brick"},
                 {"Slab", "Concrete", 200.0, "SUCCESS", 1200.0, 300.0, "FACTOR-CONCRETE", "Concrete C30/37"},
                 {"Beam", "Steel", Nothing, "SUCCESS", 12000.0, 12000.0, "FACTOR-STEEL", "Steel S355"},
                 {"Slab", "Bitumen", Nothing, "UNRECOGNIZED", Nothing, Nothing, Nothing, "Bitumen membrane"},
                 {"Opening", "Air", Nothing, "UNRECOGNIZED", Nothing, Nothing, Nothing, ""})
        Return o
    End Function

    Private Shared Function ColorOf(o As Opened, reference As String) As Integer
        ' Reading Value throws for a row without a colour, which is why the uncoloured covering is
        ' checked through HasValue instead.
        Return o.Row(reference).Color.Value.ToArgb
    End Function

    Private Shared Sub SetValue(o As Opened, group As String, index As Integer, value As Double)
        ' Writes a double into one property of a named group, found by identity, without another
        ' import. The colouring and share tools read the changed value on their next run.
        o.Group(group).ModelGroup.GroupProperties.TrySetValue(o.View.Cube.Identities("UNREADABLE_" & index), New DoubleValue(value))
    End Sub

    Private Shared Function Isolated(o As Opened) As String()
        ' Returns the ids of the objects isolated in the 3D palette, with the actor- prefix
        ' stripped and sorted so that comparisons ignore the order of isolation.
        Return o.Palette.Isolated.Select(Function(k) k.Id.Replace("actor-", "")).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ColoursObjectsByQuartileOfTheValue()
        Dim o = WithResults()
        ' Hiding every object first shows that the colouring tool makes them visible again.
        o.Palette.HideAllObjects(True)
        o.View.RibbonToolClick("Main", "UNREADABLE_4276")
        Assert.False(o.Palette.AllHidden)
        ' 300 ends the first band, 400 and 12000 fall in the one-value second band.
        Assert.Equal(Color.FromArgb(223, 254, 0).ToArgb, ColorOf(o, "slab-1"))
        ' wall-2 and beam-2 share a colour even though their by-volume values, 400 and 12000, are
        ' far apart.
        Assert.Equal(Color.FromArgb(255, 215, 5).ToArgb, ColorOf(o, "wall-2"))
        Assert.Equal(Color.FromArgb(255, 215, 5).ToArgb, ColorOf(o, "beam-2"))
        ' The covering has no result and gets no colour at all.
        Assert.False(o.Row("covering-1").Color.HasValue)
    End Sub

    <Fact>
    Public Sub ColoursObjectsByCumulativeShare()
        Dim o = WithResults()
        o.View.RibbonToolClick("Main", "UNREADABLE_4072")
        ' The values summed from the lowest up pass a third of the total with the highest one,
        ' which leaves the green band.
        Assert.Equal(Color.FromArgb(254, 176, 5).ToArgb, ColorOf(o, "beam-1"))
        ' Summed upward from 90, the values 90, 1200, 1200 and 2700 stay under a third of the
        ' total until 12000 is added. That is why slab-1's 1200 is green and only the steel turns
        ' orange.
        Assert.Equal(Color.FromArgb(118, 205, 2).ToArgb, ColorOf(o, "slab-1"))
        ' A value holding the empty marker is grey and moves no border.
        SetValue(o, "Class: Wall, Material: Mineral wool, Thickness: 50 mm", 11478, Double.MinValue)
        o.View.RibbonToolClick("Main", "UNREADABLE_4072")
        ' The same two colours after the rerun show that dropping the 90 from the sum moves
        ' neither border.
        Assert.Equal(Color.FromArgb(254, 176, 5).ToArgb, ColorOf(o, "beam-1"))
        Assert.Equal(Color.FromArgb(118, 205, 2).ToArgb, ColorOf(o, "slab-1"))
    End Sub

    <Fact>
    Public Sub ClustersByCumulativeShareFromTheLowestValue()
        Dim o As New Opened
        o.Import({"Wall", "Concrete", 200.0, "SUCCESS", 14.0, 1.0, "", "Concrete C30/37"},
                 {"Wall", "Mineral wool", 50.0, "SUCCESS", 64.0, 1.0, "", "Mineral wool 50"},
                 {"Wall", "Brick", Nothing, "SUCCESS", 10.0, 1.0, "", "Brick"},
                 {"Slab", "Concrete", 200.0, "SUCCESS", 12.0, 1.0, "", "Concrete C30/37"})
        ' Resolves a cube identity from its numeric key, the same way Prop builds keys when
        ' reading.
        Dim id = Function(i As Integer) o.View.Cube.Identities("UNREADABLE_" & i)
        ' Calls the private clustering method directly, reading values from property 11478 (the
        ' absolute column) and writing labels into 7398.
        o.Call("SetResultClusters", o.View, id(11478), id(7398), True)
        ' 10, 12 and 14 pass a third of the total at 14, and 64 passes half of it.
        Dim clusters = o.Groups().Where(Function(g) Opened.Prop(g, 11478) IsNot Nothing).OrderBy(Function(g) CDbl(Opened.Prop(g, 11478)))
        ' The total is 100. The ascending sums 10, 22 and 36 first pass 33.3 at 14, labelled Mid,
        ' and 100 passes 50 at 64, labelled Excellent. Groups without property 11478 were filtered
        ' out before sorting.
        Assert.Equal({"Low", "Low", "Mid", "Excellent"}, clusters.Select(Function(g) CStr(Opened.Prop(g, 7398))))
    End Sub

    <Fact>
    Public Sub EmptyValuesAreGreyAndHalfTransparent()
        Dim o = WithResults()
        Dim brick = o.Group("Class: Wall, Material: Brick").ModelGroup
        ' Clearing the brick group's by-volume property leaves wall-2 with no value for the
        ' quartile colouring.
        brick.GroupProperties.TrySetValue(o.View.Cube.Identities("UNREADABLE_7250"), Nothing)
        o.View.RibbonToolClick("Main", "UNREADABLE_4276")
        ' The empty colour is grey with an alpha of 0.
        Assert.Equal(Color.FromArgb(0, 125, 125, 125).ToArgb, ColorOf(o, "wall-2"))
        Assert.Equal(TransparencyType.Half, o.Row("wall-2").Transparency.Type)
        ' The Double.MinValue marker is left out of the total of the shares.
        SetValue(o, "Class: Beam, Material: Steel", 11478, Double.MinValue)
        o.Call("SetResultPercentages", o.View, o.View.Cube.Identities("UNREADABLE_11478"), o.View.Cube.Identities("UNREADABLE_7198"))
        ' Without the steel's 12000, the total is 2700 + 90 + 1200 + 1200 = 5190, and the concrete
        ' wall's 2700 is 52.0 % of it. Both 1200s count in this sum.
        Assert.Equal(52.0, Opened.Prop(o.Group("Class: Wall, Material: Concrete, Thickness: 200 mm"), 7198))
    End Sub

    <Fact>
    Public Sub ColoursByEnumeration()
        Dim o = WithResults()
        o.View.RibbonToolClick("Main", "UNREADABLE_4500")
        ' The brick result succeeded, so its object turns green with no transparency set.
        Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb, ColorOf(o, "wall-2"))
        Assert.Null(o.Row("wall-2").Transparency)
        ' The covering's material row has no result: the group without details.
        Assert.Equal(Color.FromArgb(0, 125, 125, 125).ToArgb, ColorOf(o, "covering-1"))
        ' The covering gets the same grey as an empty value, but with the transparency type
        ' Transparent50 rather than Half.
        Assert.Equal(TransparencyType.Transparent50, o.Row("covering-1").Transparency.Type)
    End Sub

    <Fact>
    Public Sub SelectsTheShareOfTheTotal()
        Dim o = WithResults()
        ' From the top: the entry crossing the threshold is still taken.
        o.View.RibbonToolClick("Main", "UNREADABLE_4832")
        ' The first tool takes only the steel, whose rows lie on both beams.
        Assert.Equal({"beam-1", "beam-2"}, Isolated(o))
        o.View.RibbonToolClick("Main", "UNREADABLE_5182")
        ' The distinct absolutes total 12000 + 2700 + 1200 + 90 = 15990, and 80 % of that is
        ' 12792. 12000 stays under it and 2700 crosses it, so the concrete wall's objects are
        ' added.
        Assert.Equal({"beam-1", "beam-2", "wall-1", "wall-3"}, Isolated(o))
        ' From the bottom: what is left once 80 % is passed, the crossing entry left out, and
        ' the groups without a value last of all.
        o.View.RibbonToolClick("Main", "UNREADABLE_5380")
        Assert.Equal({"covering-1", "slab-1", "slab-2", "wall-1", "wall-2"}, Isolated(o))

        ' Equal values count once in the total, as in the walk: 40 and 30 pass 80 % of 80.
        Dim same As New Opened
        same.Import({"Wall", "Concrete", 200.0, "SUCCESS", 40.0, 1.0, "", "Concrete C30/37"},
                    {"Wall", "Mineral wool", 50.0, "SUCCESS", 30.0, 1.0, "", "Mineral wool 50"},
                    {"Wall", "Brick", Nothing, "SUCCESS", 10.0, 1.0, "", "Brick"},
                    {"Slab", "Concrete", 200.0, "SUCCESS", 10.0, 1.0, "", "Concrete C30/37"},
                    {"Beam", "Steel", Nothing, "SUCCESS", 10.0, 1.0, "", "Steel S355"})
        same.View.RibbonToolClick("Main", "UNREADABLE_5182")
        ' The distinct values total 40 + 30 + 10 = 80, so 80 % is 64. 40 stays under, 40 + 30 = 70
        ' crosses and is taken, and the 10s are never reached.
        Assert.Equal({"wall-1", "wall-3"}, Isolated(same))
    End Sub

    <Fact>
    Public Sub SelectsByClusterAndBySuccess()
        Dim o = WithResults()
        o.View.RibbonToolClick("Main", "UNREADABLE_5764")
        ' The first cluster tool isolates three objects and hides the rest, wall-2 among them.
        Assert.Equal({"slab-1", "wall-1", "wall-3"}, Isolated(o))
        Assert.True(o.Palette.IsVisible(o.Row("slab-1")))
        Assert.False(o.Palette.IsVisible(o.Row("wall-2")))
        ' No group has the last cluster: everything is hidden.
        Assert.True(o.View.ClickGroupTool("UNREADABLE_5890"))
        ' The group tool reports the click as handled even though it matches no group.
        Assert.True(o.Palette.AllHidden)
        o.View.RibbonToolClick("Main", "UNREADABLE_6238")
        ' This tool isolates only covering-1, the object whose material row has no result.
        Assert.Equal({"covering-1"}, Isolated(o))
        o.View.RibbonToolClick("Main", "UNREADABLE_6102")
        Assert.DoesNotContain("covering-1", Isolated(o))
        ' The other tool leaves covering-1 out and includes beam-2.
        Assert.Contains("beam-2", Isolated(o))
    End Sub

    <Fact>
    Public Sub ResetRestoresStoredAppearances()
        Dim o = WithResults()
        o.View.RibbonToolClick("Main", "UNREADABLE_4500")
        ' The reset runs after the enumeration colouring.
        o.View.RibbonToolClick("Main", "UNREADABLE_6720")
        ' The asserted colours are the stored ones, and beam-1 gets its half transparency back as
        ' well.
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb, ColorOf(o, "slab-2"))
        Assert.Equal(Color.FromArgb(178, 34, 34).ToArgb, ColorOf(o, "beam-1"))
        Assert.Equal(TransparencyType.Half, o.Row("beam-1").Transparency.Type)
        Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb, ColorOf(o, "wall-2"))
    End Sub

    <Fact>
    Public Sub GhostTogglesSendTheirMessages()
        Dim o As New Opened
        ' Clicking this key on the Main tab sends no message.
        o.View.RibbonToolClick("Main", "UNREADABLE_12136")
        Assert.Empty(o.Player.SentMessages)
        o.View.RibbonToolClick("Main", "UNREADABLE_6562")
        ' ClickGroupTool handles the same key and returns True.
        Assert.True(o.View.ClickGroupTool("UNREADABLE_6562"))
        ' The tabs are built before the Settings click.
        o.View.GetRibbonTabs()
        o.View.RibbonToolClick("Settings", "UNREADABLE_12136")
        o.View.RibbonToolClick("Main", "UNREADABLE_14716")
        ' The later clicks send four messages, two of them equal.
        Assert.Equal({"UNREADABLE_7376", "UNREADABLE_7350", "UNREADABLE_7350", "UNREADABLE_15804"}, o.Player.SentMessages)
    End Sub

    <Fact>
    Public Sub PickExpandsToVisibleMaterialRows()
        Dim o As New Opened
        ' The view has exactly one pick solver.
        Dim solver = o.View.PickSolvers.Single()
        Dim pick = Function(reference As String)
                       Dim candidates = o.Rows(reference)
                       ' GetPickedRow runs on the candidates before GetPickedRows, and
                       ' IsSingleObject is read after both.
                       solver.GetPickedRow(candidates)
                       Return solver.GetPickedRows(candidates).Select(Function(r) r.ModelRow.Reference).ToArray()
                   End Function
        ' Picking wall-1 yields its material rows dim-1, dim-2 and dim-9 rather than the object
        ' row itself.
        Assert.Equal({"dim-1", "dim-2", "dim-9"}, pick("wall-1"))
        Assert.False(solver.IsSingleObject)
        ' An object without material rows in view is picked alone.
        o.Model.FindRow("dim-8").IsExcluded = True
        ' With dim-8 excluded, beam-2 has no material row in view.
        Assert.Equal({"beam-2"}, pick("beam-2"))
        Assert.True(solver.IsSingleObject)
        ' ExpandPickedRow lists beam-1's single material row.
        Assert.Equal({"dim-7"}, solver.ExpandPickedRow(o.Row("beam-1")).Select(Function(r) r.ModelRow.Reference))
    End Sub

    <Fact>
    Public Sub PickDataFollowsTheStyle()
        Dim o As New Opened
        Dim solver = o.View.PickSolvers.Single()
        Dim wall = o.Row("wall-1")
        Dim rows = o.Rows("dim-1", "dim-2", "dim-3")
        Dim names = solver.GetPickData(wall, rows, PickDataStyle.NameAndDataTypeStyle)
        ' The name style counts the rows in its title and lists their materials as items: two
        ' concrete rows and one mineral wool row.
        Assert.Equal("Dimensions: 3", names.Title)
        Assert.Equal({"Concrete=2", "Mineral wool=1"}, names.Sections.Single().Items.Select(Function(i) i.Key & "=" & i.Value))
        Dim details = solver.GetPickData(wall, rows, PickDataStyle.MeasureValuesStyle)
        Assert.Equal("Dimensions", details.Title)
        ' The measure style puts the net volume summed over the three rows, 11 m³, in its second
        ' section.
        Assert.Contains(details.Sections(1).Items, Function(i) i.Key = "Qty_NetVolume_m3" AndAlso i.Value = "11 m³")
        ' For a single row, the title carries that row's material name.
        Assert.Equal("Dimensions: Concrete", solver.GetPickData(wall, o.Rows("dim-1"), PickDataStyle.NameAndDataTypeStyle).Title)
        ' With no rows, the details style uses the object for the title.
        Assert.Equal("Wall (Wall)", solver.GetPickData(wall, New RowViewCollection, PickDataStyle.DetailsStyle).Title)
    End Sub
End Class
