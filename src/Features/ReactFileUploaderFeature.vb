' A web.config feature toggle named after this class, which passes enabled to the base as its
' default.
Imports ValvoVex.DMZ.Crosscutting

Namespace Features

    Public Class ReactFileUploaderFeature
        Inherits FeatureDiscoveryService.WebConfigFeatureToggle

        Private Const DefaultEnabled As Boolean = True

        Public Sub New()
            MyBase.New(NameOf(ReactFileUploaderFeature), DefaultEnabled)
        End Sub
    End Class
End Namespace
