''' <summary>
''' Defines an enum of material result statuses and a structure grouping URLs, a manual-load flag
''' and error messages.
''' </summary>
Friend Enum MaterialResultStatus
    ''' <summary>
    ''' Being zero, Unknown is the value of any unassigned MaterialResultStatus.
    ''' </summary>
    Unknown = 0
    Success = 1
    Unidentified = 2
    Ignored = 3
End Enum

''' <summary>
''' Assigning this structure copies every field.
''' </summary>
Friend Structure OneClickSettings
    Friend helpUrl As String
    Friend postUrl As String
    Friend commitUrl As String
    Friend loginUrl As String
    Friend getUrl As String
    Friend errorUrl As String
    Friend failedLoginUrl As String
    Friend noLicenseUrl As String
    Friend loadManually As Boolean
    Friend errorMessage As String
    Friend errorMessageLogin As String
    Friend materialDetailsUrl As String
End Structure
