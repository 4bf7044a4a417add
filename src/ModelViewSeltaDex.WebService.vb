' Handles the web-service side of the editor: uploading a model, fetching and importing results,
' reading service settings and toggling the result ribbon buttons. Both upload paths point the
' shared OptimiWebServiceAPI at URLs from a OneClickSettings value, send a fixed set of request
' fields with the stored _loginResults, and return whether the model was added. The download
' variant also needs _loggedin to be set. After a successful upload it fetches results into a
' local Excel file, imports them through ImportResultsFromExcel, then deletes that file. Settings
' come from imxSettings.ini in the application directory, and a file-dialog import is the manual
' way to load results.
Imports Datacubist.Extensions
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.Resources
Imports Datacubist.simplebim.Developer.Desktop
Imports Datacubist.simplebim.Developer.Desktop.Ribbon
Imports Datacubist.simplebim.Editor.Core
Imports Datacubist.simplebim.Editor.Core.Common
Imports Datacubist.simplebim.Editor.Core.Template
Imports Datacubist.simplebim.Editor.Desktop.Common
Imports Infragistics.Documents.Excel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Partial Public Class ModelViewSeltaDex
    Inherits Datacubist.simplebim.Editor.Desktop.Modules.Basic.ModelViewEditorBase

#Region "Ribbon"

    ''' <summary>
    ''' Switches all result-related ribbon buttons on or off together. Each button is checked for
    ''' Nothing, so the call is harmless when the ribbon has not created that button.
    ''' </summary>
    Private Sub EnableResultButtons(enable As Boolean)
        If _buttonPublishResults IsNot Nothing Then _
            _buttonPublishResults.Enabled = enable

        If _buttonVisualize IsNot Nothing Then _buttonVisualize.Enabled = enable
        If _buttonSelectImpact IsNot Nothing Then _buttonSelectImpact.Enabled = enable
        If _buttonSelectIntensity IsNot Nothing Then _buttonSelectIntensity.Enabled = enable
        If _buttonSelectStatus IsNot Nothing Then _buttonSelectStatus.Enabled = enable
        If _buttonMaterialDetails IsNot Nothing Then _buttonMaterialDetails.Enabled = enable
    End Sub

