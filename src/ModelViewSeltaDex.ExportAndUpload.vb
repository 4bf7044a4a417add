' Builds a spreadsheet from the in-scope model rows and sends it to a web service, either opening
' a result page in the browser or uploading and downloading through a login flow. FlattenMaterials
' merges rows into distinct materials, and ExportToExcelFile writes metadata plus one row per
' material to a temp file. Both upload methods create a temp folder, name files from new GUIDs,
' export, load settings, call an upload helper and then delete the temp spreadsheet. TryLogin
' loads settings, sets the login URL, may start a progress task, logs in and then runs the
' upload-and-download path, updating the shared _loggedin flag and the result buttons.
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Infragistics.Documents.Excel
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Desktop
Imports System.IO
Imports System.Web
Imports Datacubist.simplebim.Desktop.Common.Resources
Imports Datacubist.simplebim.Editor.Desktop.Common

Partial Public Class ModelViewSeltaDex

  Inherits Datacubist.simplebim.Editor.Desktop.Modules.Basic.ModelViewEditorBase
  Implements IModelViewModule, IWithModuleConfiguration, IWithRibbonTabs

#Region "Input textboxes"

#End Region

#Region "Login"

#End Region

#Region "Settings"
#End Region

#Region "Orig SeltaDex addon"

  ''' <summary>
  ''' Returns True once the workbook is saved; any exception is handed back through ex with False,
  ''' and callers read ex.Message only in that case.
  ''' </summary>
  Private Function ExportToExcelFile(fileName As String, ByRef ex As Exception) As Boolean
    Try
      Dim wb As New Workbook(WorkbookFormat.Excel97To2003)
      Dim s As Worksheet = wb.Worksheets.Add("Data")
      'set excel headers
      s.GetCell("A3").Value = "simplebim addon knowledge"
      s.GetCell("A4").Value = "For more information see: " & Resources.Common.Welcome_Url
      s.GetCell("A7").Value = "Export parameters"
      s.GetCell("B8").Value = "Model View definition:"
      s.GetCell("C8").Value = Me.ConfigLabel
      s.GetCell("A9").Value = "Model exported from simplebim version:"
      s.GetCell("B9").Value = Datacubist.simplebim.Developer.Core.Application.Version.ToString()
      s.GetCell("A10").Value = "Exported :"
      s.GetCell("B10").Value = DateTime.Now
      s.GetCell("A11").Value = "Addon Version :"
      s.GetCell("B11").Value = GetTemplateVersion()

      Dim materials As List(Of MaterialSeltaDex) = FlattenMaterials()
      ' With no materials, the file holds only the export metadata.
      If materials.Count > 0 Then

        ' Additional-data columns start at index 11, after the fixed columns 0 to 10; their
        ' headings go in row 0 from the first material's keys, so a later material's values line
        ' up only when its additional data has the same keys in the same order.
        Dim offset As Integer = 11

        'set  additional data  property names in headings
        For Each additional As KeyValuePair(Of String, String) In materials.First().AdditionalData
          s.Rows(0).Cells(offset).Value = additional.Key
          offset += 1
        Next

        ' Material rows start below the export metadata written to A3 to C11.
        Dim row As Integer = 12
        For Each m As MaterialSeltaDex In materials
          s.Rows(row).Cells(0).Value = m.Class
          s.Rows(row).Cells(1).Value = m.IfcMaterial

          ' A quantity of zero or less leaves the cell blank rather than writing 0; thickness
          ' below is treated the same way.
          If m.Quantity > 0 Then
            s.Rows(row).Cells(2).Value = m.Quantity
          End If

          s.Rows(row).Cells(3).Value = m.QtyType
          s.Rows(row).Cells(4).Value = Not m.HasBrokenGeometry
          ' The value's string form is upper-cased, so True would appear as "TRUE".
          s.Rows(row).Cells(5).Value = m.Structural.ToString().ToUpper()
          s.Rows(row).Cells(6).Value = m.Composite
          If m.Thickness > 0 Then
            s.Rows(row).Cells(7).Value = m.Thickness
          End If

          ' A single resolved entry, or none resolved at all, writes the plain Type; any other
          ' count, including zero, writes the ItemsFound message with that count, e.g. 3.
          If m.TypeResolved Is Nothing OrElse m.TypeResolved.Count = 1 Then
            s.Rows(row).Cells(8).Value = m.Type
          Else
            s.Rows(row).Cells(8).Value = String.Format(OtherEltarixAddinResources.ItemsFound, m.TypeResolved.Count)
          End If


          If m.RoleResolved Is Nothing OrElse m.RoleResolved.Count = 1 Then
            s.Rows(row).Cells(9).Value = m.Role
          Else
            s.Rows(row).Cells(9).Value = String.Format(OtherEltarixAddinResources.ItemsFound, m.RoleResolved.Count)
          End If


          s.Rows(row).Cells(10).Value = m.FullName
          ' Reset for every row so the additional values fall under the headings written in row 0.
          offset = 11

          ' Unresolved data has one value per key; resolved data has a list per key, written as
          ' the value when it holds one item, otherwise as the ItemsFound count.
          If m.AdditionalDataResolved Is Nothing Then
            'no problems with multiple additional data
            For Each additional As KeyValuePair(Of String, String) In m.AdditionalData
              s.Rows(row).Cells(offset).Value = additional.Value
              offset += 1
            Next
          Else
            'some problem with multiple additional data
            For Each additional As KeyValuePair(Of String, List(Of String)) In m.AdditionalDataResolved
              If additional.Value.Count = 1 Then
                s.Rows(row).Cells(offset).Value = additional.Value(0)
              Else
                s.Rows(row).Cells(offset).Value = String.Format(OtherEltarixAddinResources.ItemsFound, additional.Value.Count)
              End If
              offset += 1
            Next
          End If
          row += 1
        Next

      End If
      'for first use just save a new file.
      wb.Save(fileName)
      Return True
    Catch ex1 As Exception
      ex = ex1
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns the file name without folder or last extension, e.g. "C:\a\model.ifc" gives "model"
  ''' and "archive.tar.gz" gives "archive.tar"; a name with no extension comes back whole, and null
  ''' or empty gives an empty string.
  ''' </summary>
  Friend Shared Function StripFileExtension(name As String) As String
    If [String].IsNullOrEmpty(name) Then
      Return [String].Empty
    End If

    Dim fi As New FileInfo(name)

    Return fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
  End Function

  ''' <summary>
  ''' Merges in-scope rows into distinct materials, using MaterialSeltaDex equality as the
  ''' dictionary key: the first equal material is kept and later ones are added into it. Rows with
  ''' broken geometry are dropped before merging.
  ''' </summary>
  Private Function FlattenMaterials() As List(Of MaterialSeltaDex)
    Dim existing As MaterialSeltaDex = Nothing
    Dim dict As New Dictionary(Of MaterialSeltaDex, MaterialSeltaDex)
    Dim material As MaterialSeltaDex

    Dim tbl = Me.InScopeTables(Constants.TableCaseObjects)

    Dim materialColumns As List(Of ColumnView) = New List(Of ColumnView)
    ' Only filtered-in columns classified as machine parameter data are passed to each material.
    For Each col In tbl.FilteredInColumns
      If col.ModelColumn.Classifications.Contains(Constants.ClassMachineParameterData) Then
        materialColumns.Add(col)
      End If
    Next

    For Each row As RowView In tbl.InScopeRows
      material = New MaterialSeltaDex(row, materialColumns, _publishIfcQuantities)
      If Not material.HasBrokenGeometry Then
        If dict.TryGetValue(material, existing) Then
          existing.Add(material)
        Else
          dict.Add(material, material)
        End If
      End If
    Next
    Dim lst As List(Of MaterialSeltaDex) = New List(Of MaterialSeltaDex)
    ' The result follows the dictionary's enumeration order.
    For Each keyVal As KeyValuePair(Of MaterialSeltaDex, MaterialSeltaDex) In dict
      lst.Add(keyVal.Value)
    Next
    Return lst
  End Function

