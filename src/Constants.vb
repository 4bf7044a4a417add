Friend Class Constants

    ' Columns of the material rows table (TableCaseObjects) that a MaterialSeltaDex is read from.
    Friend Const CLASS_COL As String = "Item_ClassKey"
    Friend Const IFC_MATERIAL_COL As String = "Item_MaterialKey"
    Friend Const FULL_NAME_COL As String = "Item_FullName"
    Friend Const STRUCTURAL_COL As String = "Item_Structural"
    Friend Const GEOMETRY_STATUS_COL As String = "Item_GeometryStatus"
    Friend Const OBJECT_TYPE_COL As String = "Item_ObjectType"
    Friend Const ROLE_COL As String = "Item_Role"
    Friend Const QTY_TYPE_COL As String = "Item_QtyType"

    Friend Const GEOM_STATUS_OK As String = "OK"
    Friend Const GEOM_STATUS_CONNECTED As String = "Connected"

    Friend Const QTYTYPE_GROSS As String = "Gross"
    Friend Const QTYTYPE_NET As String = "Net"
    Friend Const QTYTYPE_AUTO As String = "Auto"
    Friend Const QTYTYPE_BROKEN As String = "Broken"

    Friend Const CLASS_OPENING As String = "Opening"
    Friend Const CLASS_VOID_SPACE As String = "VoidSpace"

    ''' <summary>
    ''' The table of material rows: exported to Excel, matched by the imported results and
    ''' expanded by the pick solver.
    ''' </summary>
    Friend Const TableCaseObjects As String = "Dimensions"
    Friend Const ClassMachineParameterData As String = "MachineParameterData"
    ''' <summary>
    ''' Reference column of a material row that points to its object row.
    ''' </summary>
    Friend Const ComplexObjectReferenceKey As String = "ComplexObjectReference"

    ''' <summary>
    ''' The type GUID of the 3D palette that the host registers.
    ''' </summary>
    Friend Const Palette3D As String = "5b3c8e2a-7d41-4f0e-9a6b-2c1d8e4f7a90"
    Friend Const Palette3DName As String = "Palette3D"

    ''' <summary>
    ''' The material groups are the result groups, in the results classification; the group of
    ''' material rows that no result claimed has no details.
    ''' </summary>
    Friend Shared ReadOnly MaterialClassificationKey As String = StringResources.StringTable.GetString(7632)
    Friend Shared ReadOnly NoDetails As String = StringResources.StringTable.GetString(6282)

    ' The table and column holding the project name.
    Friend Const SimplebimModelView As String = "SimplebimModelView"
    Friend Const SeltaDexProject As String = "SeltaDexProject"

    ' Placeholders of the commit page address.
    Friend Const template_commitstring As String = "{commitstring}"
    Friend Const template_addonversion As String = "{addonversion}"
    Friend Const template_templateversion As String = "{templateversion}"
    Friend Const template_simplebimproject As String = "{simplebimproject}"

    Friend Class Tables
        Friend Const MATERIAL_COMPONENT As String = TableCaseObjects
    End Class

    Friend Class Layouts
        ' {0} the picked rows' table, {1} the sample row's table.
        Friend Const PICKDATA_TITLE_SINGLE As String = "{0} ({1})"
        ' {0} the table, {1} the row count or the row name.
        Friend Const PICKDATA_TITLE_MULTIPLE As String = "{0}: {1}"
        Friend Const PICKDATA_HEADER_MATERIAL As String = "Material"
        Friend Const PICKDATA_COUNT_MATERIAL As String = "Count"
    End Class

    ''' <summary>
    ''' The private constructor prevents instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
