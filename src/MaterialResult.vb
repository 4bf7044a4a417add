' Holds one material result record (class, material key, optional thickness, status, optional
' absolute and by-volume figures, details and full name) and matches it back to rows of the
' model's Dimensions table. The constructor turns a free-text status into a MaterialResultStatus
' value. Name builds a display label, and GetRows scans the Dimensions table for rows whose class,
' material, full name and thickness agree with this record. Each nullable field pairs with a Has
' property that must be checked before its value is read.
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.simplebim.Developer.Core.DataCube.Query
Imports Datacubist.simplebim.Developer.Core.Units
Imports Datacubist.simplebim.Developer.Core.Application

Friend Class MaterialResult
	Private _class As String
	Private _ifcMaterial As String
	Private _fullName As String
	Private _thickness As Double?
	Private _status As MaterialResultStatus
	Private _absolute As Double?
	Private _byVolume As Double?
	Private _details As String

       Friend Sub New(ByVal [class] As String, ifcMaterial As String, thickness As Double?, status As String,
                      absolute As Double?, byVolume As Double?, details As String, fullName As String)
           Me._class = [class]
           Me._ifcMaterial = ifcMaterial
           Me._thickness = thickness

           ' The status is upper-cased and trimmed before matching, so " error " maps to Ignored.
           ' Any other text becomes Unknown, and a Nothing status throws.
           Select Case status.ToUpper.Trim
               Case "SUCCESS"
                   Me._status = MaterialResultStatus.Success
               Case "UNRECOGNIZED"
                   Me._status = MaterialResultStatus.Unidentified
               Case "ERROR"
                   Me._status = MaterialResultStatus.Ignored
               Case Else
                   Me._status = MaterialResultStatus.Unknown
           End Select

           Me._absolute = absolute
           Me._byVolume = byVolume
           Me._details = details
           Me._fullName = fullName
       End Sub

       Friend Function Name(lengthUnit As LengthUnit) As String

           Dim result As String = String.Format("Class: {0}, Material: {1}", [Class], IfcMaterial)

           ' Thickness is appended only when present, rounded by UnitUtility in the given unit and
           ' followed by that unit's symbol.
           If HasThickness Then
               result &= String.Format(", Thickness: {0} {1}",
                                 UnitUtility.GetRoundedValue(Thickness, lengthUnit), lengthUnit.UnitSymbol)
           End If

           Return result

       End Function

       Friend Function GetRows(model As Model, ByVal publishIfcQuantities As Boolean) As RowCollection

           Dim dimensionsTable As Table

           dimensionsTable = model.Tables("Dimensions")

           Dim rows As RowCollection = New RowCollection()

           Dim Item_ClassKey As String = Nothing
           Dim Item_MaterialKey As String = Nothing
           Dim Item_Thickness As MeasureValue = Nothing

           Dim thicknessColumn As String
           Dim itemFullName As String
           Dim fullNameOK As Boolean

           For Each row As Row In dimensionsTable.Rows

               ' Both the class key and the material key must be present and equal ignoring case.
               ' Rows missing either string are skipped.
               If row.Helper.TryGetString("Item_ClassKey", Item_ClassKey) = True AndAlso
                   Item_ClassKey.Equals([Class], StringComparison.OrdinalIgnoreCase) AndAlso
                   row.Helper.TryGetString("Item_MaterialKey", Item_MaterialKey) = True AndAlso
                   Item_MaterialKey.Equals(IfcMaterial, StringComparison.OrdinalIgnoreCase) Then

                   ' Reset on every row so that values from a previous row do not carry into this
                   ' row's full-name checks.
                   fullNameOK = False
                   itemFullName = String.Empty

                   If row.Helper.TryGetString("Item_FullName", itemFullName) = True AndAlso
                       itemFullName.Equals(_fullName, StringComparison.OrdinalIgnoreCase) Then
                       fullNameOK = True
                   End If

                   ' A record with no full name also accepts rows whose full name is empty. For
                   ' example, a Nothing full name here matches a row with an empty Item_FullName.
                   If String.IsNullOrEmpty(_fullName) Then
                       If String.IsNullOrEmpty(itemFullName) Then
                           fullNameOK = True
                       End If
                   End If

                   If fullNameOK Then

                       ' Thickness is read from IfcQuantity when IFC quantities are published, and
                       ' from LayerName otherwise.
                       If publishIfcQuantities Then
                           thicknessColumn = "IfcQuantity"
                       Else
                           thicknessColumn = "LayerName"
                       End If

                       If HasThickness Then
                           If row.Helper.TryGetMeasureValue(thicknessColumn, Item_Thickness) = True Then

                               ' Both sides are rounded in the model's length unit before
                               ' comparing, so values that differ only beyond that precision still
                               ' match.
                               If UnitUtility.GetRoundedValue(Item_Thickness.Value, model.LengthUnit) = UnitUtility.GetRoundedValue(Me.Thickness, model.LengthUnit) Then
                                   rows.Add(row)
                               End If

                           End If

                       Else
                           ' A record without thickness matches only rows that have no measure in
                           ' the chosen column.
                           If row.Helper.TryGetMeasureValue(thicknessColumn, Item_Thickness) = False Then
                               rows.Add(row)
                           End If
                       End If

                   End If

               End If

           Next

           Return rows

       End Function


	Friend ReadOnly Property [Class] As String
		Get
               Return _class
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

       Friend ReadOnly Property HasThickness As Boolean
		Get
			Return Me._thickness IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Read only when HasThickness is true, because an empty nullable cannot convert to Double.
	''' </summary>
	Friend ReadOnly Property Thickness As Double
		Get
			Return Me._thickness
		End Get
	End Property

	Friend ReadOnly Property Status As MaterialResultStatus
		Get
               Return _status
		End Get
	End Property

	Friend ReadOnly Property HasAbsolute As Boolean
		Get
			Return Me._absolute IsNot Nothing
		End Get
	End Property
	''' <summary>
	''' Rounded to a whole number. Read only when HasAbsolute is true, because Value on an empty
	''' nullable throws.
	''' </summary>
	Friend ReadOnly Property Absolute As Double
		Get
			Return Math.Round(Me._absolute.Value, 0)
		End Get
	End Property

	Friend ReadOnly Property HasByVolume As Boolean
		Get
			Return Me._byVolume IsNot Nothing
		End Get
	End Property
	''' <summary>
	''' Rounded to a whole number. Check HasByVolume first, as with Absolute.
	''' </summary>
	Friend ReadOnly Property ByVolume As Double
		Get
			Return Math.Round(Me._byVolume.Value, 0)
		End Get
	End Property

	Friend ReadOnly Property Details As String
		Get
			Return Me._details
		End Get
	End Property

End Class
