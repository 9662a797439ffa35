' STAND-IN for the OWIN packages Owin, Microsoft.Owin and Microsoft.Owin.Host.SystemWeb, which no
' registry here serves. Only the members this program uses: the app builder, the OwinStartup
' attribute, and the start-up module (registered in web.config) that finds the OwinStartup
' attributes when the application starts and calls the Configuration methods they name.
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

    Public ReadOnly Property StartupType As Type
    Public ReadOnly Property MethodName As String

    Public Sub New(startupType As Type)
      Me.New(startupType, "Configuration")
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

  ''' <summary>Runs every OwinStartup attribute's method once, when the application starts.</summary>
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
      Dim debug As New SILDebug()
      Dim app As New AppBuilder()
      For Each candidate As Assembly In AppDomain.CurrentDomain.GetAssemblies()
        If candidate.IsDynamic Then Continue For
        For Each startup As Global.Microsoft.Owin.OwinStartupAttribute In candidate.GetCustomAttributes(GetType(Global.Microsoft.Owin.OwinStartupAttribute), False)
          Dim method As MethodInfo = startup.StartupType.GetMethod(startup.MethodName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
          method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(startup.StartupType)), New Object() {app})
          debug.Log(30, "OWIN start-up: ran " & startup.StartupType.FullName & "." & startup.MethodName)
        Next
      Next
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
