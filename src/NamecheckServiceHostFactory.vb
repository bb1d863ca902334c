Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web
Imports System.Web

''' <summary>
''' Named by Namecheck.svc. It gives Namecheck one webHttp endpoint at the .svc address, one
''' instance per call, query values of type Byte() read as Base64, and faults that carry the
''' exception's message.
''' </summary>
Public Class NamecheckServiceHostFactory
    Inherits ServiceHostFactory

    Public Overrides Function CreateServiceHost(ByVal constructorString As String, ByVal baseAddresses As Uri()) As ServiceHostBase
        Dim host As New ServiceHost(GetType(Namecheck), baseAddresses)
        host.Description.Behaviors.Find(Of ServiceBehaviorAttribute)().InstanceContextMode = InstanceContextMode.PerCall
        host.AddServiceEndpoint(GetType(Namecheck), New WebHttpBinding(), "").Behaviors.Add(New NamecheckHttpBehavior)
        Return host
    End Function
End Class

Public Class NamecheckHttpBehavior
    Inherits WebHttpBehavior

    Public Overrides Sub ApplyDispatchBehavior(ByVal endpoint As ServiceEndpoint, ByVal endpointDispatcher As EndpointDispatcher)
        MyBase.ApplyDispatchBehavior(endpoint, endpointDispatcher)
        endpointDispatcher.DispatchRuntime.InstanceProvider = New NamecheckInstanceProvider
        endpointDispatcher.ChannelDispatcher.ErrorHandlers.Add(New NamecheckErrorHandler)
    End Sub

    Protected Overrides Function GetQueryStringConverter(ByVal operationDescription As OperationDescription) As QueryStringConverter
        Return New NamecheckQueryStringConverter
    End Function
End Class

Public Class NamecheckQueryStringConverter
    Inherits QueryStringConverter

    Public Overrides Function CanConvert(ByVal type As Type) As Boolean
        Return type Is GetType(Byte()) OrElse MyBase.CanConvert(type)
    End Function

    Public Overrides Function ConvertStringToValue(ByVal parameter As String, ByVal parameterType As Type) As Object
        Try
            If parameterType Is GetType(Byte()) Then Return Convert.FromBase64String(parameter)
            Return MyBase.ConvertStringToValue(parameter, parameterType)
        Catch ex As Exception
            ' Mono hands only a TargetInvocationException to the error handlers; any other error
            ' here ends the reply empty.
            Throw New Reflection.TargetInvocationException(New FormatException("Invalid value '" & parameter & "' for " & parameterType.Name, ex))
        End Try
    End Function
End Class

''' <summary>
''' Mono runs operations on its own threads, where HttpContext.Current is Nothing: a context for
''' the request is set before Namecheck's constructor reads the Application state. Its worker
''' request lets HostingEnvironment.MapPath resolve paths in the site.
''' </summary>
Public Class NamecheckInstanceProvider
    Implements IInstanceProvider

    Public Function GetInstance(ByVal instanceContext As InstanceContext, ByVal message As Message) As Object Implements IInstanceProvider.GetInstance
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("Namecheck.svc", message.Headers.To.Query.TrimStart("?"c), IO.TextWriter.Null))
        Return New Namecheck
    End Function

    Public Function GetInstance(ByVal instanceContext As InstanceContext) As Object Implements IInstanceProvider.GetInstance
        Return GetInstance(instanceContext, OperationContext.Current.RequestContext.RequestMessage)
    End Function

    Public Sub ReleaseInstance(ByVal instanceContext As InstanceContext, ByVal instance As Object) Implements IInstanceProvider.ReleaseInstance
    End Sub
End Class

Public Class NamecheckErrorHandler
    Implements IErrorHandler

    Public Function HandleError(ByVal [error] As Exception) As Boolean Implements IErrorHandler.HandleError
        Return True
    End Function

    Public Sub ProvideFault(ByVal [error] As Exception, ByVal version As MessageVersion, ByRef fault As Message) Implements IErrorHandler.ProvideFault
        fault = Message.CreateMessage(version, New FaultCode("Receiver", "urn:namecheck"), [error].Message, Nothing)
    End Sub
End Class
