Option Strict On
Option Explicit On


Namespace ErpWsService
    
    <System.ServiceModel.MessageContractAttribute(WrapperName:="EnviaRecebeDados", WrapperNamespace:="http://ws.erpvendor.example/", IsWrapped:=True)>  _
    Partial Public Class EnviaRecebeDados
        
        ''' <summary>
        ''' The Order values 0 to 3 fix the element order licenca, idEmpresa, nomeServico, conteudo
        ''' inside the EnviaRecebeDados wrapper. The empty Namespace writes these child elements
        ''' unqualified, while only the wrapper carries the vendor namespace.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
        Public licenca As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=1)>  _
        Public idEmpresa As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=2)>  _
        Public nomeServico As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=3)>  _
        Public conteudo As String
    End Class
    
    <System.ServiceModel.MessageContractAttribute(IsWrapped:=False)>  _
    Partial Public Class EnviaRecebeDadosResponse
        
        ''' <summary>
        ''' Because IsWrapped is False, this single body member is itself the
        ''' EnviaRecebeDadosResponse element in the vendor namespace, and its content is read
        ''' through the data contract of EnviaRecebeDadosResponseBody.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="EnviaRecebeDadosResponse", Namespace:="http://ws.erpvendor.example/", Order:=0)>  _
        Public Body As EnviaRecebeDadosResponseBody
    End Class
    
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="")>  _
    Partial Public Class EnviaRecebeDadosResponseBody
        
        ''' <summary>
        ''' The data contract namespace is empty, so the reply's return element is expected
        ''' unqualified. A reply without it leaves this field Nothing, since the member is not
        ''' marked required.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False, Order:=0)>  _
        Public [return] As String
    End Class
    
    Partial Public Class ErpWsClient
        Inherits System.ServiceModel.ClientBase(Of ErpWs)
        Implements ErpWs
        
        ''' <summary>
        ''' This is the only constructor declared, so each caller builds the binding and endpoint
        ''' address itself instead of reading them from configuration.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Function EnviaRecebeDados(ByVal request As EnviaRecebeDados) As EnviaRecebeDadosResponse Implements ErpWs.EnviaRecebeDados
            ' Channel is the proxy that ClientBase creates for the ErpWs contract. The call blocks
            ' until the reply arrives, and a fault or transport failure comes back as an
            ' exception.
            Return MyBase.Channel.EnviaRecebeDados(request)
        End Function
        
        ''' <summary>
        ''' Mono's WCF does not take the Task form as the async form of EnviaRecebeDados, so the
        ''' synchronous call runs on a task.
        ''' </summary>
        Function EnviaRecebeDadosAsync(ByVal request As EnviaRecebeDados) As System.Threading.Tasks.Task(Of EnviaRecebeDadosResponse) Implements ErpWs.EnviaRecebeDadosAsync
            ' Task.Run moves the blocking call to a thread-pool thread. An exception from it is
            ' stored in the task and surfaces on Await, or wrapped in an AggregateException when
            ' Result is read.
            Return System.Threading.Tasks.Task.Run(Function() EnviaRecebeDados(request))
        End Function
        
        ''' <summary>
        ''' Copies the four arguments into a new request in contract order and uses the task-based
        ''' path above, so callers never build EnviaRecebeDados themselves.
        ''' </summary>
        Public Function EnviaRecebeDadosAsync(ByVal licenca As String, ByVal idEmpresa As String, ByVal nomeServico As String, ByVal conteudo As String) As System.Threading.Tasks.Task(Of EnviaRecebeDadosResponse)
            Dim inValue As New EnviaRecebeDados()
            inValue.licenca = licenca
            inValue.idEmpresa = idEmpresa
            inValue.nomeServico = nomeServico
            inValue.conteudo = conteudo
            Return EnviaRecebeDadosAsync(inValue)
        End Function
    End Class
End Namespace
