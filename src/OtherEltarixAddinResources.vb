''' <summary>
''' Texts, file names and placeholders of the web service functions.
''' </summary>
Friend Class OtherEltarixAddinResources
    ''' <summary>
    ''' Both composite formats below, Filename_fullpath and TempFolder, are the same "{0}\{1}" join;
    ''' a folder and "cube_7.xls" give folder\cube_7.xls.
    ''' </summary>
    Friend Const AddonId As String = "e20b31b2-2dd8-4c2f-bb74-fcbd86f0efd8"
    Friend Const CannotLoadSettings As String = "The settings could not be loaded from imxSettings.ini."
    Friend Const Connecting As String = "Connecting..."
    Friend Const FailedToCreateFolder As String = "Failed to create the folder {0}."
    ''' <summary>
    ''' The {0} argument fills the name, so 7 gives cube_7.xls.
    ''' </summary>
    Friend Const Filename_cube As String = "cube_{0}.xls"
    Friend Const Filename_fullpath As String = "{0}\{1}"
    Friend Const ItemsFound As String = "{0} items found"
    Friend Const ProblemCreatingExcel As String = "Problem creating the Excel file: {0}"
    Friend Const ProblemUploadingExcel As String = "Problem uploading the Excel file: {0}"
    Friend Const TaskNameLogin As String = "Login"
    Friend Const TempFolder As String = "{0}\{1}"
    ''' <summary>
    ''' This is a named token rather than a numbered item, so String.Format would not fill it.
    ''' </summary>
    Friend Const template_packageid As String = "{packageid}"
End Class
