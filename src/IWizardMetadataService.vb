''' <summary>
''' Declares one lookup: the wizard metadata for a given user id.
''' </summary>
Public Interface IWizardMetadataService
    Function GetWizardMetadata(ByVal userId As String) As WizardMetadataDto
End Interface
