Imports System.Reflection

Namespace WebServices

    Partial Public Class NetSuiteService

        ''' <summary>
        ''' Under Mono the first web service client starts System.Web's runtime, which puts the web
        ''' configuration in place of the program's own: from then on ConfigurationManager.AppSettings
        ''' no longer reads the program's .config (the add-in's settings, the consumer key among them).
        ''' The runtime is started here, before the first client, and the program's configuration put
        ''' back. (.NET installs the web configuration only in a hosted web application.)
        ''' </summary>
        Shared Sub New()
            Dim field = GetType(Global.System.Configuration.ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim webRuntime = Type.GetType("System.Web.HttpRuntime, System.Web, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False)
            If field Is Nothing OrElse webRuntime Is Nothing Then Return
            Dim programConfiguration = field.GetValue(Nothing)
            Global.System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(webRuntime.TypeHandle)
            If field.GetValue(Nothing) IsNot programConfiguration Then
                GetType(Global.System.Configuration.ConfigurationManager).GetMethod("ChangeConfigurationSystem", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {programConfiguration})
            End If
        End Sub

    End Class
End Namespace
