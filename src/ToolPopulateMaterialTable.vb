' Builds a material table from the model's building objects and the materials associated with
' them, one row per material, layer or material list found for each included object. Apply drives
' the work: it looks up the material table and its columns, clears the rows and walks every
' filtered-in row. For each row it looks for material associations on the row itself and then on
' its type object, and each association kind is routed to a helper that ends in the common
' AddMaterial. AddMaterial resolves role, class name and structural flag, derives thickness, area
' and volume in millimetres, square metres and cubic metres, and copies unique reference values
' into extra columns. The module-level fields are filled by Apply and read by every helper, so the
' helpers only work while Apply is running.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Application
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.AggregationEngine
Imports Datacubist.simplebim.Developer.Core.DataCube.Collections
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Helpers
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.simplebim.Developer.Core.Libraries.DC
Imports Datacubist.simplebim.Developer.Core.Libraries.IFC4
Imports Datacubist.simplebim.Developer.Core.Units
Imports Datacubist.simplebim.Editor.Core.Common
Imports System.Collections.ObjectModel
Imports System.Drawing

Public Class ToolPopulateMaterialTable

   Implements ITemplateModule2

   Implements IWithModuleConfiguration

   ''' <summary>
   ''' A fixed GUID, so the host sees the same module identity on every load.
   ''' </summary>
   Public ReadOnly Property Guid As System.Guid Implements ITemplateModule2.Guid
      Get
         Return New System.Guid("{7DF1AE8C-DF14-4f99-B84E-77479D75D16F}")
      End Get
   End Property

   Public ReadOnly Property Name As String Implements ITemplateModule2.Name
      Get
         Return "7SeltaDex_PopulateMaterialTable"
      End Get
   End Property

   Public ReadOnly Property Description As String Implements ITemplateModule2.Description
      Get
         Return "Tool_PopulateMaterialTable_Description"
      End Get
   End Property

   Public ReadOnly Property Image As System.Drawing.Bitmap Implements ITemplateModule2.Image
      Get
         Return Nothing
      End Get
   End Property

   Public ReadOnly Property Enabled As Boolean Implements ITemplateModule2.Enabled
      Get
         Return True
      End Get
   End Property

   Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule2.ModelChanged
      Get
         Return True
      End Get
   End Property

   Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
      Get
         Return True
      End Get
   End Property

   Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule2.ReferenceGeometryChanged
      Get
         Return True
      End Get
   End Property

   ''' <summary>
   ''' Apply clears and rebuilds the material table and changes column classifications, and the
   ''' module reports that none of this can be undone.
   ''' </summary>
   Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
      Get
         Return False
      End Get
   End Property

   ''' <summary>
   ''' A new read-only list is built on every read, so callers cannot change the module's own copy.
   ''' </summary>
   Public ReadOnly Property OldNames As ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
      Get

         Dim result As New List(Of String)

         result.Add("DC BIOLCA Add layers to material catalog")
         result.Add("SELTATOR Add layers to material catalog")

         Return result.AsReadOnly

      End Get
   End Property

   ''' <summary>
   ''' The configuration is created lazily on first read and then cached in _configuration, so every
   ''' later read returns the same instance with its single entry.
   ''' </summary>
   Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
      Get

         If _configuration Is Nothing Then

            _configuration = New ModuleConfiguration
            _configuration.Add("UNREADABLE_2932")

         End If

         Return _configuration

      End Get
   End Property

   ''' <summary>
   ''' The material table and its view, resolved at the start of Apply; the view is looked up again
   ''' after the model reloads.
   ''' </summary>
   Private _matTable As DataModel.Table
   Private _matTableView As TableView

   ''' <summary>
   ''' Material table columns, looked up by key in Apply before any row is written. AddMaterial and
   ''' the Datacubist quantity helpers write through these keys.
   ''' </summary>
   Private _matColMaterialName As DataModel.ColumnBase
   Private _matColMaterialDescription As DataModel.ColumnBase
   Private _matColUsedBy As DataModel.ColumnBase
   Private _matColUsedByObjectClass As DataModel.ColumnBase
   Private _matColUsedByType As DataModel.ColumnBase
   Private _matColUsedByRole As DataModel.ColumnBase
   Private _matColThickness As DataModel.ColumnBase
   Private _matColThicknessCalc As DataModel.ColumnBase
   Private _matColNetArea As DataModel.ColumnBase
   Private _matColNetAreaCalc As DataModel.ColumnBase
   Private _matColNetVolume As DataModel.ColumnBase
   Private _matColNetVolumeCalc As DataModel.ColumnBase
   Private _matColComposite As DataModel.ColumnBase
   Private _matColQuantityType As DataModel.ColumnBase
   Private _matColBrokenGeometry As DataModel.ColumnBase
   Private _matColStructural As DataModel.ColumnBase

   Private _matFullName As DataModel.ColumnBase

   ''' <summary>
   ''' Extra reference columns created on demand by AddMaterial, keyed by GetAdditionalColumnKey, so
   ''' each source column name produces only one material-table column per Apply run.
   ''' </summary>
   Private _additionalColumns As Dictionary(Of String, DataModel.ColumnBase)
   Private _addedFromTemplateClassification As ClassificationBase
   Private _additionalClassification As ClassificationBase

   ''' <summary>
   ''' Relationship identities used to tell containers from contained components: IsContainerRow
   ''' reads the first and GetContainerRow the second.
   ''' </summary>
   Private _containsIdentity As IdentityBase
   Private _containedByIdentity As IdentityBase
   Private _buildingElementComponentClassificationKey As String

   ''' <summary>
   ''' Set at the start of Apply and reset to Nothing at its end; the helpers that call
   ''' TryGetFilteredInRow or read Model depend on it being set.
   ''' </summary>
   Private _modelView As ModelView

   Private _includeExcludeEngine As IncludeExcludeEngine

   Private _configuration As ModuleConfiguration

   ''' <summary>
   ''' Apply module to modelview
   ''' </summary>
   Public Sub Apply(ByVal modelView As DataCube.DataModelView.ModelView) Implements ITemplateModule2.Apply

      ' The associations and type-reference columns are found again for each model table with
      ' TryGetColumn, because each table has its own column objects.
      Dim hasAssociationsColumn As DataModel.ColumnBase = Nothing
      Dim typeColumn As DataModel.ColumnBase = Nothing
      Dim eventsWereSuspended As Boolean

      ' Events are suspended only when the caller has not already done so. eventsWereSuspended
      ' records this, so resuming at the end leaves the caller's suspension in place.
      If modelView.Model.IsSuspendedEvents Then
         eventsWereSuspended = True
      Else
         eventsWereSuspended = False
         modelView.Model.SuspendEvents(True)
      End If

      _modelView = modelView
      ' The include/exclude engine is reloaded before the row loop, because IsRowViewIncluded
      ' relies on its current state.
      _includeExcludeEngine = IncludeExcludeEngine.CreateEngine(modelView)
      _includeExcludeEngine.Reload()

      ' Classifications that AddMaterial attaches to every extra column it creates.
      _addedFromTemplateClassification = Libraries.DC.Classifications.GetClassificationIdentity("UNREADABLE_18744", modelView.Model)

      _additionalColumns = New Dictionary(Of String, DataModel.ColumnBase)
      _additionalClassification = _modelView.Cube.Classifications.Add("UNREADABLE_8668", "UNREADABLE_18778", "UNREADABLE_18812", False)

      _matTable = modelView.Model.Tables.Item("UNREADABLE_1180")
      _matTableView = _modelView.InScopeTables(_matTable)

      _matColUsedBy = _matTable.Columns("UNREADABLE_7550")
      _matColMaterialName = _matTable.Columns("UNREADABLE_1316")
      _matColMaterialDescription = _matTable.Columns("UNREADABLE_18894")
      _matColUsedByObjectClass = _matTable.Columns("UNREADABLE_1256")
      _matColUsedByType = _matTable.Columns("UNREADABLE_2042")
      _matColUsedByRole = _matTable.Columns("UNREADABLE_2094")
      _matColComposite = _matTable.Columns("UNREADABLE_2526")
      _matColQuantityType = _matTable.Columns("UNREADABLE_2146")

      _matColBrokenGeometry = _matTable.Columns("@IFC.@BROKEN_GEOMETRY")
      _matColStructural = _matTable.Columns("UNREADABLE_1890")
      _matFullName = _matTable.Columns("UNREADABLE_1430")
      _matColThickness = _matTable.Columns("UNREADABLE_2346")
      _matColNetArea = _matTable.Columns("UNREADABLE_2302")
      _matColNetVolume = _matTable.Columns("UNREADABLE_2254")
      _matColThicknessCalc = _matTable.Columns("UNREADABLE_1370")
      _matColNetAreaCalc = _matTable.Columns("UNREADABLE_2454")
      _matColNetVolumeCalc = _matTable.Columns("UNREADABLE_2392")

      ' Fetched once here rather than per row, because IsContainerRow and GetContainerRow are
      ' called for many rows.
      _containsIdentity = Libraries.DC.Identities.GetIdentity(RuleCommonInstanceIdentities.ContainsItems, _modelView.Model)
      _containedByIdentity = Libraries.DC.Identities.GetIdentity(RuleCommonInstanceIdentities.ContainedInItems, _modelView.Model)
      _buildingElementComponentClassificationKey = Libraries.IFC4.Classifications.GetInheritanceHierarchyKey(IFC4ClassificationNames.IfcBuildingElementComponent)

      ' The table is rebuilt from scratch on each run, so rows from an earlier Apply never
      ' survive.
      _matTable.Rows.Clear()

      For Each modelTableView In modelView.FilteredInTables

         Dim modelTable = modelTableView.ModelTable

         ' Spatial hierarchy tables (project, facilities, buildings, spaces) are not material
         ' users and are skipped, as is any table that has no associations column.
         If IsSpatialHierarchyTable(modelTable) Then Continue For

         If Not modelTable.TryGetColumn("UNREADABLE_19078", hasAssociationsColumn) Then
            Continue For
         End If

         For Each modelRowView In modelTableView.FilteredInRows

            If Not _includeExcludeEngine.IsRowViewIncluded(modelRowView) Then Continue For
            ' A row that contains other rows is skipped, so that materials are reported on its
            ' components and not counted twice.
            If IsContainerRow(modelRowView) Then Continue For

            Dim handledAssociations As Boolean = False

            Dim modelRow = modelRowView.ModelRow

            Dim typeRow As DataModel.Row = Nothing

            ' The type lookup keeps the first referenced row whose table is classified as
            ' IfcTypeObject. A resolved row of any other class is reset to Nothing, so after the
            ' loop typeRow is either such a type row or Nothing.
            If modelTable.TryGetColumn("UNREADABLE_19164", typeColumn) Then

               Dim typeMatRefCell = modelRow.Cells(typeColumn.Key)

               If typeMatRefCell.HasNonEmptyValue Then

                  For Each tRef As ReferenceValue In DirectCast(typeMatRefCell.Value, ReferenceValueList)

                     If Not _modelView.Model.Helper.TryGetTableRow(tRef, typeRow) Then Continue For

                     If typeRow.Table.Classifications.Contains(Libraries.IFC4.Classifications.GetInheritanceHierarchyKey(IFC4ClassificationNames.IfcTypeObject)) Then

                        Exit For

                     Else

                        typeRow = Nothing

                     End If

                  Next

               End If

            End If

            ' Associations on the instance take priority, and the type object's associations are
            ' tried only if the instance has none that HandleAssociations recognises. In both
            ' calls the instance row is passed, so material rows always point at the instance.
            If HandleAssociations(hasAssociationsColumn, Nothing, modelRow) Then

               handledAssociations = True

            ElseIf typeRow IsNot Nothing AndAlso HandleAssociations(hasAssociationsColumn, typeRow, modelRow) Then

               handledAssociations = True

            End If

            ' Objects with no recognised association still get one row, with a placeholder
            ' material name and no thickness, so the object stays visible in the table.
            If Not handledAssociations Then AddMaterial("Material needs input", Nothing, -1, False, typeRow, modelRow)

         Next

      Next

      Dim brokenGeometryColumn As DataModel.ColumnBase = Nothing

      ' AddMaterial writes a broken-geometry marker only when a Datacubist quantity column exists.
      ' This pass fills the remaining rows, so every material row ends up with a value in that
      ' column.
      If _matTable.TryGetColumn("@IFC.@BROKEN_GEOMETRY", brokenGeometryColumn) Then

         For Each matRow As DataModel.Row In _matTable.Rows

            If Not matRow.Cells(brokenGeometryColumn.Key).HasNonEmptyValue Then

               matRow.Cells.Add(brokenGeometryColumn.Key, "Row without value for [@IFC.@BROKEN_GEOMETRY]")

            End If

         Next

      End If

      ' Events must be resumed before the model reload, so the row and column changes made above
      ' are processed by it.
      If Not eventsWereSuspended Then
         _modelView.Model.ResumeEvents()
      End If

      ' The newly written material rows are marked as included, and the model is then reloaded.
      ' The table view is fetched again by key afterwards, because the view object held before the
      ' reload may no longer reflect the model.
      IncludeExcludeEngine.ClassifyRowViewsAsIncluded(_matTableView.InScopeRows)
      _modelView.ReloadModel(False, False, True)
      _matTableView = _modelView.InScopeTables.Item(_matTableView.Key)

      ' The extra columns were created in the model; including their column views after the reload
      ' makes them visible together with the standard columns.
      For Each additionalColumnPair In _additionalColumns

         Dim additionalColumnView As ColumnView = _matTableView.InScopeColumns(additionalColumnPair.Value.Key)
         IncludeExcludeEngine.IncludeColumnView(additionalColumnView)

      Next

      Dim materialClassification As ClassificationBase = Libraries.DC.Classifications.GetClassificationIdentity("UNREADABLE_19310", _modelView.Model)

      ' Every in-scope material column gets the material classification except the material name
      ' column, the used-by class column, the full name column and any column that carries the
      ' excluded identity.
      For Each columnView In _matTableView.InScopeColumns

         If columnView.Key = _matColMaterialName.Key Then Continue For

         If columnView.Key = _matColUsedByObjectClass.Key OrElse columnView.Identities.Contains("UNREADABLE_19342") OrElse columnView.Key = _matFullName.Key Then Continue For

         columnView.ModelColumn.Classifications.Add(materialClassification)

      Next

      ' Clearing these fields ends the run. Helpers that read _modelView must not be called after
      ' this point.
      _includeExcludeEngine = Nothing
      _modelView = Nothing

   End Sub

   ''' <summary>
   ''' Reads the associations cell from typeRow when given, otherwise from instanceRow, and returns
   ''' True once the first association of a handled kind has been turned into material rows. Profile
   ''' and constituent set associations match a Case with no body, so the loop moves on to the next
   ''' reference. If only those kinds are found, the result is False and Apply falls back to the
   ''' type row or the placeholder.
   ''' </summary>
   Private Function HandleAssociations(ByVal hasAssociationsColumn As ColumnBase, ByVal typeRow As Row, ByVal instanceRow As Row) As Boolean

      Dim matRow As DataModel.Row = Nothing
      Dim handledAssociations As Boolean = False
      Dim refCell As DataModel.Cell

      If typeRow Is Nothing Then

         refCell = instanceRow.Cells(hasAssociationsColumn.Key)

      Else

         refCell = typeRow.Cells(hasAssociationsColumn.Key)

      End If

      If refCell.HasNonEmptyValue Then

         For Each matRef As ReferenceValue In DirectCast(refCell.Value, ReferenceValueList)

            If Not _modelView.Model.Helper.TryGetTableRow(matRef, matRow) Then Continue For

            ' Dispatch is on the source class of the referenced table. Each handled kind stops the
            ' loop with Exit For, so an object with several associations gets rows only from the
            ' first one handled.
            Select Case matRow.Table.SourceIdentity.SourceKey
               Case IFC4ClassificationNames.IfcMaterial
                  ' A single material has no thickness. The -1 total sends AddMaterial down its
                  ' quantity-by-class branch.
                  AddMaterial(matRow, Nothing, -1, typeRow, instanceRow)
                  handledAssociations = True
                  Exit For
               Case IFC4ClassificationNames.IfcMaterialList
                  AddMaterialList(matRow, typeRow, instanceRow)
                  handledAssociations = True
                  Exit For
               Case IFC4ClassificationNames.IfcMaterialLayer
                  ' A layer that is referenced directly has no layer set, so the total is -1.
                  ' AddMaterial then treats the layer's thickness as absolute and derives volume
                  ' from area.
                  AddMaterialLayer(matRow, typeRow, instanceRow, -1)
                  handledAssociations = True
                  Exit For
               Case IFC4ClassificationNames.IfcMaterialLayerSet
                  AddMaterialLayerSet(matRow, typeRow, instanceRow)
                  handledAssociations = True
                  Exit For
               Case IFC4ClassificationNames.IfcMaterialLayerSetUsage
                  AddMaterialLayerSetUsage(matRow, typeRow, instanceRow)
                  handledAssociations = True
                  Exit For
               Case IFC4ClassificationNames.IfcMaterialProfile
               Case IFC4ClassificationNames.IfcMaterialProfileSet
               Case IFC4ClassificationNames.IfcMaterialProfileSetUsage
               Case IFC4ClassificationNames.IfcMaterialConstituentSet
            End Select

         Next

      Else

         Return False

      End If

      Return handledAssociations

   End Function

   ''' <summary>
   ''' Returns the row's name property, or an empty string when the row has none.
   ''' </summary>
   Private Function GetMaterialName(ByVal matRow As DataModel.Row) As String

      Dim matName As String = String.Empty

      If matRow.Helper.TryGetString(IFC4PropertyNames.NamePset, matName) Then
         Return matName
      End If

      Return String.Empty

   End Function

   ''' <summary>
   ''' Overload for a single material row: the row's name is resolved and the non-composite path is
   ''' used.
   ''' </summary>
   Private Sub AddMaterial(ByVal ifcMaterialRow As DataModel.Row, ByVal layerThicknessInMM As DataModel.CellValues.MeasureValue, ByVal totalLayerThicknessInMM As Double, ByVal typeRow As DataModel.Row, ByVal instanceRow As DataModel.Row)

      AddMaterial(GetMaterialName(ifcMaterialRow), layerThicknessInMM, totalLayerThicknessInMM, False, typeRow, instanceRow)

   End Sub

   ''' <summary>
   ''' Core writer: adds one material-table row for instanceRow. The quantities depend on the
   ''' arguments. With a thickness and a positive total, the layer's share of the object volume is
   ''' used. With a thickness and no positive total, thickness times area is used. With no
   ''' thickness, the area or the volume of the object is used, depending on its class. Both the
   ''' quantities read from IFC and the Datacubist calculated quantities are written, each to its
   ''' own column.
   ''' </summary>
   Private Sub AddMaterial(ByVal material As String, ByVal layerThicknessInMM As DataModel.CellValues.MeasureValue, ByVal totalLayerThicknessInMM As Double, ByVal materialList As Boolean, ByVal typeRow As DataModel.Row, ByVal instanceRow As DataModel.Row)

      Dim matRow As DataModel.Row
      Dim area As CellValues.MeasureValue = Nothing
      Dim classRefRow As RowView = Nothing
      Dim classRow As DataModel.Row

      Dim role As String

      ' For a building element component, the class, type, role and structural flag are taken from
      ' the element that contains it; the used-by reference still points at the component itself.
      If instanceRow.Table.Classifications.Contains(_buildingElementComponentClassificationKey) Then
         classRow = GetContainerRow(instanceRow)
      Else
         classRow = instanceRow
      End If

      matRow = _matTable.Rows.Add()

      matRow.Cells.Add(_matColUsedBy.Key, instanceRow.Reference)

      role = GetObjectRole(typeRow, classRow)

      ' The material name is trimmed, so names that differ only in outer spaces produce the same
      ' value.
      matRow.Cells.Add(_matColMaterialName.Key, material.Trim)
      matRow.Cells.Add(_matColUsedByType.Key, GetObjectType(classRow))
      matRow.Cells.Add(_matColUsedByRole.Key, role)

      matRow.Cells.Add(_matColUsedByObjectClass.Key, GetResolvedClassName(classRow, role))

      ' A material list with more than one entry is marked composite. All other calls, including
      ' every layer, are marked as layer.
      If materialList Then

         matRow.Cells.Add(_matColComposite.Key, "Composite")

      Else

         matRow.Cells.Add(_matColComposite.Key, "Layer")

      End If

      If layerThicknessInMM IsNot Nothing Then

         matRow.Cells.Add(_matColQuantityType.Key, "NA")

         matRow.Cells.Add(_matColThickness.Key, layerThicknessInMM)
         matRow.Cells.Add(_matColThicknessCalc.Key, layerThicknessInMM)

         ' Layer share of volume, for example: a 50 mm layer in a 200 mm set on an object of 2 m3
         ' gives 50 / 200 * 2 = 0.5 m3. Here the variable named area holds a volume.
         If totalLayerThicknessInMM > 0 Then

            If TryGetIfcVolumeInM3(instanceRow, area) Then

               matRow.Cells.Add(_matColNetVolume.Key, New DataModel.CellValues.MeasureValue(layerThicknessInMM.Value / totalLayerThicknessInMM * area.Value))

            End If

            If TryGetDatacubistVolumeInM3(instanceRow, matRow, area) Then

               matRow.Cells.Add(_matColNetVolumeCalc.Key, New DataModel.CellValues.MeasureValue(layerThicknessInMM.Value / totalLayerThicknessInMM * area.Value))

            End If

         Else

            ' Without a set total, the thickness is converted from mm to m and multiplied by the
            ' area, for example: 50 mm on 10 m2 gives 0.05 * 10 = 0.5 m3.
            If TryGetIfcAreaInM2(instanceRow, area) Then

               matRow.Cells.Add(_matColNetArea.Key, area)
               matRow.Cells.Add(_matColNetVolume.Key, New DataModel.CellValues.MeasureValue((layerThicknessInMM.Value / 1000) * area.Value))

            End If

            If TryGetDatacubistAreaInM2(instanceRow, matRow, area) Then

               matRow.Cells.Add(_matColNetAreaCalc.Key, area)
               matRow.Cells.Add(_matColNetVolumeCalc.Key, New DataModel.CellValues.MeasureValue((layerThicknessInMM.Value / 1000) * area.Value))

            End If

         End If

      Else

         ' Without a thickness, coverings and walls are quantified by area and every other class
         ' by volume. The quantity type cell records which of the two was used.
         If IsAreaRow(instanceRow) Then

            matRow.Cells.Add(_matColQuantityType.Key, "UNREADABLE_2200")

            If TryGetIfcAreaInM2(instanceRow, area) Then

               matRow.Cells.Add(_matColNetArea.Key, area)

            End If

            If TryGetDatacubistAreaInM2(instanceRow, matRow, area) Then

               matRow.Cells.Add(_matColNetAreaCalc.Key, area)

            End If

         Else

            matRow.Cells.Add(_matColQuantityType.Key, "NA")

            If TryGetIfcVolumeInM3(instanceRow, area) Then

               matRow.Cells.Add(_matColNetVolume.Key, area)

            End If

            If TryGetDatacubistVolumeInM3(instanceRow, matRow, area) Then

               matRow.Cells.Add(_matColNetVolumeCalc.Key, area)

            End If

         End If

      End If

      ' This runs for every material row whatever branch was taken above, so the calculated area
      ' column is attempted, and the broken-geometry marker set, even for volume-based rows.
      If TryGetDatacubistAreaInM2(instanceRow, matRow, area) Then

         matRow.Cells.Add(_matColNetAreaCalc.Key, area)

      End If

      Dim structuralColumn As DataModel.ColumnBase = Nothing

      ' The structural flag is False when the class row's table has no such column or the row has
      ' no boolean value, and the stored boolean otherwise.
      If Not classRow.Table.TryGetColumn("UNREADABLE_19910", structuralColumn) Then

         matRow.Cells.Add(_matColStructural.Key, False)

      Else

         Dim value As CellValues.BooleanValue = Nothing

         If Not classRow.Helper.TryGetBooleanValue(structuralColumn, value) Then

            matRow.Cells.Add(_matColStructural.Key, False)

         Else

            matRow.Cells.Add(_matColStructural.Key, value.Value)

         End If

      End If

      ' Every filtered-in reference column with Unique aggregation on the object's table is copied
      ' into an extra material column, but only when the object has a value there. The extra
      ' column is created on first use and reused for later rows through _additionalColumns.
      If _modelView.TryGetFilteredInRow(instanceRow.Reference, classRefRow) Then

         For Each columnView In classRefRow.Table.FilteredInColumns

            If columnView.ColumnType <> ColumnType.Reference OrElse columnView.AggregationType <> AggregationType.Unique Then Continue For

            Dim cell = instanceRow.Cells(columnView.ModelColumn)
            If Not cell.HasNonEmptyValue Then Continue For

            Dim colKey As String = GetAdditionalColumnKey(columnView)
            Dim additionalColumn As DataModel.ColumnBase

            If Not _additionalColumns.TryGetValue(colKey, additionalColumn) Then

               ' A new identity is registered under the derived key with the source column's
               ' display name. The reference column is built on that identity and tagged with both
               ' module classifications.
               Dim additionalIdentity = _modelView.Cube.Identities.Add(colKey, columnView.Name)
               additionalColumn = _matTable.Columns.Add(additionalIdentity, DataModel.Columns.ColumnType.Reference)

               additionalColumn.Classifications.Add(_addedFromTemplateClassification)
               additionalColumn.Classifications.Add(_additionalClassification)

               _additionalColumns.Add(colKey, additionalColumn)

            End If

            matRow.Cells.Add(additionalColumn.Key, cell.Value)

         Next

      End If

   End Sub

   ''' <summary>
   ''' Joins the names of all materials in the list with ", " and writes a single row. For example,
   ''' two referenced materials named A and B give "A, B", marked composite. An empty list cell
   ''' gives an empty name, and a list with a single reference is not marked composite.
   ''' </summary>
   Private Sub AddMaterialList(ByVal ifcMaterialListRow As DataModel.Row, ByVal parentRow As DataModel.Row, ByVal originalRow As DataModel.Row)

      Dim refCell As DataModel.Cell

      Dim refValues As DataModel.CellValues.ReferenceValueList

      Dim materialNames As String = String.Empty
      Dim isMaterialList As Boolean = False

      Dim matNameColumn As ColumnBase

      matNameColumn = ifcMaterialListRow.Table.Columns.Item("UNREADABLE_19950")

      refCell = ifcMaterialListRow.Cells(matNameColumn.Key)

      If refCell.HasNonEmptyValue Then
         refValues = DirectCast(refCell.Value, DataModel.CellValues.ReferenceValueList)

         For Each materialRow As DataModel.Row In refValues.Rows(_modelView.Model)

            If Not String.IsNullOrEmpty(materialNames) Then
               materialNames = materialNames & ", "
            End If
            materialNames = materialNames & GetMaterialName(materialRow)

         Next

         ' The composite flag counts references, not resolved names, so a reference that does not
         ' resolve to a row still counts toward it.
         If refValues.Count > 1 Then

            isMaterialList = True

         End If

      Else

         materialNames = String.Empty

      End If

      AddMaterial(materialNames, Nothing, -1, isMaterialList, parentRow, originalRow)

   End Sub

   ''' <summary>
   ''' Writes one row for a layer: the name comes from the referenced material, or is empty when
   ''' there is none. Layers without a positive thickness produce no row at all, which also differs
   ''' from the placeholder path in Apply.
   ''' </summary>
   Private Sub AddMaterialLayer(ByVal ifcMaterialLayerRow As DataModel.Row, ByVal parentRow As DataModel.Row, ByVal originalRow As DataModel.Row, ByVal totalThickness As Double)

      Dim materialName As String
      Dim thickness As Double
      Dim materialReference As CellValues.ReferenceValue = Nothing
      Dim refMaterialRow As DataModel.Row = Nothing

      materialName = String.Empty
      refMaterialRow = Nothing

      Dim materialColumn As ColumnBase = ifcMaterialLayerRow.Table.Columns.Item(IFC4PropertyNames.MaterialAMT)
      Dim refCell = ifcMaterialLayerRow.Cells(materialColumn.Key)
      If refCell.HasNonEmptyValue Then

         materialReference = DirectCast(refCell.Value, DataModel.CellValues.ReferenceValue)

      End If

      If materialReference IsNot Nothing AndAlso materialReference.TryGetRow(_modelView.Model, refMaterialRow) Then

         materialName = GetMaterialName(refMaterialRow)

      End If

      If TryGetMaterialLayerThicknessInMM(ifcMaterialLayerRow, thickness) Then
         AddMaterial(materialName, New DataModel.CellValues.MeasureValue(thickness), totalThickness, False, parentRow, originalRow)
      End If

   End Sub

   ''' <summary>
   ''' Reads the layer thickness and converts it to millimetres. A plain double column is taken to
   ''' be in the model's length unit, while a measure column carries its own unit. For example, 0.2
   ''' in a metre-based model gives 200 mm. Missing, zero or negative values and any other column
   ''' type return False.
   ''' </summary>
   Private Function TryGetMaterialLayerThicknessInMM(ByVal ifcMaterialLayerRow As DataModel.Row, ByRef thicknessInMM As Double) As Boolean

      Dim value As DataModel.CellValues.MeasureValue = Nothing
      Dim column As ColumnBase
      Dim measuredValue As DataModel.CellValues.DoubleValue = Nothing

      column = ifcMaterialLayerRow.Table.Columns("@IFC.BR22")

      Select Case column.ColumnType

         Case ColumnType.Double

            ifcMaterialLayerRow.Helper.TryGetDoubleValue(column, measuredValue)

            If measuredValue Is Nothing OrElse Not (measuredValue.Value > 0) Then Return False

            thicknessInMM = UnitUtility.ConvertMeasureValue(measuredValue.Value, column.Model.LengthUnit, New LengthUnit(DimensionalUnitName.milimeter))
            Return True

         Case ColumnType.Measure

            ifcMaterialLayerRow.Helper.TryGetMeasureValue(column, value)

            If value IsNot Nothing AndAlso value.Value > 0 Then

               thicknessInMM = UnitUtility.ConvertMeasureValue(value.Value, DirectCast(column, MeasureValueColumnBase).Unit, New LengthUnit(DimensionalUnitName.milimeter))
               Return True

            End If

            Return False

         Case Else

            Return False

      End Select

   End Function

   ''' <summary>
   ''' Two passes over the same layer references: the first sums the positive thicknesses, and the
   ''' second writes the layers with that total, so each layer can take its share of the object
   ''' volume. For example, layers of 100, 50 and 50 mm give a total of 200. If no layer has a
   ''' thickness, the total stays 0 and AddMaterialLayer writes nothing.
   ''' </summary>
   Private Sub AddMaterialLayerSet(ByVal ifcMaterialLayerSetRow As DataModel.Row, ByVal parentRow As DataModel.Row, ByVal originalRow As DataModel.Row)

      Dim layersRefValueList As DataModel.CellValues.ReferenceValueList
      Dim totalThickness As Double
      Dim thickness As Double

      Dim materialLayersColumn As ColumnBase

      materialLayersColumn = ifcMaterialLayerSetRow.Table.Columns.Item(IFC4PropertyNames.MaterialLayersPset)

      Dim refCell = ifcMaterialLayerSetRow.Cells(materialLayersColumn.Key)

      If refCell.HasNonEmptyValue Then

         layersRefValueList = DirectCast(refCell.Value, DataModel.CellValues.ReferenceValueList)
         totalThickness = 0.0

      Else

         Exit Sub

      End If

      For Each ifcLayerRow As DataModel.Row In layersRefValueList.Rows(_modelView.Model)

         If Not TryGetMaterialLayerThicknessInMM(ifcLayerRow, thickness) Then Continue For

         totalThickness += thickness

      Next

      For Each ifcLayerRow As DataModel.Row In layersRefValueList.Rows(_modelView.Model)

         AddMaterialLayer(ifcLayerRow, parentRow, originalRow, totalThickness)

      Next

   End Sub

   ''' <summary>
   ''' A layer set usage contributes no quantities of its own; it resolves its layer set and
   ''' delegates, and returns without rows when the reference is empty or does not resolve.
   ''' </summary>
   Private Sub AddMaterialLayerSetUsage(ByVal ifcMaterialLayerSetUsageRow As DataModel.Row, ByVal parentRow As DataModel.Row, ByVal originalRow As DataModel.Row)

      Dim materialReference As DataModel.CellValues.ReferenceValue = Nothing
      Dim refMaterialRow As DataModel.Row = Nothing

      Dim materialColumn = ifcMaterialLayerSetUsageRow.Table.Columns.Item(IFC4PropertyNames.ForLayerSetPset)
      Dim refCell = ifcMaterialLayerSetUsageRow.Cells(materialColumn.Key)

      If refCell.HasNonEmptyValue Then
         materialReference = DirectCast(refCell.Value, DataModel.CellValues.ReferenceValue)
      Else
         Exit Sub
      End If

      If materialReference.TryGetRow(_modelView.Model, refMaterialRow) Then

         AddMaterialLayerSet(refMaterialRow, parentRow, originalRow)

      End If

   End Sub

   ''' <summary>
   ''' Returns the first filtered-in column of the row's table that carries a Datacubist identity,
   ''' without checking its type or unit. It returns False when the row is not filtered in or no
   ''' such column exists.
   ''' </summary>
   Private Function TryGetDatacubistThicknessColumn(ByVal row As DataModel.Row, ByRef column As DataModel.ColumnBase) As Boolean

      Dim classificationRefRow As RowView = Nothing

      If Not _modelView.TryGetFilteredInRow(row.Reference, classificationRefRow) Then Return False

      For Each columnView In classificationRefRow.Table.FilteredInColumns

         If Not Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then Continue For

         column = columnView.ModelColumn

         Return True

      Next

      Return False

   End Function

   ''' <summary>
   ''' Selects the first filtered-in measure column with area units that has no Datacubist identity,
   ''' which separates quantities read from IFC from calculated ones.
   ''' </summary>
   Private Function TryGetIfcAreaColumn(ByVal row As DataModel.Row, ByRef column As DataModel.Columns.MeasureValueColumn) As Boolean

      Dim tableView As TableView = Nothing

      If Not _modelView.FilteredInTables.TryGetTable(row.Table, tableView) Then Return False

      For Each columnView In tableView.FilteredInColumns

         If columnView.ColumnType <> ColumnType.Measure Then Continue For
         If DirectCast(columnView.ModelColumn, DataModel.Columns.MeasureValueColumn).UnitType <> UnitType.Area Then Continue For
         If Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then Continue For

         column = DirectCast(columnView.ModelColumn, DataModel.Columns.MeasureValueColumn)

         Return True

      Next

      Return False

   End Function

   ''' <summary>
   ''' Only the first matching area column is read. If that cell is empty the result is False, even
   ''' if a later area column holds a value. The value is returned as a new measure converted to
   ''' square metres.
   ''' </summary>
   Private Function TryGetIfcAreaInM2(ByVal row As DataModel.Row, ByRef value As DataModel.CellValues.MeasureValue) As Boolean

      Dim column As DataModel.Columns.MeasureValueColumn = Nothing

      If Not TryGetIfcAreaColumn(row, column) Then Return False

      Dim cell As DataModel.Cell = row.Cells(column.Key)

      If Not cell.HasNonEmptyValue Then Return False

      value = DirectCast(cell.Value, DataModel.CellValues.MeasureValue)

      Dim convertedValue As Double = UnitUtility.ConvertMeasureValue(value.Value, column.Unit, New AreaUnit(DimensionalUnitName.squareMeter))

      value = New DataModel.CellValues.MeasureValue(convertedValue)

      Return True

   End Function

   ''' <summary>
   ''' Same selection as the area case, but for volume, and it works on the filtered-in row view
   ''' rather than the table view. The first non-Datacubist volume column decides the result, and an
   ''' empty cell returns False without trying others.
   ''' </summary>
   Private Function TryGetIfcVolumeInM3(ByVal row As DataModel.Row, ByRef value As DataModel.CellValues.MeasureValue) As Boolean

      Dim classificationRefRow As RowView = Nothing

      If Not _modelView.TryGetFilteredInRow(row.Reference, classificationRefRow) Then Return False

      For Each columnView In classificationRefRow.Table.FilteredInColumns

         If columnView.ColumnType <> ColumnType.Measure Then Continue For
         If DirectCast(columnView.ModelColumn, DataModel.Columns.MeasureValueColumn).UnitType <> UnitType.Volume Then Continue For
         If Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then Continue For

         Dim cell As DataModel.Cell = row.Cells.Item(columnView.Key)

         If Not cell.HasNonEmptyValue Then Return False

         value = DirectCast(cell.Value, DataModel.CellValues.MeasureValue)

         Dim convertedValue As Double = UnitUtility.ConvertMeasureValue(value.Value, DirectCast(columnView.ModelColumn, MeasureValueColumnBase).Unit, New VolumeUnit(DimensionalUnitName.cubicMeter))

         value = New DataModel.CellValues.MeasureValue(convertedValue)

         Return True

      Next

      Return False

   End Function

   ''' <summary>
   ''' Reads the first Datacubist area column and also records on the material row whether that
   ''' quantity is present: one marker when the cell is empty and another when it has a value. When
   ''' the row is not filtered in, or no such column exists, no marker is written, and Apply's final
   ''' pass fills it.
   ''' </summary>
   Private Function TryGetDatacubistAreaInM2(ByVal instanceRow As DataModel.Row, ByVal materialRow As DataModel.Row, ByRef value As DataModel.CellValues.MeasureValue) As Boolean

      Dim classificationRefRow As RowView = Nothing

      If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, classificationRefRow) Then Return False

      For Each columnView In classificationRefRow.Table.FilteredInColumns

         If columnView.ColumnType <> ColumnType.Measure Then Continue For
         If DirectCast(columnView.ModelColumn, DataModel.Columns.MeasureValueColumn).UnitType <> UnitType.Area Then Continue For
         If Not Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then Continue For

         Dim cell = instanceRow.Cells(columnView.Key)

         If Not cell.HasNonEmptyValue Then

            materialRow.Cells.Add(_matColBrokenGeometry.Key, "UNREADABLE_20328")
            Return False

         End If

         materialRow.Cells.Add(_matColBrokenGeometry.Key, "UNREADABLE_1996")

         value = DirectCast(cell.Value, DataModel.CellValues.MeasureValue)

         Dim convertedValue As Double = UnitUtility.ConvertMeasureValue(value.Value, DirectCast(columnView.ModelColumn, MeasureValueColumnBase).Unit, New AreaUnit(DimensionalUnitName.squareMeter))

         value = New DataModel.CellValues.MeasureValue(convertedValue)

         Return True

      Next

      Return False

   End Function

   ''' <summary>
   ''' Volume counterpart of TryGetDatacubistAreaInM2, with the same marker behaviour and a result
   ''' converted to cubic metres.
   ''' </summary>
   Private Function TryGetDatacubistVolumeInM3(ByVal instanceRow As DataModel.Row, ByVal materialRow As DataModel.Row, ByRef value As DataModel.CellValues.MeasureValue) As Boolean

      Dim classificationRefRow As RowView = Nothing

      If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, classificationRefRow) Then Return False

      For Each columnView In classificationRefRow.Table.FilteredInColumns

         If columnView.ColumnType <> ColumnType.Measure Then Continue For
         If DirectCast(columnView.ModelColumn, DataModel.Columns.MeasureValueColumn).UnitType <> UnitType.Volume Then Continue For
         If Not Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then Continue For

         Dim cell = instanceRow.Cells(columnView.Key)

         If Not cell.HasNonEmptyValue Then

            materialRow.Cells.Add(_matColBrokenGeometry.Key, "UNREADABLE_20328")
            Return False

         End If

         materialRow.Cells.Add(_matColBrokenGeometry.Key, "UNREADABLE_1996")

         value = DirectCast(cell.Value, DataModel.CellValues.MeasureValue)

         Dim convertedValue As Double = UnitUtility.ConvertMeasureValue(value.Value, DirectCast(columnView.ModelColumn, MeasureValueColumnBase).Unit, New VolumeUnit(DimensionalUnitName.cubicMeter))

         value = New DataModel.CellValues.MeasureValue(convertedValue)

         Return True

      Next

      Return False

   End Function

   Private Function GetAdditionalColumnKey(ByVal originalColView As ColumnView) As String

      Return String.Format("@IFC.@{0}", originalColView.Name.ToUpper.Replace(" ", "_"))

   End Function

   ''' <summary>
   ''' Chooses the text for the used-by class column. One special table identity is decided by a
   ''' boolean flag, and any non-covering table gives its in-scope table name. Coverings use a fixed
   ''' label mapped from their role, and otherwise the horizontal-geometry test chooses between two
   ''' labels.
   ''' </summary>
   Private Function GetResolvedClassName(ByVal row As DataModel.Row, ByVal role As String) As String

      Dim resolvedRoleName As String = String.Empty

      If row.Table.Identities.Contains("UNREADABLE_20394") Then

         Dim booleanValue As CellValues.BooleanValue = row.Helper.GetBooleanValue("UNREADABLE_20422")

         If booleanValue Is Nothing OrElse Not booleanValue.Value Then Return "UNREADABLE_20508"

         Return "UNREADABLE_20538"

      End If

      If Not row.Table.Identities.Contains(IFC4ClassificationNames.IfcCovering) Then

         Return _modelView.InScopeTables.Item(row.Table).Name

      End If

      If Not String.IsNullOrEmpty(role) Then

         Select Case role

            Case "UNREADABLE_20604"

               resolvedRoleName = "UNREADABLE_20622"

            Case "UNREADABLE_20652"

               resolvedRoleName = "UNREADABLE_20672"

            Case "UNREADABLE_20704"

               resolvedRoleName = "UNREADABLE_20722"

         End Select

      End If

      If Not String.IsNullOrEmpty(resolvedRoleName) Then Return resolvedRoleName

      If IsCoveringHorizontal(row) Then

         resolvedRoleName = IFC4ClassificationNames.IfcCoveringType

      Else

         resolvedRoleName = "UNREADABLE_20800"

      End If

      Return resolvedRoleName

   End Function

   ''' <summary>
   ''' Treats a covering as horizontal when every vertex of every triangle on the largest surface of
   ''' its first actor has exactly the Z of the first vertex. For example, Z values of 3.0, 3.0 and
   ''' 3.0 pass, but 3.0001 fails. Rows without resolvable actors return False.
   ''' </summary>
   Private Function IsCoveringHorizontal(ByVal row As DataModel.Row) As Boolean

      Dim actors As ChainedList(Of Actor3D) = Nothing

      If Not TryGetActors(row, actors) Then Return False

      For Each actor In actors

         Dim surface As Surface = actor.Helper.GetLargestSurface(String.Empty)

         Dim isStart As Boolean = True
         Dim firstZ As Double = 0

         For Each t In surface.Triangles

            If isStart Then

               isStart = False
               Dim firstVertex As Vertex3DWithNormal = t.Vertex1
               firstZ = firstVertex.Z

            Else

               If Not CompareZ(firstZ, t.Vertex1) Then Return False

            End If

            If Not CompareZ(firstZ, t.Vertex2) Then Return False

            If Not CompareZ(firstZ, t.Vertex3) Then Return False

         Next

         ' actors is never empty here, so the function returns after the first actor and later
         ' actors are never examined.
         If actors.Count > 0 Then Return True

      Next

      Return False

   End Function

   ''' <summary>
   ''' Exact floating point equality, with no tolerance.
   ''' </summary>
   Private Function CompareZ(ByVal Z As Double, ByVal vertex As Vertex3DWithNormal) As Boolean
      If Z = vertex.Z Then
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' Collects the actors of the row's reference geometry that the model can resolve, and returns
   ''' False when the row has no geometry or none of its keys resolve.
   ''' </summary>
   Private Function TryGetActors(ByVal row As DataModel.Row, ByRef actors As ChainedList(Of Actor3D)) As Boolean

      Dim actorKeys As IEnumerable(Of ActorKey) = Nothing

      Dim resultlist As New ChainedList(Of Actor3D)

      If row.HasReferenceGeometry Then

         actorKeys = row.ReferenceGeometry.ActorKeys

         For Each actorKey As ActorKey In actorKeys

            Dim actor As Actor3D = Nothing

            If _modelView.Model.ReferenceGeometry.Actors.TryGetActor(actorKey, actor) Then

               resultlist.Add(actor)

            End If

         Next

      End If

      If resultlist.Count > 0 Then

         actors = resultlist

         Return True

      End If

      Return False

   End Function

   ''' <summary>
   ''' Tables identified as project, facilities, buildings or spaces count as the spatial hierarchy
   ''' and are excluded from the material scan.
   ''' </summary>
   Private Function IsSpatialHierarchyTable(ByVal item As DataModel.Table) As Boolean

      If item.Identities.Contains(IFC4ClassificationNames.IfcProject) Then Return True
      If item.Identities.Contains(IFC4ClassificationNames.SharedFacilities) Then Return True
      If item.Identities.Contains(IFC4ClassificationNames.shared_buildings) Then Return True
      If item.Identities.Contains(IFC4ClassificationNames.SharedSpaces) Then Return True

      Return False

   End Function

   ''' <summary>
   ''' Coverings and walls, including the standard-case wall class, are quantified by area when no
   ''' layer thickness is known.
   ''' </summary>
   Private Function IsAreaRow(ByVal item As DataModel.Row) As Boolean
      If item.Table.Identities.Contains(IFC4ClassificationNames.IfcCovering) Then Return True
      If item.Table.Identities.Contains(IFC4ClassificationNames.IfcWall) Then Return True
      If item.Table.Identities.Contains(IFC4ClassificationNames.IfcWallStandardCase) Then Return True
      Return False
   End Function

   ''' <summary>
   ''' A row counts as a container when it has at least one contains reference; a missing or empty
   ''' list gives False.
   ''' </summary>
   Private Function IsContainerRow(ByVal item As RowView) As Boolean

      Dim refToRows As DataModel.CellValues.ReferenceValueList = Nothing

      If Not item.ModelRow.Helper.TryGetReferenceValueList(_containsIdentity, refToRows) Then Return False

      Return (refToRows.Count > 0)

   End Function

   ''' <summary>
   ''' Returns the first row referenced through the contained-in identity, or Nothing when the row
   ''' has no such reference.
   ''' </summary>
   Private Function GetContainerRow(ByVal item As DataModel.Row) As DataModel.Row

      Dim refToRows As Query.RowCollection = Nothing

      If Not item.Helper.TryGetReferencedRows(_containedByIdentity, refToRows) Then

         Return Nothing

      End If

      Return refToRows.First

   End Function

   ''' <summary>
   ''' Returns an empty string when the type property is missing.
   ''' </summary>
   Private Function GetObjectType(ByVal item As DataModel.Row) As String

      Dim objectType As String = String.Empty

      If Not item.Helper.TryGetString("UNREADABLE_21036", objectType) Then Return String.Empty

      Return objectType

   End Function

   ''' <summary>
   ''' The role comes from the instance (or its container) first, then from the type row, and an
   ''' empty string is returned when neither yields one.
   ''' </summary>
   Private Function GetObjectRole(ByVal typeRow As DataModel.Row, ByVal instanceRow As DataModel.Row) As String

      Dim objectRole As String = String.Empty

      If TryGetRole(instanceRow, objectRole) Then

         Return objectRole

      End If

      If TryGetRole(typeRow, objectRole) Then

         Return objectRole

      End If

      Return String.Empty

   End Function

   ''' <summary>
   ''' Looks at every reference column that carries the named identity and has a string value. Any
   ''' value other than "relatingtype" (ignoring case) is returned directly. For "relatingtype", the
   ''' related objects type property is returned if it is non-empty, and otherwise the search goes
   ''' on. A Nothing row returns False, which lets GetObjectRole be called without a type row.
   ''' </summary>
   Private Function TryGetRole(ByVal item As DataModel.Row, ByRef role As String) As Boolean

      Dim strValue As String = String.Empty
      Dim id As IdentityBase

      If item Is Nothing Then Return False

      For Each column As DataModel.ColumnBase In item.Table.Columns

         If column.ColumnType <> ColumnType.Reference Then Continue For

         For Each id In column.Identities

            If id.Name <> "forLayerSet@IfcMaterialLayerSetUsage" OrElse Not item.Helper.TryGetString(column, strValue) Then Continue For

            If Not String.IsNullOrEmpty(strValue) Then

               If strValue.ToLower <> "relatingtype" Then
                  role = strValue
                  Return True
               End If

               If item.Helper.TryGetString("@IFC.@RELATEDOBJECTSTYPE", strValue) AndAlso Not String.IsNullOrEmpty(strValue) Then
                  role = strValue
                  Return True
               End If

            End If

         Next

      Next

      Return False

   End Function

End Class
