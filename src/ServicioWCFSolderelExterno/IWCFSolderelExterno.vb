' Declares a WCF service contract through which the program calls a remote service. Each operation
' appears twice: once as a blocking method and once as a Task-returning method. Both copies carry
' the same Action and ReplyAction, so either one sends the same message exchange, and callers
' choose between them only by threading needs. Most operations take one request wrapper and return
' one response wrapper, while the rest take loose parameters, and several of those begin with a
' byte array named a. The interface holds no state, and every call goes through whatever channel
' or proxy is built on this contract.
Option Strict On
Option Explicit On


Namespace ServicioWCFSolderelExterno
    
    ''' <summary>
    ''' The ConfigurationName string is what an endpoint's contract setting in configuration must
    ''' match, so editing this string breaks any endpoint bound to it, while renaming the interface
    ''' alone does not.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServicioWCFSolderelExterno.IWCFSolderelExterno")>  _
    Public Interface IWCFSolderelExterno
        
        ''' <summary>
        ''' Because aa and aaAsync declare the same Action and ReplyAction, WCF treats them as one
        ''' operation, and their request and response types must stay identical for the pairing to
        ''' be accepted.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaResponse")>  _
        Function aa(ByVal request As aaRequest) As aaResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaResponse")>  _
        Function aaAsync(ByVal request As aaRequest) As System.Threading.Tasks.Task(Of aaResponse)
        
        ''' <summary>
        ''' The aaaRequest and aaaResponse wrappers define the message bodies for this operation, so
        ''' changing their members changes what goes on the wire and must be matched by the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aaa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaaResponse")>  _
        Function aaa(ByVal request As aaaRequest) As aaaResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aaa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaaResponse")>  _
        Function aaaAsync(ByVal request As aaaRequest) As System.Threading.Tasks.Task(Of aaaResponse)
        
        ''' <summary>
        ''' Like the other wrapped operations, aaaa passes one request object and gets one response
        ''' object back, and callers unpack any results from the response type's members.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aaaa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaaaResponse")>  _
        Function aaaa(ByVal request As aaaaRequest) As aaaaResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/aaaa", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/aaaaResponse")>  _
        Function aaaaAsync(ByVal request As aaaaRequest) As System.Threading.Tasks.Task(Of aaaaResponse)
        
        ''' <summary>
        ''' ObtieneHora takes no arguments and returns a Date directly rather than inside a response
        ''' wrapper, so the reply body holds only that single value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneHora", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneHoraResponse")>  _
        Function ObtieneHora() As Date
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneHora", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneHoraResponse")>  _
        Function ObtieneHoraAsync() As System.Threading.Tasks.Task(Of Date)
        
        ''' <summary>
        ''' ObtieneNRL follows the wrapper pattern, so its inputs and outputs are whatever
        ''' ObtieneNRLRequest and ObtieneNRLResponse declare.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneNRL", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneNRLResponse")>  _
        Function ObtieneNRL(ByVal request As ObtieneNRLRequest) As ObtieneNRLResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneNRL", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneNRLResponse")>  _
        Function ObtieneNRLAsync(ByVal request As ObtieneNRLRequest) As System.Threading.Tasks.Task(Of ObtieneNRLResponse)
        
        ''' <summary>
        ''' DesasignarPagoAnticipado still returns a response wrapper, so the caller waits for a
        ''' reply even though the name suggests an action rather than a query.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/DesasignarPagoAnticipado", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/DesasignarPagoAnticipadoResponse")>  _
        Function DesasignarPagoAnticipado(ByVal request As DesasignarPagoAnticipadoRequest) As DesasignarPagoAnticipadoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/DesasignarPagoAnticipado", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/DesasignarPagoAnticipadoResponse")>  _
        Function DesasignarPagoAnticipadoAsync(ByVal request As DesasignarPagoAnticipadoRequest) As System.Threading.Tasks.Task(Of DesasignarPagoAnticipadoResponse)
        
        ''' <summary>
        ''' ObtieneCertificadoG2 and ObtieneCertificadoRenovadoG2 are separate operations with
        ''' distinct Actions, so a request built for one cannot be sent through the other.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoG2", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoG2Response")>  _
        Function ObtieneCertificadoG2(ByVal request As ObtieneCertificadoG2Request) As ObtieneCertificadoG2Response
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoG2", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoG2Response")>  _
        Function ObtieneCertificadoG2Async(ByVal request As ObtieneCertificadoG2Request) As System.Threading.Tasks.Task(Of ObtieneCertificadoG2Response)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoRenovadoG2", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoRenovadoG2Response")>  _
        Function ObtieneCertificadoRenovadoG2(ByVal request As ObtieneCertificadoRenovadoG2Request) As ObtieneCertificadoRenovadoG2Response
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoRenovadoG2", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneCertificadoRenovadoG2Response")>  _
        Function ObtieneCertificadoRenovadoG2Async(ByVal request As ObtieneCertificadoRenovadoG2Request) As System.Threading.Tasks.Task(Of ObtieneCertificadoRenovadoG2Response)
        
        ''' <summary>
        ''' CompruebaPermisoRenovacion is a wrapped request-reply operation, and its answer arrives
        ''' only through the members of CompruebaPermisoRenovacionResponse.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/CompruebaPermisoRenovacion", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/CompruebaPermisoRenovacionResponse")>  _
        Function CompruebaPermisoRenovacion(ByVal request As CompruebaPermisoRenovacionRequest) As CompruebaPermisoRenovacionResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/CompruebaPermisoRenovacion", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/CompruebaPermisoRenovacionResponse")>  _
        Function CompruebaPermisoRenovacionAsync(ByVal request As CompruebaPermisoRenovacionRequest) As System.Threading.Tasks.Task(Of CompruebaPermisoRenovacionResponse)
        
        ''' <summary>
        ''' ComunicaExcepcion is a Sub, but it is not marked IsOneWay and it declares a ReplyAction,
        ''' so the call blocks until the empty reply arrives and a service fault surfaces to the
        ''' caller as an exception.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcion", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionResponse")>  _
        Sub ComunicaExcepcion(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String)
        
        ''' <summary>
        ''' The Async form returns a plain Task that completes when the empty reply arrives and
        ''' faults if the service returns a fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcion", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionResponse")>  _
        Function ComunicaExcepcionAsync(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' CapturaPantalla travels inline in the same message as the other arguments, so a large
        ''' array can exceed the binding's configured message size limits, and the call then fails.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionConCaptura", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionConCapturaResponse")>  _
        Sub ComunicaExcepcionConCaptura(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String, ByVal CapturaPantalla() As Byte)
        
        ''' <summary>
        ''' The sync and async forms of ComunicaExcepcionConCaptura share one Action, so their
        ''' parameter lists must stay in the same order with the same types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionConCaptura", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ComunicaExcepcionConCapturaResponse")>  _
        Function ComunicaExcepcionConCapturaAsync(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String, ByVal CapturaPantalla() As Byte) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' SHA256Fichero returns its String result directly with no response wrapper, so the reply
        ''' carries only that value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/SHA256Fichero", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/SHA256FicheroResponse")>  _
        Function SHA256Fichero(ByVal a() As Byte, ByVal CIFColegiado As String, ByVal Fichero As String) As String
        
        ''' <summary>
        ''' Awaiting SHA256FicheroAsync yields the same String that the blocking call would return.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/SHA256Fichero", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/SHA256FicheroResponse")>  _
        Function SHA256FicheroAsync(ByVal a() As Byte, ByVal CIFColegiado As String, ByVal Fichero As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' idColegiado is an Integer value type, so a value is always sent, while the String
        ''' parameters may be Nothing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/GuardaCP", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/GuardaCPResponse")>  _
        Sub GuardaCP(ByVal a() As Byte, ByVal CodigoPostal As String, ByVal CodigoMunicipio As String, ByVal DescripcionAdicional As String, ByVal idColegiado As Integer)
        
        ''' <summary>
        ''' GuardaCPAsync has the same parameter order as GuardaCP, and a mismatch between the two
        ''' would break the operation pairing.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/GuardaCP", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/GuardaCPResponse")>  _
        Function GuardaCPAsync(ByVal a() As Byte, ByVal CodigoPostal As String, ByVal CodigoMunicipio As String, ByVal DescripcionAdicional As String, ByVal idColegiado As Integer) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' FichContCert carries an entire byte array in one message, so its size is bounded by the
        ''' binding's configured quotas.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/GuardaCertCol", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/GuardaCertColResponse")>  _
        Sub GuardaCertCol(ByVal a() As Byte, ByVal FichContCert() As Byte)
        
        ''' <summary>
        ''' GuardaCertColAsync completes only after the reply for GuardaCertCol arrives, because the
        ''' operation is request-reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/GuardaCertCol", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/GuardaCertColResponse")>  _
        Function GuardaCertColAsync(ByVal a() As Byte, ByVal FichContCert() As Byte) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' ObtieneImportePagado returns its result inside ObtieneImportePagadoResponse, so callers
        ''' read it from that wrapper's members rather than from a direct return value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneImportePagado", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneImportePagadoResponse")>  _
        Function ObtieneImportePagado(ByVal request As ObtieneImportePagadoRequest) As ObtieneImportePagadoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IWCFSolderelExterno/ObtieneImportePagado", ReplyAction:="http://tempuri.org/IWCFSolderelExterno/ObtieneImportePagadoResponse")>  _
        Function ObtieneImportePagadoAsync(ByVal request As ObtieneImportePagadoRequest) As System.Threading.Tasks.Task(Of ObtieneImportePagadoResponse)
    End Interface
    
End Namespace
