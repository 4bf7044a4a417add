' Turns one material row from a data cube view into a record and uses it as a grouping key. The
' constructor reads class, structural flag, IFC material, full name, geometry status, type, role,
' quantity, thickness, composite flag and extra columns into private fields. Equals and
' GetHashCode decide which records count as the same material. Add then folds a matching record
' into this one by summing quantities and collecting the distinct Type, Role and extra-column
' values. Records that are compared or merged should be built with the same additionalColumns,
' because each looks up the other's extra-data keys.
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.Template
Friend Class MaterialSeltaDex

    ''' <summary>
    ''' ifcQuantity picks the column names used below: True reads the declared-unit and thickness
    ''' quantity columns, False reads the net volume in cubic metres and the base-rules thickness.
    ''' </summary>
    Friend Sub New(matRowView As RowView, additionalColumns As List(Of ColumnView), ifcQuantity As Boolean)

        Dim qtyCol As String
        Dim qtyNetCol As String
        Dim thicknessCol As String
        If ifcQuantity Then
            qtyNetCol = "Qty_DeclaredUnit_Netto"
            qtyCol = "Qty_DeclaredUnit"
            thicknessCol = "Qty_Thickness_mm"
        Else
            qtyNetCol = "Qty_NetVolume_m3_Netto"
            qtyCol = "Qty_NetVolume_m3"
            thicknessCol = "Thickness_from_BaseRules_mm"
        End If

        Dim str As String = String.Empty
        _additionalData = New Dictionary(Of String, String)

        Dim tableView = matRowView.Table
        Dim colView As ColumnView

        ' Unreadable or missing string cells become empty strings rather than Nothing, so the
        ' comparisons in Equals and GetHashCode work on real strings.
        colView = tableView.InScopeColumns(Constants.CLASS_COL)

        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            _class = str
        Else
            _class = String.Empty
        End If

        colView = tableView.InScopeColumns(Constants.STRUCTURAL_COL)

        Dim structural As BooleanValue = Nothing
        ' A row with no boolean in the structural column is treated as non-structural.
        If matRowView.ModelRow.Helper.TryGetBooleanValue(colView.ModelColumn, structural) Then
            _structural = structural.Value
        Else
            _structural = False
        End If

        colView = tableView.InScopeColumns(Constants.IFC_MATERIAL_COL)

        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            _ifcMaterial = str
        Else
            _ifcMaterial = String.Empty
        End If

        colView = tableView.InScopeColumns(Constants.FULL_NAME_COL)

        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            _fullName = str
        Else
            _fullName = String.Empty
        End If

        colView = tableView.InScopeColumns(Constants.GEOMETRY_STATUS_COL)

        ' Geometry counts as broken only when a status string is present and is neither OK nor
        ' connected; a missing status counts as not broken.
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            If str = Constants.GEOM_STATUS_OK OrElse str = Constants.GEOM_STATUS_CONNECTED Then
                _hasBrokenGeometry = False
            Else
                _hasBrokenGeometry = True
            End If
        Else
            _hasBrokenGeometry = False
        End If

        colView = tableView.InScopeColumns(Constants.OBJECT_TYPE_COL)

        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            _type = str
        Else
            _type = String.Empty
        End If

        colView = tableView.InScopeColumns(Constants.ROLE_COL)

        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, str) Then
            _role = str
        Else
            _role = String.Empty
        End If

        colView = tableView.InScopeColumns(Constants.QTY_TYPE_COL)

        ' Only the exact texts Gross and Netto select a quantity column. Any other text gives the
        ' auto type, which gets zero quantity below and so ends up marked broken.
        str = matRowView.ModelRow.Helper.GetStringValue(colView.ModelColumn).Value
        Select Case str
            Case "Gross"
                _qtyType = Constants.QTYTYPE_GROSS
            Case "Netto"
                _qtyType = Constants.QTYTYPE_NET
            Case Else
                _qtyType = Constants.QTYTYPE_AUTO
        End Select

        Dim measure As MeasureValue

        ' Gross reads the plain quantity column and Netto the net one; the auto type reads nothing
        ' and gets zero.
        Select Case _qtyType
            Case Constants.QTYTYPE_GROSS
                measure = matRowView.ModelRow.Helper.GetMeasureValue(qtyCol)
                If measure Is Nothing Then
                    _quantity = 0
                Else
                    _quantity = measure.Value
                End If
            Case Constants.QTYTYPE_NET
                measure = matRowView.ModelRow.Helper.GetMeasureValue(qtyNetCol)
                If measure Is Nothing OrElse measure.Value = 0 Then
                    _quantity = 0
                Else
                    _quantity = measure.Value
                End If
            Case Else
                _quantity = 0
        End Select

        ' Any zero result, such as a Netto row whose net column is empty, is marked broken and
        ' counted as one unit. Because Equals also compares QtyType, broken rows merge only with
        ' each other, so three merged broken rows give quantity 3, a row count.
        If _quantity = 0 Then
            _qtyType = Constants.QTYTYPE_BROKEN
            _quantity = 1
        End If

        ' A missing thickness becomes 0. This still matters to Equals for every class except
        ' openings and void spaces.
        measure = matRowView.ModelRow.Helper.GetMeasureValue(thicknessCol)
        If measure Is Nothing Then
            _thickness = 0
        Else
            _thickness = measure.Value
        End If

        str = matRowView.ModelRow.Helper.GetString("CompoundStructure_Inner_Core_Outer")
        ' The row is composite when the compound-structure string exists and is not N/A.
        If str Is Nothing OrElse str = "N/A" Then
            _composite = False
        Else
            _composite = True
        End If

        ' Adds one entry per extra column, keyed by column name, with an empty string when the
        ' cell can't be read as text. Column names must be distinct, since Dictionary.Add throws
        ' on a repeated key.
        For Each colv In additionalColumns
            If matRowView.ModelRow.Helper.TryGetString(colv.ModelColumn, str) Then
                _additionalData.Add(colv.Name, str)
            Else
                _additionalData.Add(colv.Name, String.Empty)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the other record's quantity. On the first call it seeds the resolved lists with this
    ''' record's own values, then appends only the other's values that are not already present.
    ''' Example: this Type A, then merges with B and A, gives TypeResolved A, B.
    ''' </summary>
    Friend Sub Add(other As MaterialSeltaDex)
        _quantity += other.Quantity

        If _typeResolved Is Nothing Then
            _typeResolved = New List(Of String)
            _typeResolved.Add(Type)

            _roleResolved = New List(Of String)
            _roleResolved.Add(Role)

            _additionalDataResolved = New Dictionary(Of String, List(Of String))

            ' Populate with values of original
            For Each kvp In _additionalData
                Dim partList = New List(Of String)
                partList.Add(kvp.Value)
                _additionalDataResolved.Add(kvp.Key, partList)
            Next
        End If

        If Not _typeResolved.Contains(other.Type) Then
            _typeResolved.Add(other.Type)
        End If

        If Not _roleResolved.Contains(other.Role) Then
            _roleResolved.Add(other.Role)
        End If

        For Each kvp In other.AdditionalData
            ' Indexes by the other record's keys, so both records need the same extra-column names
            ' or the lookup throws.
            If Not _additionalDataResolved(kvp.Key).Contains(kvp.Value) Then
                _additionalDataResolved(kvp.Key).Add(kvp.Value)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Hashes only Class and IfcMaterial, which Equals compares in every case, so equal records
    ''' always share a hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return [Class].GetHashCode Xor IfcMaterial.GetHashCode
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As MaterialSeltaDex
        If TypeOf obj Is MaterialSeltaDex Then
            other = CType(obj, MaterialSeltaDex)
            ' Openings and void spaces match on the shared fields alone, ignoring thickness, type,
            ' role and extra data; every other class needs those to match as well. The class check
            ' reads only this record's class, but an equal Class was already required.
            Return [Class] = other.Class AndAlso
                Structural = other.Structural AndAlso
                IfcMaterial = other.IfcMaterial AndAlso
                FullName = other.FullName AndAlso
                QtyType = other.QtyType AndAlso
                Composite = other.Composite AndAlso
                ([Class] = Constants.CLASS_OPENING OrElse [Class] = Constants.CLASS_VOID_SPACE OrElse
                (Thickness = other.Thickness AndAlso
                 Type = other.Type AndAlso
                 Role = other.Role AndAlso
                 AdditionalData.All(Function(kvpMe) other.AdditionalData(kvpMe.Key) = kvpMe.Value)))
        Else
            Return False
        End If
    End Function

    Friend ReadOnly Property [Class] As String
        Get
            Return _class
        End Get
    End Property
    Friend ReadOnly Property Structural As Boolean
        Get
            Return _structural
        End Get
    End Property
    Friend ReadOnly Property HasBrokenGeometry As Boolean
        Get
            Return _hasBrokenGeometry
        End Get
    End Property
    Friend ReadOnly Property IfcMaterial As String
        Get
            Return _ifcMaterial
        End Get
    End Property
    Friend ReadOnly Property FullName As String
        Get
            Return _fullName
        End Get
    End Property
    Friend ReadOnly Property Quantity As Double
        Get
            Return _quantity
        End Get
    End Property
    Friend ReadOnly Property QtyType As String
        Get
            Return _qtyType
        End Get
    End Property
    Friend ReadOnly Property AdditionalDataResolved As Dictionary(Of String, List(Of String))
        Get
            Return _additionalDataResolved
        End Get
    End Property
    Friend ReadOnly Property Composite As Boolean
        Get
            Return _composite
        End Get
    End Property
    Friend ReadOnly Property Thickness As Double
        Get
            Return _thickness
        End Get
    End Property
    Friend ReadOnly Property Type As String
        Get
            Return _type
        End Get
    End Property
    Friend ReadOnly Property RoleResolved As List(Of String)
        Get
            Return _roleResolved
        End Get
    End Property
    ''' <summary>
    ''' A role of # reads as empty, so Equals and Add treat # and an empty role as the same value.
    ''' </summary>
    Friend ReadOnly Property Role As String
        Get
            If _role = "#" Then
                Return String.Empty
            Else
                Return _role
            End If
        End Get
    End Property
    Friend ReadOnly Property AdditionalData As Dictionary(Of String, String)
        Get
            Return _additionalData
        End Get
    End Property
    Friend ReadOnly Property TypeResolved As List(Of String)
        Get
            Return _typeResolved
        End Get
    End Property

    Private _class As String
    Private _structural As Boolean
    Private _ifcMaterial As String
    Private _quantity As Double
    Private _qtyType As String
    Private _composite As Boolean
    Private _thickness As Double
    Private _type As String
    Private _hasBrokenGeometry As Boolean
    ''' <summary>
    ''' The three resolved fields stay Nothing until the first Add call, so callers reading them on
    ''' an unmerged record get Nothing.
    ''' </summary>
    Private _typeResolved As List(Of String)
    Private _role As String
    Private _roleResolved As List(Of String)
    Private _fullName As String
    Private _additionalData As Dictionary(Of String, String)
    Private _additionalDataResolved As Dictionary(Of String, List(Of String))
End Class
