' Stand-in for what IIS and .NET Framework give a WCF REST site and Mono 6.8 does not (see README):
' the .svc files name MonoWebServiceHostFactory, which is WebServiceHostFactory on IIS.
' (1) Mono's SvcHttpHandler calls CreateServiceHost(String, Uri()), which Mono's ServiceHostFactory
'     leaves unimplemented: the type is found here and handed to the (Type, Uri()) overload.
' (2) Mono ignores aspNetCompatibilityEnabled, so inside an operation HttpContext.Current is
'     Nothing: HttpContextFlowBehavior sets it around each call.
' (3) Mono's .svc handler lacks IRequiresSessionState, so the session is never loaded for .svc
'     requests: SvcSessionModule wraps that handler in one that carries the marker interface.
' (4) Mono's WCF reads every POST/PUT body with the request's content type, and an empty body
'     (no content type, or JSON) throws in its listener thread, ending the process: SvcSessionModule
'     marks a bodiless request as raw, which Mono does not parse.
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.SessionState

Public Class MonoWebServiceHostFactory
    Inherits WebServiceHostFactory

    Public Overrides Function CreateServiceHost(constructorString As String, baseAddresses As Uri()) As ServiceHostBase
        Dim t As Type = BuildManager.GetType(constructorString, True, False)
        Return CreateServiceHost(t, baseAddresses)
    End Function

    Protected Overrides Function CreateServiceHost(serviceType As Type, baseAddresses As Uri()) As ServiceHost
        Dim host = MyBase.CreateServiceHost(serviceType, baseAddresses)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then host.Description.Behaviors.Add(New HttpContextFlowBehavior())
        Return host
    End Function
End Class

Public Class HttpContextFlowBehavior
    Implements IServiceBehavior, ICallContextInitializer

    Public Sub AddBindingParameters(d As ServiceDescription, h As ServiceHostBase, e As ObjectModel.Collection(Of ServiceEndpoint), p As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
    End Sub

    Public Sub Validate(d As ServiceDescription, h As ServiceHostBase) Implements IServiceBehavior.Validate
    End Sub

    Public Sub ApplyDispatchBehavior(d As ServiceDescription, h As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        For Each cdb In h.ChannelDispatchers
            Dim cd = TryCast(cdb, ChannelDispatcher)
            If cd Is Nothing Then Continue For
            For Each ed In cd.Endpoints
                For Each op In ed.DispatchRuntime.Operations
                    op.CallContextInitializers.Add(Me)
                Next
            Next
        Next
    End Sub

    Public Function BeforeInvoke(ic As InstanceContext, ch As IClientChannel, msg As Message) As Object Implements ICallContextInitializer.BeforeInvoke
        Dim prev = HttpContext.Current
        Dim ctx = FindHttpContext()
        If ctx IsNot Nothing Then HttpContext.Current = ctx
        Return prev
    End Function

    Public Sub AfterInvoke(state As Object) Implements ICallContextInitializer.AfterInvoke
        HttpContext.Current = TryCast(state, HttpContext)
    End Sub

    Const BF As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ' Mono internals: OperationContext.Current.RequestContext is HttpRequestContext { context As AspNetHttpContextInfo { ctx As HttpContext } }
    Private Shared Function FindHttpContext() As HttpContext
        Dim oc = OperationContext.Current
        If oc Is Nothing OrElse oc.RequestContext Is Nothing Then Return Nothing
        Dim rc As Object = oc.RequestContext
        Dim f = rc.GetType().GetField("context", BF)
        Dim info = If(f Is Nothing, Nothing, f.GetValue(rc))
        If info Is Nothing Then Return Nothing
        Dim f2 = info.GetType().GetField("ctx", BF)
        Return If(f2 Is Nothing, Nothing, TryCast(f2.GetValue(info), HttpContext))
    End Function
End Class

Public Class SvcSessionModule
    Implements IHttpModule

    Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.PostMapRequestHandler, AddressOf OnPostMap
    End Sub

    Private Sub OnPostMap(sender As Object, e As EventArgs)
        Dim ctx = DirectCast(sender, HttpApplication).Context
        Dim h = ctx.Handler
        If h Is Nothing OrElse TypeOf h Is IRequiresSessionState Then Return
        If Not ctx.Request.CurrentExecutionFilePath.EndsWith(".svc", StringComparison.OrdinalIgnoreCase) Then Return
        If ctx.Request.ContentLength = 0 Then ctx.Request.ContentType = "application/octet-stream"
        ctx.Handler = New SessionHandlerWrapper(h)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class

Public Class SessionHandlerWrapper
    Implements IHttpHandler, IRequiresSessionState

    Private ReadOnly inner As IHttpHandler
    Public Sub New(inner As IHttpHandler)
        Me.inner = inner
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        inner.ProcessRequest(context)
    End Sub
End Class
