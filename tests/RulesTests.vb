Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' The rules the jobs rest on, in the classes the build completes.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub ColourBandsRunFromStartTowardEnd()
        ' The band runs from start 10 to end 20 in 10 bands, from black to (100, 200, 250).
        Dim item As New ColorLookUpTableItem(10, 20, 10, Color.FromArgb(0, 0, 0), Color.FromArgb(100, 200, 250))
        Dim c As Color
        ' 15 is half way: band 5 of 10, so half of each channel's range.
        Assert.True(item.TryGetColorForValue(15, False, False, c))
        ' Half of 100, 200 and 250 gives (50, 100, 125).
        Assert.Equal(Color.FromArgb(50, 100, 125).ToArgb, c.ToArgb)
        ' The start value gets the start colour when the first flag is set.
        Assert.True(item.TryGetColorForValue(10, True, False, c))
        Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb, c.ToArgb)
        ' The end value gets the end colour when the second flag is set.
        Assert.True(item.TryGetColorForValue(20, False, True, c))
        Assert.Equal(Color.FromArgb(100, 200, 250).ToArgb, c.ToArgb)
        ' 21 lies past the end, so it gets no colour even with both flags set.
        Assert.False(item.TryGetColorForValue(21, True, True, c))
        ' Fewer than three values give no bands: one band of the start colour.
        Assert.True(New ColorLookUpTableItem(10, 20, 0, Color.Red, Color.Blue).TryGetColorForValue(19, False, False, c))
        ' With 0 as the third argument, 19, close to the end, still gets the start colour.
        Assert.Equal(Color.Red.ToArgb, c.ToArgb)
    End Sub

    <Fact>
    Public Sub MaterialRecordsMergeWhenEqual()
        Dim o As New Opened
        Dim table = o.View.InScopeTables("Dimensions")
        ' The FireRating column is passed as extra data, and it appears as "Fire rating" below.
        Dim extra = table.FilteredInColumns.Where(Function(c) c.Key = "FireRating").ToList()
        Dim make = Function(ref As String) New MaterialSeltaDex(o.Row(ref), extra, False)

        Dim wall = make("dim-1")
        ' Records compare by value: dim-1 and dim-3 are equal, dim-2 is not.
        Assert.Equal(wall, make("dim-3"))
        Assert.NotEqual(wall, make("dim-2"))
        wall.Add(make("dim-3"))
        ' Add folds the second record's quantity in, giving 9.
        Assert.Equal(9.0, wall.Quantity)

        ' Openings merge whatever their type and extra data; both are gathered.
        Dim door = make("dim-9")
        Assert.Equal(door, make("dim-10"))
        door.Add(make("dim-10"))
        ' Both types and both fire ratings are kept, in the order the rows were added.
        Assert.Equal({"Door opening", "Window opening"}, door.TypeResolved)
        Assert.Equal({"EI30", "E30"}, door.AdditionalDataResolved("Fire rating"))
    End Sub

    <Fact>
    Public Sub MaterialRecordReadsQuantityTypeAndGeometryStatus()
        Dim o As New Opened
        Dim none As New List(Of ColumnView)
        ' dim-7 has broken geometry, and the export leaves its row out.
        Assert.True(New MaterialSeltaDex(o.Row("dim-7"), none, False).HasBrokenGeometry)
        Assert.False(New MaterialSeltaDex(o.Row("dim-11"), none, False).HasBrokenGeometry)

        Dim net = New MaterialSeltaDex(o.Row("dim-5"), none, False)
        Assert.Equal(Constants.QTYTYPE_NET, net.QtyType)
        ' dim-5 reads as net with a quantity of 4, which is the slab row of the export.
        Assert.Equal(4.0, net.Quantity)
        ' No quantity: broken, counted as one.
        Dim auto = New MaterialSeltaDex(o.Row("dim-8"), none, False)
        Assert.Equal(Constants.QTYTYPE_BROKEN, auto.QtyType)
        ' dim-8 becomes the broken steel row with quantity 1 in the export.
        Assert.Equal(1.0, auto.Quantity)

        ' The quantity source picks the thickness column.
        Assert.Equal(200.0, New MaterialSeltaDex(o.Row("dim-1"), none, False).Thickness)
        ' The flag chooses the IFC thickness of 250 over 200.
        Assert.Equal(250.0, New MaterialSeltaDex(o.Row("dim-1"), none, True).Thickness)
    End Sub

    <Fact>
    Public Sub ResultStatusTextIsReadLoosely()
        ' Only the status text varies; the other arguments are fixed.
        Dim status = Function(text As String) New MaterialResult("c", "m", Nothing, text, Nothing, Nothing, "", "").Status
        ' Surrounding spaces and letter case are ignored.
        Assert.Equal(MaterialResultStatus.Success, status(" success "))
        Assert.Equal(MaterialResultStatus.Unidentified, status("Unrecognized"))
        ' ERROR maps to Ignored, and text that matches no status, such as done, maps to Unknown.
        Assert.Equal(MaterialResultStatus.Ignored, status("ERROR"))
        Assert.Equal(MaterialResultStatus.Unknown, status("done"))
    End Sub

    <Fact>
    Public Sub ResultRowsMatchThicknessAndFullName()
        Dim o As New Opened
        ' Lists the references of the model rows that a result claims, under either thickness
        ' source.
        Dim rows = Function(r As MaterialResult, ifc As Boolean) r.GetRows(o.Model, ifc).Select(Function(x) x.Reference).ToArray()
        Dim concrete As New MaterialResult("wall", "CONCRETE", 200.4, "SUCCESS", 1, 1, "", "Concrete C30/37")
        ' Class and material match regardless of case, and 200.4 still finds the 200 mm rows.
        Assert.Equal({"dim-1", "dim-3"}, rows(concrete, False))
        ' With IFC quantities the thickness is compared with the IFC column (250).
        Assert.Empty(rows(concrete, True))
        ' A different full name finds no rows even though class, material and thickness all match.
        Assert.Empty(rows(New MaterialResult("Wall", "Concrete", 200, "", 1, 1, "", "Other"), False))
        ' Without a thickness only rows lacking one match; an empty full name matches an empty one.
        Assert.Equal({"dim-9", "dim-10"}, rows(New MaterialResult("Opening", "Air", Nothing, "", 1, 1, "", ""), False))
        ' The concrete walls have a thickness, so a result without one misses them.
        Assert.Empty(rows(New MaterialResult("Wall", "Concrete", Nothing, "", 1, 1, "", "Concrete C30/37"), False))
        ' The name keeps the result's own case and shows the thickness as 200 mm in the model's
        ' unit.
        Assert.Equal("Class: wall, Material: CONCRETE, Thickness: 200 mm", concrete.Name(o.Model.LengthUnit))
    End Sub

    <Fact>
    Public Sub ValueWrapsCells()
        Dim o As New Opened
        Dim row = o.Model.FindRow("dim-1")
        Dim volume As New Value(row.Cells("Qty_NetVolume_m3"))
        Dim empty As New Value(Nothing)
        Assert.Equal(8.0, volume.GetDoubleValue())
        ' The display string adds the unit to the value 8.
        Assert.Equal("8 m³", volume.GetValueAsUIString())
        ' The class-key cell reads as "-" when converted to a string.
        Assert.Equal("-", New Value(row.Cells("Item_ClassKey")).GetValueAsString())
        ' An empty value gives Double.MinValue, the empty marker that the share tools leave out.
        Assert.Equal(Double.MinValue, empty.GetDoubleValue())
        Assert.True(empty.Equals(New Value(Nothing)))
        Assert.False(empty.Equals(volume))
        ' Equality holds across columns: dim-1's declared-unit cell equals its volume cell.
        Assert.True(volume.Equals(New Value(o.Model.FindRow("dim-1").Cells("Qty_DeclaredUnit"))))
        Assert.True(volume.CompareTo(New Value(o.Model.FindRow("dim-2").Cells("Qty_NetVolume_m3"))) > 0)
        ' An empty value sorts below a real one.
        Assert.True(empty.CompareTo(volume) < 0)
    End Sub

    <Fact>
    Public Sub DoubleComparerSortsDescending()
        Dim pairs = {1.5, 3.0, 2.0}.Select(Function(d) New KeyValuePair(Of Double, RowViewCollection)(d, Nothing)).ToList()
        ' The comparer orders the pairs by key, largest first.
        pairs.Sort(New DoubleComparer)
        Assert.Equal({3.0, 2.0, 1.5}, pairs.Select(Function(p) p.Key))
    End Sub
End Class