#End Region

#Region "WebService API"


  ''' <summary>
  ''' Returns True only when the upload succeeded and the result URL was opened; every failure shows
  ''' a message and returns False.
  ''' </summary>
  Private Function TryUploadToWebService() As Boolean

    Dim errorCreatingExcel As Exception = Nothing
    Dim success As Boolean

    Dim tempFolder As String = DataCube.Cube.GetTempFolder(True)

    Dim folder = String.Format(OtherEltarixAddinResources.TempFolder, tempFolder, OptimiWebServiceAPI.OneClickAppId)

    CreateFolderIfMissing(folder, True)
    ' Existence is checked afterwards because the helper call itself gives no result.
    If Not Directory.Exists(folder) Then
      Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.FailedToCreateFolder, folder), Broker.Frame)
      Return False
    End If

    Dim myId As Guid = Guid.NewGuid()
    ' The first GUID names the spreadsheet; this name is also passed to the upload helper.
    Dim cubeNameId As String = String.Format(OtherEltarixAddinResources.Filename_cube, myId)
    Dim cubeTempPath As String = String.Format(OtherEltarixAddinResources.Filename_fullpath, folder, cubeNameId)

    ' A second GUID names the results path. Its string is also the id sent with the upload, separate
    ' from the id in the spreadsheet file name.
    myId = Guid.NewGuid()
    Dim modifiedNameId As String = String.Format(OtherEltarixAddinResources.Filename_cube, myId)

    Dim resultsPath As String = String.Format(OtherEltarixAddinResources.Filename_fullpath, folder, modifiedNameId)

    If Not ExportToExcelFile(cubeTempPath, errorCreatingExcel) Then
      Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.ProblemCreatingExcel, errorCreatingExcel.Message), Broker.Frame)
      Return False
    End If


    Dim addonSettings = New OneClickSettings()

    ' A settings failure still falls through to delete the temp file and return False.
    If Not TryLoadSeltaDexSettingsFromFile(addonSettings) Then
      Messages.ShowError(ModuleSettings, OtherEltarixAddinResources.CannotLoadSettings, Broker.Frame)
    Else

      'open in browser
      Try
        Dim commitId As String = String.Empty
        ' The helper fills commitId, which is placed into the result URL below.
        If TryUploadToWebServiceDirect(addonSettings, cubeTempPath, resultsPath, cubeNameId, myId.ToString(), commitId) Then

          ' Stays empty when the model view table or its first row is missing. It is URL-encoded
          ' before it goes into the URL.
          Dim project As String = String.Empty
          Dim modelViewTable As Table = Me.Model.Tables(Constants.SimplebimModelView)
          If modelViewTable IsNot Nothing Then
            If modelViewTable.Rows.Count > 0 Then
              Dim modelViewRow As Row = modelViewTable.Rows.First
              modelViewRow.Helper.TryGetString(Constants.SeltaDexProject, project)
            End If
          End If

          ' The settings URL is a template whose placeholders are replaced one by one.
          Dim addonSiteUrl As String = addonSettings.commitUrl

          addonSiteUrl = addonSiteUrl.Replace(Constants.template_commitstring, commitId)
          addonSiteUrl = addonSiteUrl.Replace(Constants.template_addonversion, Datacubist.simplebim.Developer.Core.Application.Version.ToString())
          Dim addonId As Guid = New Guid(OtherEltarixAddinResources.AddonId)
          Dim packageId = Broker.Frame.ModuleLoader.GetDesktopAddonInfo(addonId).Version
          Dim packageIdInt = packageId.Major * 100 * 100 * 100 + packageId.Minor * 100 * 100 + packageId.Build * 100 + packageId.Revision

          addonSiteUrl = addonSiteUrl.Replace(OtherEltarixAddinResources.template_packageid, packageIdInt.ToString())

          addonSiteUrl = addonSiteUrl.Replace(Constants.template_templateversion, GetTemplateVersion().ToString())
          addonSiteUrl = addonSiteUrl.Replace(Constants.template_simplebimproject, Uri.EscapeDataString(project))
          ' The finished URL is handed to the shell, which opens it with the default handler.
          Process.Start(addonSiteUrl)
          success = True
        End If

      Catch uploadError As Exception
        Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.ProblemUploadingExcel, uploadError.Message), Broker.Frame)
      End Try
    End If

    ' Runs whether the upload succeeded, failed or threw, since the exception is caught above; the
    ' results path is not touched here.
    File.Delete(cubeTempPath)
    Return success
  End Function


  ''' <summary>
  ''' Prepares and exports the same way as TryUploadToWebService, then passes the login and
  ''' trackProgress flags through to the download helper. Returns True only when that helper reports
  ''' success.
  ''' </summary>
  Private Function TryUploadToAndDownloadFromWebService(login As Boolean, trackProgress As Boolean) As Boolean

    Dim errorCreatingExcel As Exception = Nothing
    Dim success As Boolean

    Dim tempFolder As String = DataCube.Cube.GetTempFolder(True)

    Dim folder As String = String.Format(OtherEltarixAddinResources.TempFolder, tempFolder, OptimiWebServiceAPI.OneClickAppId)


    CreateFolderIfMissing(folder, True)
    If Not Directory.Exists(folder) Then
      Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.FailedToCreateFolder, folder), Broker.Frame)
      ' Exit Function returns the default False.
      Exit Function
    End If


    Dim myId As Guid = Guid.NewGuid()
    Dim cubeNameId As String = String.Format(OtherEltarixAddinResources.Filename_cube, myId)
    Dim cubeTempPath As String = String.Format(OtherEltarixAddinResources.Filename_fullpath, folder, cubeNameId)


    myId = Guid.NewGuid()
    Dim modifiedNameId As String = String.Format(OtherEltarixAddinResources.Filename_cube, myId)

    Dim resultsPath As String = String.Format(OtherEltarixAddinResources.Filename_fullpath, folder, modifiedNameId)

    If Not ExportToExcelFile(cubeTempPath, errorCreatingExcel) Then
      Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.ProblemCreatingExcel, errorCreatingExcel.Message), Broker.Frame)
      Exit Function
    End If


    Dim appSettings As OneClickSettings = New OneClickSettings()

    If Not TryLoadSeltaDexSettingsFromFile(appSettings) Then
      Messages.ShowError(ModuleSettings, OtherEltarixAddinResources.CannotLoadSettings, Broker.Frame)
    Else

      Try

        Dim responseCommit As String = String.Empty

        ' responseCommit is filled by the helper; only the Boolean result decides success here.
        If TryUploadToWebServiceDirectWithDownload(appSettings, cubeTempPath, resultsPath, cubeNameId, myId.ToString(), login, trackProgress, responseCommit) Then
          success = True

        End If

      Catch uploadError As Exception
        Messages.ShowError(ModuleError, String.Format(OtherEltarixAddinResources.ProblemUploadingExcel, uploadError.Message), Broker.Frame)
      End Try
    End If

    File.Delete(cubeTempPath)
    Return success

  End Function

#End Region

#Region "quick button logins with control"

  ''' <summary>
  ''' Returns True when the login succeeds; a settings failure exits early with False and leaves
  ''' _loggedin and the buttons as they were.
  ''' </summary>
  Private Function TryLogin() As Boolean
    Dim appSettings As OneClickSettings = New OneClickSettings()
    Dim success, trackStatus As Boolean


    If Not TryLoadSeltaDexSettingsFromFile(appSettings) Then
      Messages.ShowError(ModuleSettings, OtherEltarixAddinResources.CannotLoadSettings, Broker.Frame)
      Exit Function
    End If

    ' The API reads its login URL from this shared field, so it has to be set before the login
    ' call.
    OptimiWebServiceAPI.ApiUrlLogin = appSettings.loginUrl


    ' A progress task is started only when none is running, and trackStatus tells the download
    ' step whether this call owns it.
    If Datacubist.simplebim.Developer.Core.Application.Progress.IsRunning Then
      trackStatus = False
    Else
      trackStatus = True
      Datacubist.simplebim.Developer.Core.Application.Progress.Start(OtherEltarixAddinResources.TaskNameLogin, 100)
      Datacubist.simplebim.Developer.Core.Application.Progress.Info = OtherEltarixAddinResources.Connecting
      Datacubist.simplebim.Developer.Core.Application.Progress.Forward(10)
    End If


    If OptimiWebServiceAPI.TryLogin(_loginResults, _usernameInput.Text, _passwordInput.Text, appSettings) Then
      _loggedin = True
      ' The result of the upload and download is not checked; a successful login alone makes this
      ' method succeed.
      TryUploadToAndDownloadFromWebService(True, trackStatus)

      EnableResultButtons(True)

      success = True
    Else
      _loggedin = False
    End If

    ' On success the download step closes the progress. It is closed here when that step did not
    ' run or the login failed, but only if it was started here.
    If trackStatus AndAlso Datacubist.simplebim.Developer.Core.Application.Progress.IsRunning Then
      Datacubist.simplebim.Developer.Core.Application.Progress.Done()
    End If

    If success Then Return True

    ' On a failed login the result buttons are disabled and the function ends returning the
    ' default False.
    EnableResultButtons(False)
    _loggedin = False
  End Function


#End Region

End Class
