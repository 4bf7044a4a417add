' Handles the ribbon tab and tool clicks of a model view module. Each click is routed to an
' action: switching workspaces, applying a template, Excel import or export, web service calls,
' login, visualizing and selecting results, ghost-mode messages, or opening a material browser.
' Every key, identity name and message is read through LookupString from a shared string table by
' integer index, so the Select Case branches compare against table entries rather than literals.
' The material browser form is kept in a field that the tool click checks and the Closed handler
' clears. GetOrAddResultsClassification creates the results classification and its group category
' when they are missing and returns the existing classification otherwise.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.simplebim.Developer.Core.Libraries.DC
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Core.Template
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic

Partial Public Class ModelViewSeltaDex
  Inherits ModelViewEditorBase
  Implements IModelViewModule, IWithModuleConfiguration, IWithRibbonTabs
#Region "Fields"

  ' Material browser

#End Region
  ''' <summary>
  ''' Each tab key maps to a fixed workspace Guid parsed from the string table. The switch only
  ''' happens when a workspace is already open and it is not the target, so clicking the current tab
  ''' does nothing. New Guid throws if the table entry is not in Guid format.
  ''' </summary>
  Public Sub RibbonTabClick(ByVal key As String) Implements IWithRibbonTabs.RibbonTabClick
    Select Case key
      Case LookupString(11546)
        Dim hubWorkspace = New Guid(LookupString(718))
        If Broker.Frame.Workspace.WorkspaceIsOpen AndAlso Broker.Frame.Workspace.WorkspaceGuid <> hubWorkspace Then
          _modelPlayer.OpenWorkspace(hubWorkspace)
        End If
      Case LookupString(12166)
        Dim scalingWorkspace = New Guid(LookupString(7122))
        If Broker.Frame.Workspace.WorkspaceIsOpen AndAlso Broker.Frame.Workspace.WorkspaceGuid <> scalingWorkspace Then
          _modelPlayer.OpenWorkspace(scalingWorkspace)
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Dispatches on toolKey alone. Select Case runs only the first matching case, so if two table
  ''' entries were equal only the earlier branch would ever run.
  ''' </summary>
  Public Sub RibbonToolClick(ByVal tabKey As String, ByVal toolKey As String) Implements IWithRibbonTabs.RibbonToolClick
    Select Case toolKey
      Case LookupString(15604)
        TemplateEngine.ApplyTemplateFromFile(_modelPlayer.ActiveModelView.View, LookupString(15626))
      Case LookupString(7092)
        ExportToExcel()
      Case LookupString(3268)
        TryUploadToWebService()
      Case LookupString(3500)
        GoToWebSite()
      Case LookupString(3142)
        ' These two tools only set or clear this flag and call nothing else here.
        _publishIfcQuantities = True
      Case LookupString(3030)
        _publishIfcQuantities = False
      Case LookupString(4072)
        ' ShowAllObjects runs first, so the colouring from VisualizeResults applies with every
        ' object visible. The Boolean passed differs between the two identities: True for this one
        ' and False at the next case.
        Dim results = ModelView.Cube.Identities(LookupString(11478))
        ShowAllObjects()
        VisualizeResults(Me, results, True)
      Case LookupString(4276)
        Dim results = ModelView.Cube.Identities(LookupString(7250))
        ShowAllObjects()
        VisualizeResults(Me, results, False)
      Case LookupString(4500)
        Dim subjectIdentity = ModelView.Cube.Identities(LookupString(7302))
        ShowAllObjects()
        VisualizeEnumeration(Me, subjectIdentity)
      Case LookupString(3782)
        ImportResultsFromExcel()
      Case LookupString(12376)
        TryUploadToAndDownloadFromWebService(False, False)
      Case LookupString(15368)
        TryLogin()
      Case LookupString(6720)
        ResetAppearances(Me)
      Case LookupString(6562)
        ' Nothing happens until the toggle button exists. When the button is off one message is
        ' sent, and when it is on the other is sent. The calculation toggle below sends the same
        ' pair of messages.
        If (_ghostToggleButton Is Nothing) Then
          Return
        End If
        If Not _ghostToggleButton.IsOn Then
          _modelPlayer.SendMessage(LookupString(7350))
        Else
          _modelPlayer.SendMessage(LookupString(7376))
        End If
      Case LookupString(12136)
        If (_ghostToggleButtonCalculation Is Nothing) Then
          Return
        End If
        If Not _ghostToggleButtonCalculation.IsOn Then
          _modelPlayer.SendMessage(LookupString(7350))
        Else
          _modelPlayer.SendMessage(LookupString(7376))
        End If
      Case LookupString(14716)
        _modelPlayer.SendMessage(LookupString(15804))
      Case LookupString(4832)
        ' Unlike the earlier visualize cases, these skip ShowAllObjects. The four tools differ
        ' only in the threshold and flag passed to TrySelectObjectsFromGroup: 0.33, 0.5 and 0.8
        ' with True, then 0.8 with False.
        Dim results = ModelView.Cube.Identities(LookupString(11478))
        VisualizeResults(Me, results, True)
        TrySelectObjectsFromGroup(results, 0.33, True)
      Case LookupString(4982)
        Dim results = ModelView.Cube.Identities(LookupString(11478))
        VisualizeResults(Me, results, True)
        TrySelectObjectsFromGroup(results, 0.5, True)
      Case LookupString(5182)
        Dim results = ModelView.Cube.Identities(LookupString(11478))
        VisualizeResults(Me, results, True)
        TrySelectObjectsFromGroup(results, 0.8, True)
      Case LookupString(5380)
        Dim results = ModelView.Cube.Identities(LookupString(11478))
        VisualizeResults(Me, results, True)
        TrySelectObjectsFromGroup(results, 0.8, False)
      Case LookupString(5764)
        ' These four cases visualize the same identity and then select from the category group.
        ' Each passes a different table value as the group to match.
        Dim results = ModelView.Cube.Identities(LookupString(7250))
        VisualizeResults(Me, results, False)
        Dim category = ModelView.Cube.Identities(LookupString(7398))
        TrySelectObjectsFromGroup(category, LookupString(7466))
      Case LookupString(5814)
        Dim results = ModelView.Cube.Identities(LookupString(7250))
        VisualizeResults(Me, results, False)
        Dim category = ModelView.Cube.Identities(LookupString(7398))
        TrySelectObjectsFromGroup(category, LookupString(7484))
      Case LookupString(5852)
        Dim results = ModelView.Cube.Identities(LookupString(7250))
        VisualizeResults(Me, results, False)
        Dim category = ModelView.Cube.Identities(LookupString(7398))
        TrySelectObjectsFromGroup(category, LookupString(7510))
      Case LookupString(5890)
        Dim results = ModelView.Cube.Identities(LookupString(7250))
        VisualizeResults(Me, results, False)
        Dim category = ModelView.Cube.Identities(LookupString(7398))
        TrySelectObjectsFromGroup(category, LookupString(7534))
      Case LookupString(6102)
        Dim subjectIdentity = ModelView.Cube.Identities(LookupString(7302))
        VisualizeEnumeration(Me, subjectIdentity)
        ' Both tools colour by the enumeration first, then select with the success flag set to
        ' True here and False in the next case.
        TrySelectObjectsBasedOnSuccess(True)
      Case LookupString(6238)
        Dim subjectIdentity = ModelView.Cube.Identities(LookupString(7302))
        VisualizeEnumeration(Me, subjectIdentity)
        TrySelectObjectsBasedOnSuccess(False)
      Case LookupString(14830)
        ' While a browser form is open, a second click returns without opening another;
        ' _materialBrowser_Closed clears the field so the next click can create one.
        If _materialBrowser IsNot Nothing Then
          Return
        End If
        ' The base URL is loaded from the settings file only while it is still empty, and is kept
        ' once found. If neither the field nor the file provides one, the tool returns silently
        ' without opening anything.
        If String.IsNullOrWhiteSpace(_materialBaseUrl) Then
          Dim settings As OneClickSettings = Nothing
          If TryLoadSeltaDexSettingsFromFile(settings) AndAlso Not String.IsNullOrWhiteSpace(settings.materialDetailsUrl) Then
            _materialBaseUrl = settings.materialDetailsUrl
          End If
        End If
        If (String.IsNullOrWhiteSpace(_materialBaseUrl)) Then
          Return
        End If
        ' Without a login result the token stays empty, but the browser still opens.
        Dim accessToken As String = String.Empty
        If _loginResults IsNot Nothing Then
          accessToken = _loginResults.access_token
        End If
        _materialBrowser = New FormMaterialBrowser(_modelPlayer, _materialBaseUrl, accessToken, _matIdDic)
        _materialBrowser.Show(Broker.Frame)
        ' Seeds the new browser with the current row selection, wrapped in a new
        ' RowViewCollection, but only when something is selected.
        If _modelPlayer.RowViewSelection IsNot Nothing AndAlso _modelPlayer.RowViewSelection.Count > 0 Then
          _materialBrowser.SetRowSelection(New RowViewCollection(_modelPlayer.RowViewSelection))
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Mask is set to the inverse of the check box, so checking it shows the password characters and
  ''' unchecking it hides them again.
  ''' </summary>
  Private Shared Sub _showPasswordChars_CheckedChanged(sender As RibbonCheckBox, e As EventArgs) Handles _showPasswordChars.CheckedChanged
    _passwordInput.Mask = Not _showPasswordChars.Checked
  End Sub

  ''' <summary>
  ''' AddGroupCategoryClassification is called on every run, before the lookup. The results
  ''' classification is added under its table key only when TryGetValue finds none, so repeated
  ''' calls return the same classification.
  ''' </summary>
  Private Function GetOrAddResultsClassification() As ClassificationBase
    Dim resultsClassification As ClassificationBase = Nothing
    Dim category As RowGroupCategory = Nothing
    Dim groupClassification = Classifications.AddGroupCategoryClassification(_model)
    If Not _model.Cube.Classifications.TryGetValue(LookupString(7632), resultsClassification) Then
      resultsClassification = _model.Cube.Classifications.Add(LookupString(7632), LookupString(3734), LookupString(15834), _model.Cube.IdentitySource, groupClassification)
    End If
    Dim firstTextCol = ModelView.Cube.Identities(LookupString(1256))
    Dim secondTextCol = ModelView.Cube.Identities(LookupString(1316))
    Dim thirdTextCol = ModelView.Cube.Identities(LookupString(1430))
    Dim unusedIdentity = ModelView.Cube.Identities(LookupString(2346))
    Dim subjectIdentity = ModelView.Cube.Identities(LookupString(7302))
    Dim firstNumericCol = ModelView.Cube.Identities(LookupString(7198))
    Dim thirdNumericCol = ModelView.Cube.Identities(LookupString(7250))
    Dim otherIdentity = ModelView.Cube.Identities(LookupString(11428))
    Dim secondNumericCol = ModelView.Cube.Identities(LookupString(11478))
    Dim fourthTextCol = ModelView.Cube.Identities(LookupString(7398))

    ' The category is built only when it does not exist yet and the first text identity resolved.
    ' Otherwise the classification is returned as is, possibly with no category. The seven
    ' properties are added in this fixed order with no aggregation.
    If Not _model.GroupCategories.TryGetCategory(resultsClassification, category) AndAlso firstTextCol IsNot Nothing Then
      category = _model.GroupCategories.Add(resultsClassification)
      category.Properties.Add(firstTextCol, ColumnType.Text, AggregationType.None)
      category.Properties.Add(secondTextCol, ColumnType.Text, AggregationType.None)
      category.Properties.Add(firstNumericCol, ColumnType.Numeric, AggregationType.None)
      category.Properties.Add(secondNumericCol, ColumnType.Numeric, AggregationType.None)
      category.Properties.Add(thirdNumericCol, ColumnType.Numeric, AggregationType.None)
      category.Properties.Add(fourthTextCol, ColumnType.Text, AggregationType.None)
      category.Properties.Add(thirdTextCol, ColumnType.Text, AggregationType.None)
    End If

    Return resultsClassification
  End Function

  ''' <summary>
  ''' Clearing the field lets the next tool click create a new browser form.
  ''' </summary>
  Private Sub _materialBrowser_Closed(sender As Object, e As EventArgs) Handles _materialBrowser.Closed
    _materialBrowser = Nothing
  End Sub

  ''' <summary>
  ''' Shared, so the shared check box handler and instance code can both use it. The index is a
  ''' position in the string table, not a resource name.
  ''' </summary>
  Friend Shared Function LookupString(ByVal index As Integer) As String
    Return StringResources.StringTable.GetString(index)
  End Function

End Class
