Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Editor.Core.Template
Imports Seltator.simplebim6.Addon.SeltaDex

''' <summary>
''' The template tools, the material table view and reload.
''' </summary>
Public Class TemplateTests

    Private Shared Function Cell(row As Row, index As Integer) As String
        Dim v = row.Cells("UNREADABLE_" & index).Value
        Return If(v Is Nothing, Nothing, v.ToString())
    End Function

    ''' <summary>
    ''' The material rows of an object row.
    ''' </summary>
    Private Shared Function MaterialRows(o As Opened, objectRef As String) As List(Of Row)
        Return o.Model.Tables("UNREADABLE_1180").Rows.Where(Function(r) Cell(r, 7550) = objectRef).ToList()
    End Function

    <Fact>
    Public Sub AddMaterialTableAddsItOnce()
        Dim o As New Opened
        Dim tool As New ToolAddMaterialTable
        tool.Apply(o.View)
        Dim table = o.Model.Tables("SeltaDex-Mapping")
        Assert.True(tool.ModelChanged AndAlso tool.ModelViewChanged)
        Assert.Equal("@DC.TABLE_ID", table.Columns.Single().Key)
        Assert.Same(o.View.InScopeTables(table), o.View.TableClassifications.Single().Value)
        Dim again As New ToolAddMaterialTable
        again.Apply(o.View)
        Assert.False(again.ModelChanged)
        Assert.Single(o.Model.Tables.Where(Function(t) t.Key = "SeltaDex-Mapping"))
    End Sub

    <Fact>
    Public Sub PopulateRebuildsTheMaterialTable()
        Dim o As New Opened(populate:=True)
        Dim table = o.Model.Tables("UNREADABLE_1180")
        ' Included, non-container elements of tables with associations, spatial ones left out.
        Assert.Equal({"wall-1", "wall-1", "wall-2", "slab-1", "slab-2", "beam-1", "beam-2", "covering-1", "covering-2", "plate-1"},
                     table.Rows.Select(Function(r) Cell(r, 7550)))
        Call New ToolPopulateMaterialTable().Apply(o.View)
        Assert.Equal(10, table.Rows.Count)

        ' A unique reference column is copied into a column of its own, with both classifications.
        Dim storey = table.Columns("@IFC.@BUILDING_STOREY")
        Assert.Equal({"UNREADABLE_18744", "UNREADABLE_8668", "UNREADABLE_19310"}, storey.Classifications.Select(Function(c) c.Key))
        Assert.Equal("storey-1", MaterialRows(o, "wall-1")(0).Cells(storey).Value.ToString())
        ' The material classification is on the columns but the name, class and full name.
        Assert.Empty(table.Columns("UNREADABLE_1316").Classifications)
        Assert.Contains(table.Columns("UNREADABLE_2254").Classifications, Function(c) c.Key = "UNREADABLE_19310")
        ' The view was reloaded and sees the new rows.
        Assert.Equal(10, o.View.InScopeTables("UNREADABLE_1180").FilteredInRows.Count)
    End Sub

    <Fact>
    Public Sub PopulateHandlesEachAssociationKind()
        Dim o As New Opened(populate:=True)
        Dim material = Function(objectRef As String) MaterialRows(o, objectRef).Select(Function(r) Cell(r, 1316)).ToArray()
        Assert.Equal({"Steel"}, material("beam-1"))
        Assert.Equal({"Concrete", "Mineral wool"}, material("wall-1"))
        Assert.Equal({"Concrete"}, material("slab-1"))
        ' The type's association stands in for the instance's.
        Assert.Equal({"Brick"}, material("wall-2"))
        Dim list = MaterialRows(o, "slab-2").Single()
        Assert.Equal("Concrete, Steel", Cell(list, 1316))
        Assert.Equal("Composite", Cell(list, 2526))
        ' A component takes its container's class, type and structural flag.
        Dim plate = MaterialRows(o, "plate-1").Single()
        Assert.Equal({"Element assembly", "Steel stair", "True"}, {Cell(plate, 1256), Cell(plate, 2042), Cell(plate, 1890)})
        ' A layer set usage naming the relating type takes the role from the related objects' type.
        Dim beam = o.Model.FindRow("beam-1")
        Dim usage = beam.Table.Columns.Add(o.View.Cube.Identities("forLayerSet@IfcMaterialLayerSetUsage"), Columns.ColumnType.Reference)
        beam.Cells.Add(usage.Key, "RelatingType")
        beam.Cells.Add("@IFC.@RELATEDOBJECTSTYPE", "Girder")
        Call New ToolPopulateMaterialTable().Apply(o.View)
        Assert.Equal("Girder", Cell(MaterialRows(o, "beam-1").Single(), 2094))
    End Sub

    <Fact>
    Public Sub LayerVolumesFollowThickness()
        Dim o As New Opened(populate:=True)
        ' Layer set usage: 200 and 50 mm layers split the 10 m³ wall by thickness.
        Dim wall = MaterialRows(o, "wall-1")
        Assert.Equal({"200", "50"}, wall.Select(Function(r) Cell(r, 2346)))
        Assert.Equal({"8", "2"}, wall.Select(Function(r) Cell(r, 2254)))
        Assert.Equal({"8", "2"}, wall.Select(Function(r) Cell(r, 2392)))
        ' A layer alone: 0.2 m times the 20 m² area.
        Dim slab = MaterialRows(o, "slab-1").Single()
        Assert.Equal({"200", "20", "4", "UNREADABLE_1996"}, {Cell(slab, 2346), Cell(slab, 2302), Cell(slab, 2254), slab.Cells("@IFC.@BROKEN_GEOMETRY").Value.ToString()})
        ' Without a layer, walls are measured by area (converted from mm²) and others by volume.
        Dim brick = MaterialRows(o, "wall-2").Single()
        Assert.Equal({"UNREADABLE_2200", "12", "12"}, {Cell(brick, 2146), Cell(brick, 2302), Cell(brick, 2454)})
    End Sub

    <Fact>
    Public Sub ElementWithoutMaterialGetsTheFallbackRow()
        Dim o As New Opened(populate:=True)
        Dim beam = MaterialRows(o, "beam-2").Single()
        Assert.Equal({"Material needs input", "Layer", "NA", "0.4"}, {Cell(beam, 1316), Cell(beam, 2526), Cell(beam, 2146), Cell(beam, 2254)})
        ' Its computed volume is missing: the broken-geometry marker.
        Assert.Equal("UNREADABLE_20328", beam.Cells("@IFC.@BROKEN_GEOMETRY").Value.ToString())
    End Sub

    <Fact>
    Public Sub CoveringClassComesFromItsLargestSurface()
        Dim o As New Opened(populate:=True)
        Assert.Equal("IfcCoveringType", Cell(MaterialRows(o, "covering-1").Single(), 1256))
        Assert.Equal("UNREADABLE_20800", Cell(MaterialRows(o, "covering-2").Single(), 1256))
    End Sub

    <Fact>
    Public Sub MaterialTableViewShowsTheObjectsActors()
        Dim o As New Opened(populate:=True)
        Dim tableView = o.View.InScopeTables("UNREADABLE_1180")
        Assert.IsType(Of MaterialTableViewSeltaDex)(tableView)
        Assert.Contains(tableView, o.View.FilteredInTables)
        Dim concrete = tableView.InScopeRows.First(Function(r) Cell(r.ModelRow, 7550) = "wall-1")
        Assert.Equal({"actor-wall-1"}, o.View.GetActorKeys(concrete).Select(Function(k) k.Id))
        ' Other tables keep the host's rule: a Dimensions row shows the object it references.
        Assert.Equal({"actor-slab-1"}, o.View.GetActorKeys(o.Row("dim-5")).Select(Function(k) k.Id))
        Assert.Equal("UNREADABLE_7590", TemplateEngine.ImportTemplateKey)
    End Sub

    <Fact>
    Public Sub ReloadEnsuresTheResultsClassification()
        Dim o As New Opened
        Assert.Null(o.View.Cube.Classifications("UNREADABLE_7632"))
        o.View.ReloadModel(False, False, True)
        Assert.NotNull(o.View.Cube.Classifications("UNREADABLE_7632"))
        Assert.Single(o.Model.GroupCategories)
    End Sub

    <Fact>
    Public Sub TemplateIsAppliedFromFile()
        Dim o As New Opened
        o.View.RibbonToolClick("Main", "UNREADABLE_15604")
        Dim applied = TemplateEngine.AppliedTemplates.Last()
        Assert.Same(o.View, applied.Key)
        Assert.Equal("UNREADABLE_15626", applied.Value)
    End Sub
End Class
