' Two plain holders pair a provider with a cloud account ID; the second also carries a folder.
Imports ElbeVex.Core

Public Class CloudProviderPreparationResult
    Public Property Provider As ProviderType
    Public Property CloudAccountId As String = String.Empty
End Class

Public Class CloudDestinationWorkflowResult
    Public Property Provider As ProviderType
    Public Property CloudAccountId As String = String.Empty
    ''' <summary>
    ''' Has no default, so it stays Nothing until assigned, unlike the empty-string account ID.
    ''' </summary>
    Public Property Folder As CloudFolder
End Class
