''' <summary>
''' Identity keys and names used by the results import. The keys that the ribbon commands and the
''' results group category read are the same strings, so the import and those commands meet.
''' </summary>
Friend Class Parameter
    Friend Shared ReadOnly TypeClassificationName As String = StringResources.StringTable.GetString(1256)
    Friend Shared ReadOnly IfcMaterial As String = StringResources.StringTable.GetString(1316)
    Friend Shared ReadOnly Description As String = StringResources.StringTable.GetString(1430)
    Friend Const CUID As String = "CUID"
    Friend Const OneClickMaterialDescription As String = "OneClickMaterialDescription"
    Friend Shared ReadOnly Result_Absolute_Weight_kg_per_A1_A3 As String = StringResources.StringTable.GetString(11478)
    Friend Shared ReadOnly Result_Absolute_Weight_kg_per_A1_A3_per_m3 As String = StringResources.StringTable.GetString(7250)
    Friend Const Weight_kg As String = "Weight_kg"
    ''' <summary>
    ''' Receives each result's share of the total, in percent.
    ''' </summary>
    Friend Shared ReadOnly VerifiedEPDId As String = StringResources.StringTable.GetString(7198)
    ''' <summary>
    ''' Receives each result's cluster name.
    ''' </summary>
    Friend Shared ReadOnly Result_Absolute_Weight_kg_per_A1_A3_per_m2 As String = StringResources.StringTable.GetString(7398)
    Friend Const Materials As String = Constants.TableCaseObjects
    ''' <summary>
    ''' The group of material rows that no result claimed.
    ''' </summary>
    Friend Shared ReadOnly InScopeGroup As String = Constants.NoDetails
End Class

Friend Class ValueConstants
    Friend Class MaterialResults
        Friend Const Results As String = "Results"
    End Class
End Class
