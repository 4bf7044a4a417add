Namespace Global.Seltator.simplebim6.Core.Template

    ''' <summary>
    ''' The results classification and the cluster names. The classification and the four quartile
    ''' cluster names are the strings the ribbon commands select by.
    ''' </summary>
    Friend Class Consts
        Friend Class Trans
            Friend Shared ReadOnly resultsLabel As String = StringResources.StringTable.GetString(7632)
            Friend Shared ReadOnly clusterNameExcellent As String = StringResources.StringTable.GetString(7466)
            Friend Shared ReadOnly clusterNameGood As String = StringResources.StringTable.GetString(7484)
            Friend Shared ReadOnly clusterNameReference As String = StringResources.StringTable.GetString(7510)
            Friend Shared ReadOnly clusterNameLow As String = StringResources.StringTable.GetString(7534)
            Friend Const clusterNameMid As String = "Mid"
            Friend Const clusterNameHigh As String = "High"
            Friend Const clusterNameInvalid As String = "Invalid"
        End Class
    End Class

    Friend Module TemplateResources
        ''' <summary>
        ''' Returns Nothing for a key it does not know.
        ''' </summary>
        Friend Function AppResources(key As String) As String
            Select Case key
                Case "clusterNameLowDatabase"
                    Return "Low"
                Case "clusterNameExcellentDatabase"
                    Return "Excellent"
                Case "GuidPalette3DM"
                    Return Global.Seltator.simplebim6.Addon.SeltaDex.Constants.Palette3D
            End Select
            Return Nothing
        End Function
    End Module

End Namespace
