' Stand-in for two attribute types of System.ServiceModel.Web that Mono's runtime lacks: a service
' type carrying either fails on every call with TypeLoadException. Compiled only when not building on
' Windows (App.vbproj), so that on IIS the real ones apply. Under Mono they do nothing: ?callback=
' gives plain JSON and nothing is cached.
Namespace System.ServiceModel.Web
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class AspNetCacheProfileAttribute
        Inherits Attribute
        Public Sub New(cacheProfileName As String)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class JavascriptCallbackBehaviorAttribute
        Inherits Attribute
        Public Property UrlParameterName As String
    End Class
End Namespace
