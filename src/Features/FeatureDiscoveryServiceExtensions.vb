' Extension methods on IFeatureDiscoveryService that turn its name-to-flag dictionary into an XML
' fragment or a single yes/no answer. Both call GetAllFeatures afresh on every call, so nothing is
' cached here.
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports ValvoVex.DMZ.Crosscutting.Contracts

Namespace Features
    Module FeatureDiscoveryServiceExtensions
        <Extension>
        Function GetAllFeaturesXml(this As IFeatureDiscoveryService, Optional contextDoc As XmlDocument = Nothing) As XmlElement
            ' Passing a document lets the returned element be appended to that document directly.
            If contextDoc Is Nothing Then
                contextDoc = New XmlDocument()
            End If
            Dim featureDict As Dictionary(Of String, Boolean?) = this.GetAllFeatures()
            Dim featureRoot = contextDoc.CreateElement("Features")
            For Each featureKey In featureDict.Keys
                Dim featureElement = contextDoc.CreateElement("Feature")
                featureElement.SetAttribute("name", featureKey)
                ' If treats a Nothing flag as false, so a feature with an unknown state is written
                ' with enabled 0 rather than left out.
                featureElement.SetAttribute("enabled", If(featureDict(featureKey), "1", "0"))
                featureRoot.AppendChild(featureElement)
            Next
            Return featureRoot
        End Function

        ''' <summary>
        ''' Checks a feature on or off, or just if simply contained in the list if isEnabled isn't specified
        ''' </summary>
        <Extension>
        Function HasFeature(this as IFeatureDiscoveryService, featureName As String, Optional isEnabled As Boolean? = Nothing) As Boolean
            Dim allFeatures = this.GetAllFeatures()
            If allFeatures.ContainsKey(featureName) Then
                If Not isEnabled.HasValue Then
                ' We're just checking basic presence
                    Return True
                End If
                ' With isEnabled given, the stored flag must equal it, so a missing feature never
                ' matches either True or False.
                Return allFeatures(featureName) = isEnabled
            End If
            Return False
        End Function
    End Module
End Namespace
