' Adds a mapping table to a model view when the model lacks one, with a key column tied to the
' cube's table identity and a classification on the table's in-scope view. Apply records in a
' per-run flag whether it added the table, and both change properties report that flag, so they
' describe the most recent Apply only. The module's identity, texts and earlier names are fixed,
' and its configuration is built on first read.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.simplebim.Developer.Core.Libraries.DC

''' <summary>
''' Adds the "SeltaDex-Mapping" table with a key column and its classification, only if the model
''' lacks it.
''' </summary>
Public Class ToolAddMaterialTable
    Implements ITemplateModule2
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Set by each Apply: True only when that run added the table.
    ''' </summary>
    Private _added As Boolean
    ''' <summary>
    ''' Stays Nothing until Configuration is first read, and that same instance is returned from
    ''' then on.
    ''' </summary>
    Private _configuration As ModuleConfiguration


#Region "ITool"
    Public ReadOnly Property Guid As Guid Implements ITemplateModule.Guid
        Get
            ' Each read builds a new Guid from the same literal, so every read yields an equal
            ' value.
            Return New Guid("283fac65-b85e-4586-bcb1-7b7ca189ee67")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ITemplateModule.Name
        Get
            Return "Add Material tables"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITemplateModule.Description
        Get
            Return "Add tables to manage material & other mapping"
        End Get
    End Property

    Public ReadOnly Property Image As Bitmap Implements ITemplateModule.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements ITemplateModule.Enabled
        Get
            Return True
        End Get
    End Property
#End Region

    Public Sub Apply(modelView As ModelView) Implements ITemplateModule.Apply
        Dim table As Table

        _added = False
        ' If the table already exists, Apply returns with _added False, so ModelChanged and
        ' ModelViewChanged are False for this run. The name here must match the one in Add and
        ' GetClassification below.
        If modelView.Model.Tables.Contains("SeltaDex-Mapping") Then Exit Sub
        ' The steps below depend on this table existing: the column is added to it, and its
        ' in-scope view is then looked up and classified.
        table = modelView.Model.Tables.Add("SeltaDex-Mapping")
        ' The key column's identity comes from the cube's table-id chain rather than a new
        ' identity.
        Dim identity As IdentityBase = modelView.Cube.Identities(ChainId.TableId)
        table.Columns.Add(identity, ColumnType.Key)
        ' The classification is attached to the view returned for the new table, not to the model
        ' table itself.
        Dim tableView = modelView.InScopeTables(table)
        modelView.TableClassifications.Add(Classifications.GetClassification("SeltaDex-Mapping", modelView.Cube), tableView)

        _added = True
    End Sub

    Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule.ModelChanged
        Get
            Return _added
        End Get
    End Property

    Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
        Get
            Return _added
        End Get
    End Property

    ''' <summary>
    ''' Always False, because Apply changes tables and classifications only.
    ''' </summary>
    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule.ReferenceGeometryChanged
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Always False, even on a run that added the table.
    ''' </summary>
    Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property OldNames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
        Get
            ' Each read builds a new two-name list and returns a read-only wrapper, so callers
            ' cannot change the stored names.
            Dim result As New List(Of String)
            result.Add("ProductMapping")
            result.Add("Prevailing Existing Structural Material Mapping")
            Return result.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' The first read creates the configuration holding one entry; later reads return it
            ' unchanged, so edits made to it persist.
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration
                _configuration.Add("SeltaDex")
            End If

            Return _configuration
        End Get
    End Property
End Class
