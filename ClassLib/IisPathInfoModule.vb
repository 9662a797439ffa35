Imports System.Collections.Specialized
Imports System.Reflection

Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>
  ''' The pages read the server variable PATH_INFO as IIS gives it, the page's own path (and any
  ''' path after it), e.g. to send a client from machine.aspx on to machinecc.aspx. Mono gives only
  ''' the path after the page, so this module (registered in web.config) sets IIS's value on each
  ''' request.
  ''' </summary>
  Public Class IisPathInfoModule
    Implements IHttpModule

    Public Sub Init(application As HttpApplication) Implements IHttpModule.Init
      AddHandler application.BeginRequest, Sub(sender As Object, e As EventArgs) SetPathInfo(CType(sender, HttpApplication).Request)
    End Sub

    Public Shared Sub SetPathInfo(request As HttpRequest)
      Dim variables As NameValueCollection = request.ServerVariables
      Dim pathInfo As String = request.FilePath & request.PathInfo
      If variables("PATH_INFO") = pathInfo Then Return
      Dim isReadOnly As PropertyInfo = GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic)
      isReadOnly.SetValue(variables, False)
      variables.Set("PATH_INFO", pathInfo)
      isReadOnly.SetValue(variables, True)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

  End Class

End Namespace
