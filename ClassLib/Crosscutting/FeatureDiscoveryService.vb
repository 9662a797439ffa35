Imports System.Configuration
Imports System.Reflection
Imports ValvoVex.DMZ.Crosscutting.Contracts

Namespace ValvoVex.DMZ.Crosscutting.Contracts

  ''' <summary>Reports the feature toggles found in the program's assemblies.</summary>
  Public Interface IFeatureDiscoveryService
    Function GetAllFeatures() As Dictionary(Of String, Boolean?)
  End Interface

End Namespace

Namespace ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService

  ''' <summary>
  ''' A feature toggle: on or off by the web.config appSetting of its name, else its default.
  ''' </summary>
  Public MustInherit Class WebConfigFeatureToggle

    Public ReadOnly Property Name As String
    ''' <summary>
    ''' This is used when the appSetting is missing or is not a valid Boolean.
    ''' </summary>
    Private ReadOnly m_defaultEnabled As Boolean

    Protected Sub New(name As String, defaultEnabled As Boolean)
      Me.Name = name
      m_defaultEnabled = defaultEnabled
    End Sub

    Public ReadOnly Property Enabled As Boolean?
      Get
        Dim configured As String = ConfigurationManager.AppSettings(Name)
        Dim value As Boolean
        ' TryParse accepts "true" or "false" in any letter case. A value such as "1" or "yes"
        ' falls back to the default.
        If configured IsNot Nothing AndAlso Boolean.TryParse(configured, value) Then Return value
        Return m_defaultEnabled
      End Get
    End Property

  End Class

  ''' <summary>Finds the feature toggles in assemblies (ParseAssembly) and reports them.</summary>
  Public Class FeatureDiscoveryService
    Implements IFeatureDiscoveryService

    ''' <summary>
    ''' This is shared by every instance and thread and keyed by toggle name. Each access holds
    ''' SyncLock on the dictionary itself.
    ''' </summary>
    Private Shared ReadOnly m_toggles As New Dictionary(Of String, WebConfigFeatureToggle)

    Public Shared ReadOnly Property Instance As IFeatureDiscoveryService = New FeatureDiscoveryService()

    ''' <summary>Registers every concrete WebConfigFeatureToggle class of the assembly.</summary>
    Public Shared Sub ParseAssembly(featureAssembly As Assembly)
      Dim found As Integer = 0
      For Each candidate As Type In featureAssembly.GetTypes()
        ' Only non-abstract toggle types with a public parameterless constructor can be created
        ' here; other types are skipped without error.
        If GetType(WebConfigFeatureToggle).IsAssignableFrom(candidate) AndAlso Not candidate.IsAbstract AndAlso candidate.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
          Dim toggle As WebConfigFeatureToggle = CType(Activator.CreateInstance(candidate), WebConfigFeatureToggle)
          SyncLock m_toggles
            ' Assigning through the indexer means a toggle with a Name already present, or a
            ' second parse of the same assembly, replaces the earlier entry instead of throwing.
            m_toggles(toggle.Name) = toggle
          End SyncLock
          found += 1
        End If
      Next
      ' The count includes toggles that replaced an entry of the same name.
      Call New ClassLib.SILDebug().Log(30, "FeatureDiscoveryService: parsed assembly " & featureAssembly.GetName().Name & ", " & found & " feature toggle(s)")
    End Sub

    Public Function GetAllFeatures() As Dictionary(Of String, Boolean?) Implements IFeatureDiscoveryService.GetAllFeatures
      Dim result As New Dictionary(Of String, Boolean?)
      SyncLock m_toggles
        ' Enabled is read now, so the result reflects the current appSettings rather than the
        ' values at registration.
        For Each toggle As WebConfigFeatureToggle In m_toggles.Values
          result(toggle.Name) = toggle.Enabled
        Next
      End SyncLock
      Return result
    End Function

  End Class

End Namespace
