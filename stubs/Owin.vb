' STAND-IN for the OWIN packages Owin, Microsoft.Owin and Microsoft.Owin.Host.SystemWeb, which no
' registry here serves. Only the members this program uses: the app builder, the OwinStartup
' attribute, and the start-up module (registered in web.config) that finds the OwinStartup
' attribute when the application starts and calls the Configuration method it names: the one
' whose friendly name the appSetting owin:appStartup gives, else the one with none. Two that fit
' conflict, and the start-up fails.
Imports System.Reflection
Imports ValvoVex.DMZ.ClassLib

Namespace Owin

  Public Interface IAppBuilder
    ReadOnly Property Properties As IDictionary(Of String, Object)
  End Interface

End Namespace

Namespace Microsoft.Owin

  <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
  Public NotInheritable Class OwinStartupAttribute
    Inherits Attribute

    Public ReadOnly Property FriendlyName As String = ""
    Public ReadOnly Property StartupType As Type
    Public ReadOnly Property MethodName As String = "Configuration"

    Public Sub New(friendlyName As String, startupType As Type)
      Me.FriendlyName = friendlyName
      Me.StartupType = startupType
    End Sub

    Public Sub New(startupType As Type, methodName As String)
      Me.StartupType = startupType
      Me.MethodName = methodName
    End Sub

  End Class

End Namespace

Namespace Microsoft.Owin.Host.SystemWeb

  Public Class OwinHttpHandler
  End Class

  ''' <summary>Runs the chosen OwinStartup attribute's method once, when the application starts.</summary>
  Public Class OwinHttpModule
    Implements IHttpModule

    Private Class AppBuilder
      Implements Global.Owin.IAppBuilder
      Public ReadOnly Property Properties As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements Global.Owin.IAppBuilder.Properties
    End Class

    Private Shared m_started As Boolean
    Private Shared ReadOnly m_lock As New Object()

    Public Sub Init(context As HttpApplication) Implements IHttpModule.Init
      SyncLock m_lock
        If m_started Then Return
        m_started = True
      End SyncLock
      Dim wanted As String = If(Configuration.ConfigurationManager.AppSettings("owin:appStartup"), "")
      Dim chosen As Global.Microsoft.Owin.OwinStartupAttribute = Nothing
      For Each candidate As Assembly In AppDomain.CurrentDomain.GetAssemblies()
        If candidate.IsDynamic Then Continue For
        For Each startup As Global.Microsoft.Owin.OwinStartupAttribute In candidate.GetCustomAttributes(GetType(Global.Microsoft.Owin.OwinStartupAttribute), False)
          If Not String.Equals(startup.FriendlyName, wanted, StringComparison.OrdinalIgnoreCase) Then Continue For
          If chosen IsNot Nothing Then Throw New InvalidOperationException("The discovered OWIN startup type " & startup.StartupType.FullName & " conflicts with " & chosen.StartupType.FullName & ".")
          chosen = startup
        Next
      Next
      If chosen Is Nothing Then Return
      Dim method As MethodInfo = chosen.StartupType.GetMethod(chosen.MethodName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
      method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(chosen.StartupType)), New Object() {New AppBuilder()})
      Call New SILDebug().Log(30, "OWIN start-up: ran " & chosen.StartupType.FullName & "." & chosen.MethodName)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

  End Class

End Namespace

Namespace ValvoVex.DMZ.WebApi

  ''' <summary>STAND-IN for the maker's Web API start-up: it only records that it ran.</summary>
  Public Class Startup
    Public Sub Configuration(app As Global.Owin.IAppBuilder)
      app.Properties("ValvoVex.DMZ.WebApi") = "configured"
    End Sub
  End Class

End Namespace