#End Region
    ''' <summary>
    ''' Sends the model without checking _loggedin and without fetching results. The outcome and
    ''' returnValue come straight from TryAddModel, which also receives the settings and
    ''' _loginResults.
    ''' </summary>
    Private Function TryUploadToWebServiceDirect(settings As OneClickSettings, fileFullPath As String, fileFullPathResults As String, fileName As String, fileToken As String, ByRef returnValue As String) As Boolean
        Dim requestDataMain As NameValueCollection
        Dim added As Boolean
        ' These URLs are stored on OptimiWebServiceAPI itself rather than passed per call, so they
        ' must be set before TryAddModel and stay in effect for later calls.
        OptimiWebServiceAPI.ApiUrlBase = settings.postUrl
        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl
        added = False
        requestDataMain = New NameValueCollection()
        Dim loginId = "UserLogin"
        ' The request always carries LoginId "UserLogin", ProjectName "RevitModel" and
        ' AggregateListName "RevitModels"; only the file token changes per upload.
        requestDataMain.Add("FileToken", fileToken)
        requestDataMain.Add("LoginId", loginId)
        requestDataMain.Add("ProjectName", "RevitModel")
        requestDataMain.Add("AggregateListName", "RevitModels")
        added = OptimiWebServiceAPI.TryAddModel(requestDataMain, fileFullPath, fileName, "LoadBalancerAssemblyName", "LoadBalancerTypeName", _loginResults, _
                                                       settings, returnValue)

        Return added
    End Function
    ''' <summary>
    ''' Uploads the model and, if that succeeds, pulls the results back and imports them. The return
    ''' value reflects only the upload, so True does not mean results were received or imported.
    ''' </summary>
    Private Function TryUploadToWebServiceDirectWithDownload(settings As OneClickSettings, fileFullPath As String, fileFullPathResults As String, fileName As String, fileToken As String, login As Boolean, trackProgressLogin As Boolean, ByRef returnValue As String) As Boolean
        Dim trackProgress As Boolean
        Dim requestDataMain As NameValueCollection
        Dim loginId As String
        Dim added As Boolean

        OptimiWebServiceAPI.ApiUrlBase = settings.postUrl
        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl
        added = False
        ' Decides who owns the progress bar. With login the caller chooses through
        ' trackProgressLogin. If another operation's progress is already running it is left alone,
        ' so this method never calls Done on someone else's bar. Otherwise this method starts its
        ' own bar of 100 steps.
        If login Then
            trackProgress = trackProgressLogin
        ElseIf Datacubist.simplebim.Developer.Core.Application.Progress.IsRunning Then
            trackProgress = False
        Else
            trackProgress = True
            Datacubist.simplebim.Developer.Core.Application.Progress.Start("Publishing model", 100)
            Datacubist.simplebim.Developer.Core.Application.Progress.Forward(10)
        End If

        ' When not logged in, nothing is sent and False is returned, but a progress bar started
        ' above is still closed further down.
        If _loggedin Then
            requestDataMain = New NameValueCollection()

            loginId = "UserLogin"
            requestDataMain.Add("FileToken", fileToken)
            requestDataMain.Add("LoginId", loginId)
            requestDataMain.Add("ProjectName", "RevitModel")
            requestDataMain.Add("AggregateListName", "RevitModels")
            ' On an owned bar the steps run 10 at start, +20 before upload and +10 before results,
            ' reaching 40 by the time TryGetResults gets trackProgress and can advance the bar
            ' further.
            If trackProgress Then
                Datacubist.simplebim.Developer.Core.Application.Progress.Info = "Uploading model"
                Datacubist.simplebim.Developer.Core.Application.Progress.Forward(20)
            End If
            added = OptimiWebServiceAPI.TryAddModel(requestDataMain, fileFullPath, fileName, "LoadBalancerAssemblyName", "LoadBalancerTypeName", _loginResults, _
                                                           settings, returnValue)
            If added Then

                Dim returnCode As Integer
                Dim resultsStatus As Boolean
                resultsStatus = False
                returnCode = Integer.MinValue
                If trackProgress Then
                    Datacubist.simplebim.Developer.Core.Application.Progress.Forward(10)
                    Datacubist.simplebim.Developer.Core.Application.Progress.Info = "Receiving results"
                End If
                ' TryGetResults writes the results to fileFullPathResults; that file is imported
                ' only when the call reports success.
                resultsStatus = OptimiWebServiceAPI.TryGetResults(settings, fileToken, loginId, fileFullPathResults, _loginResults, trackProgress, returnCode)
                If resultsStatus Then
                    ImportResultsFromExcel(fileFullPathResults)
                    ' The results file is temporary once imported. A failed delete, such as a
                    ' locked file, is ignored so it cannot turn a good upload into a failure.
                    Try
                        File.Delete(fileFullPathResults)
                    Catch ex As Exception
                    End Try
                End If

            End If
        End If

        ' Done is called only when tracking was chosen above, so a bar started here is closed
        ' whether or not the user was logged in or the upload worked.
        If trackProgress Then
            Datacubist.simplebim.Developer.Core.Application.Progress.Done()
        End If

        Return added
    End Function
    ''' <summary>
    ''' Returns False without touching the disk when create is False, and True at once if the folder
    ''' exists. Otherwise it creates the folder and reports whether it now exists. Exceptions from
    ''' CreateDirectory are not caught here.
    ''' </summary>
    Private Function CreateFolderIfMissing(folderPath As String, create As Boolean) As Boolean
        If Not create Then
            Return False
        End If
        Dim folder = New DirectoryInfo(folderPath)
        If Not folder.Exists Then
            Directory.CreateDirectory(folderPath)
        Else
            Return True
        End If
        ' A new DirectoryInfo is made because the first one's Exists value was read before the
        ' folder was created.
        folder = New DirectoryInfo(folderPath)
        Return folder.Exists
    End Function

    ''' <summary>
    ''' Opens the configured help address with the system's default handler for it.
    ''' </summary>
    Private Sub GoToWebSite()
        Dim settings As OneClickSettings
        ' Loading fails whenever any required setting is missing, not only helpUrl, so this
        ' message also appears when, say, loginUrl is absent.
        If Not TryLoadSeltaDexSettingsFromFile(settings) Then
            Messages.ShowError("Error", "Help url is not found!", Broker.Frame)
            Exit Sub
        End If

        Process.Start(settings.helpUrl)
    End Sub

    ''' <summary>
    ''' Reads three sections of imxSettings.ini into settings: "settings",
    ''' "settingsLoginFeatureCommunication" and "settingsWebLogin". Each key that is found is copied
    ''' at once, so settings may be partly filled even when False is returned. materialDetailsUrl
    ''' and loadManually are optional. Every other value read here must be present, and any
    ''' exception yields False.
    ''' </summary>
    Private Function TryLoadSeltaDexSettingsFromFile(ByRef settings As OneClickSettings) As Boolean
        Try
            Dim configuration As ModuleConfiguration
            Dim fileInfo As FileInfo
            Dim errorMessage As String
            Dim errorMessageLogin As String
            Dim errorUrl As String
            Dim postUrl As String
            Dim commitUrl As String
            Dim loginUrl As String
            Dim getUrl As String
            Dim failedLoginUrl As String
            Dim helpUrl As String
            Dim noLicensetUrl As String
            Dim manuallyLoad As String
            Dim materialDetailsUrl As String
            configuration = Nothing
            helpUrl = Nothing
            postUrl = Nothing
            commitUrl = Nothing
            getUrl = Nothing
            loginUrl = Nothing
            errorUrl = Nothing
            failedLoginUrl = Nothing
            noLicensetUrl = Nothing
            manuallyLoad = Nothing
            errorMessage = Nothing
            errorMessageLogin = Nothing
            materialDetailsUrl = Nothing

            ' The ini file is looked up beside the application executable, not in the current
            ' working directory.
            Dim folderPath As String = My.Application.Info.DirectoryPath + "\"
            fileInfo = New FileInfo(folderPath + "imxSettings.ini")
            configuration = New ModuleConfiguration()
            ' A section that cannot be read is skipped, leaving its keys unset, and the final
            ' check then fails unless every required value was found.
            If (Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settings", configuration)) Then
                If configuration.TryGetValue("helpUrl", helpUrl) Then
                    settings.helpUrl = helpUrl
                End If
            End If
            If Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settingsLoginFeatureCommunication", configuration) Then
                If configuration.TryGetValue("postUrl", postUrl) Then
                    settings.postUrl = postUrl
                End If

                If configuration.TryGetValue("getUrl", getUrl) Then
                    settings.getUrl = getUrl
                End If
                If configuration.TryGetValue("commitUrl", commitUrl) Then
                    settings.commitUrl = commitUrl
                End If
                If configuration.TryGetValue("loginUrl", loginUrl) Then
                    settings.loginUrl = loginUrl
                End If
                If configuration.TryGetValue("failedLoginUrl", failedLoginUrl) Then
                    settings.failedLoginUrl = failedLoginUrl
                End If
                If configuration.TryGetValue(("noLicenseUrl"), noLicensetUrl) Then
                    settings.noLicenseUrl = noLicensetUrl
                End If
                If configuration.TryGetValue(("materialDetailsUrl"), materialDetailsUrl) Then
                    settings.materialDetailsUrl = materialDetailsUrl
                End If

                If configuration.TryGetValue("loadManually", manuallyLoad) Then
                    ' The comparison ignores case, so "true" or "TRUE" gives True. Any other text,
                    ' such as "yes", gives False, and a missing key leaves loadManually unchanged.
                    If manuallyLoad.ToUpper = "TRUE" Then
                        settings.loadManually = True
                    Else
                        settings.loadManually = False
                    End If
                End If
            End If
            If Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settingsWebLogin", configuration) Then

                If configuration.TryGetValue("errorUrl", errorUrl) Then
                    settings.errorUrl = errorUrl
                End If

                If configuration.TryGetValue("errorMessage", errorMessage) Then
                    settings.errorMessage = errorMessage
                End If

                If configuration.TryGetValue("errorMessageLogin", errorMessageLogin) Then
                    settings.errorMessageLogin = errorMessageLogin
                End If
            End If

            ' helpUrl and noLicenseUrl are tested with IsNullOrEmpty, so a value of " " passes for
            ' them. The other required values use IsNullOrWhiteSpace, so " " as postUrl fails.
            If String.IsNullOrEmpty(helpUrl) OrElse String.IsNullOrWhiteSpace(postUrl) OrElse _
               String.IsNullOrWhiteSpace(commitUrl) OrElse String.IsNullOrWhiteSpace(loginUrl) OrElse _
               String.IsNullOrWhiteSpace(errorUrl) OrElse String.IsNullOrWhiteSpace(errorMessage) OrElse _
               String.IsNullOrWhiteSpace(getUrl) OrElse String.IsNullOrWhiteSpace(failedLoginUrl) OrElse _
               String.IsNullOrEmpty(noLicensetUrl) OrElse String.IsNullOrWhiteSpace(errorMessageLogin) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns the URL and message values through ByRef strings instead of a settings value. It
    ''' needs eight values and not failedLoginUrl or noLicenseUrl. Found values are written to the
    ''' parameters as they are read, so on failure some outputs may already have been changed.
    ''' </summary>
    Private Function TryLoadSeltaDexSettingsFromFile(ByRef helpUrl As String, ByRef postUrl As String, ByRef commitUrl As String, ByRef loginUrl As String, ByRef getUrl As String, ByRef errorUrl As String, ByRef errorMessage As String, ByRef errorMessageLogin As String) As Boolean
        Try
            Dim configuration As ModuleConfiguration
            Dim fileInfo As FileInfo
            Dim helpUrlValue As String
            Dim postUrlValue As String
            Dim commitUrlValue As String
            Dim getUrlValue As String
            Dim loginUrlValue As String
            Dim errorUrlValue As String
            Dim errorMessageValue As String
            Dim errorMessageLoginValue As String
            configuration = Nothing
            helpUrlValue = Nothing
            postUrlValue = Nothing
            commitUrlValue = Nothing
            getUrlValue = Nothing
            loginUrlValue = Nothing
            errorUrlValue = Nothing
            errorMessageValue = Nothing
            errorMessageLoginValue = Nothing
            Dim folderPath As String = My.Application.Info.DirectoryPath + "\"
            fileInfo = New FileInfo(folderPath + "imxSettings.ini")
            configuration = New ModuleConfiguration()
            If Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settings", configuration) Then
                If configuration.TryGetValue("helpUrl", helpUrlValue) Then
                    helpUrl = helpUrlValue
                End If
            End If
            If Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settingsLoginFeatureCommunication", configuration) Then

                If configuration.TryGetValue("postUrl", postUrlValue) Then
                    postUrl = postUrlValue
                End If
                If configuration.TryGetValue("getUrl", getUrlValue) Then
                    getUrl = getUrlValue
                End If
                If configuration.TryGetValue("commitUrl", commitUrlValue) Then
                    commitUrl = commitUrlValue
                End If
                If configuration.TryGetValue("loginUrl", loginUrlValue) Then
                    loginUrl = loginUrlValue
                End If
            End If
            If Tools.TryReadConfigurationFromIniFile(fileInfo.FullName, "settingsWebLogin", configuration) Then

                If configuration.TryGetValue("errorUrl", errorUrlValue) Then
                    errorUrl = errorUrlValue
                End If

                If configuration.TryGetValue("errorMessage", errorMessageValue) Then
                    errorMessage = errorMessageValue
                End If

                If configuration.TryGetValue("errorMessageLogin", errorMessageLoginValue) Then
                    errorMessageLogin = errorMessageLoginValue
                End If
            End If

            ' The check uses the local copies, so a value the caller already had in a ByRef
            ' parameter does not count as found.
            If Not String.IsNullOrEmpty(helpUrlValue) AndAlso Not String.IsNullOrWhiteSpace(postUrlValue) AndAlso _
               Not String.IsNullOrWhiteSpace(commitUrlValue) AndAlso Not String.IsNullOrWhiteSpace(loginUrlValue) AndAlso _
               Not String.IsNullOrWhiteSpace(errorUrlValue) AndAlso Not String.IsNullOrWhiteSpace(errorMessageValue) AndAlso _
               Not String.IsNullOrWhiteSpace(getUrlValue) AndAlso Not String.IsNullOrWhiteSpace(errorMessageLoginValue) Then
                helpUrl = helpUrlValue
                postUrl = postUrlValue
                getUrl = getUrlValue
                commitUrl = commitUrlValue
                loginUrl = loginUrlValue
                errorUrl = errorUrlValue
                errorMessage = errorMessageValue
                errorMessageLogin = errorMessageLoginValue
                Return True
            End If
        Catch ex As Exception
        End Try

        ' Reached both when a required value is missing and when an exception was swallowed, so
        ' callers cannot tell the two apart.
        Return False
    End Function

    ''' <summary>
    ''' Returns the integer version of the first template with identifier "IFC2x3". It gives -1 if
    ''' that version is not a whole number, for example "2.1", and -2 if no such template exists, so
    ''' any negative result means failure.
    ''' </summary>
    Private Function GetTemplateVersion() As Integer
        For Each item In TemplateEngine.Templates
            If (item.Value.Identifier = "IFC2x3") Then
                Dim version As Integer
                If Not Integer.TryParse(item.Value.Version, version) Then
                    Return -1
                End If
                Return version
            End If
        Next
        Return -2
    End Function

    ''' <summary>
    ''' Lets the user choose an Excel file and imports results from it through the path-based
    ''' overload. Cancelling the dialog leaves both the results and the button states untouched.
    ''' </summary>
    Private Sub ImportResultsFromExcel()
        Dim fileNameImported As String
        Dim openFileDialog As OpenFileDialog
        Dim title As String
        title = "Select file"
        openFileDialog = New OpenFileDialog()
        With openFileDialog
            .Title = title
            .FileName = String.Empty
            .DefaultExt = "xls"
            .Filter = "Excel files (*.xls;*.xlsx)|*.xls;*.xlsx"
            .FilterIndex = 0
            .Multiselect = False
        End With
        If openFileDialog.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If
        fileNameImported = openFileDialog.FileName
        ImportResultsFromExcel(fileNameImported)
        ' The result commands are turned on only after the chosen file has been imported.
        EnableResultButtons(True)
    End Sub
End Class
