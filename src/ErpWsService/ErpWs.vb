' Declares the client-side WCF contract for one SOAP operation, which sends an EnviaRecebeDados
' request message and receives an EnviaRecebeDadosResponse, callable blocking or as a Task.
Option Strict On
Option Explicit On


Namespace ErpWsService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://ws.erpvendor.example/", ConfigurationName:="ErpWsService.ErpWs")>  _
    Public Interface ErpWs
        
        ''' <summary>
        ''' The empty Action sends an empty SOAP action header, and ReplyAction "*" accepts any
        ''' reply action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="", ReplyAction:="*")>  _
        Function EnviaRecebeDados(ByVal request As EnviaRecebeDados) As EnviaRecebeDadosResponse
        
        ''' <summary>
        ''' WCF pairs this Async-suffixed method with the synchronous one as the same operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="", ReplyAction:="*")>  _
        Function EnviaRecebeDadosAsync(ByVal request As EnviaRecebeDados) As System.Threading.Tasks.Task(Of EnviaRecebeDadosResponse)
    End Interface
    
End Namespace
