' Forwards calls to a remote WCF service and hands its replies back to the caller. The
' message-contract classes describe wrapped SOAP bodies for operations whose replies carry extra
' values beside the result. The client class, built on ClientBase, exposes each of those
' operations in three shapes. The first takes a request object and passes it straight to the
' channel. The second takes flat parameters, packs a request, sends it through the interface
' member and copies the response fields into ByRef arguments. The third returns a Task and takes
' only the request object, while operations with plain parameters forward their arguments to the
' channel unchanged.
Namespace ServicioWCFSolderelExterno
    
    ''' <summary>
    ''' Reply body of the renewal-permission check. Because IsWrapped is true, both members travel
    ''' as child elements inside one wrapper element named by WrapperName, so renaming the class
    ''' does not change the wire shape, but changing WrapperName or the namespace would stop replies
    ''' from matching.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="CompruebaPermisoRenovacionResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class CompruebaPermisoRenovacionResponse
        
        ''' <summary>
        ''' Order 0 puts the boolean result first inside the wrapper, and the flat
        ''' CompruebaPermisoRenovacion overload returns this value. Field names are the element
        ''' names on the wire, so a rename here breaks deserialization of replies.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public CompruebaPermisoRenovacionResult As Boolean
        
        ''' <summary>
        ''' Order 1 makes the service's error text the second element. The flat overload copies it
        ''' into the caller's ByRef MensajeError, replacing whatever the caller sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MensajeError As String
        
        ''' <summary>
        ''' The parameterless constructor leaves the fields at their type defaults (False and
        ''' Nothing) until message deserialization fills them.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Convenience constructor that sets both body members in one step; it applies no checks,
        ''' so Nothing is stored as given.
        ''' </summary>
        Public Sub New(ByVal CompruebaPermisoRenovacionResult As Boolean, ByVal MensajeError As String)
            MyBase.New
            Me.CompruebaPermisoRenovacionResult = CompruebaPermisoRenovacionResult
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request body for ObtieneImportePagado, wrapped in an element named after the operation
    ''' itself rather than a name ending in Request. Members are written in Order 0, 1, 2: the byte
    ''' array, the document id, then the payment id.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneImportePagado", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ObtieneImportePagadoRequest
        
        ''' <summary>
        ''' Byte array sent first in the body, as in every operation of this client; the flat
        ''' overloads pass it through untouched and never inspect it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public idDocumento As Integer
        
        ''' <summary>
        ''' The payment id is sent in the request and also comes back in
        ''' ObtieneImportePagadoResponse. This is how the flat overload gives its ByRef idPago both
        ''' an in and an out value.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public idPago As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal a() As Byte, ByVal idDocumento As Integer, ByVal idPago As Integer)
            MyBase.New
            Me.a = a
            Me.idDocumento = idDocumento
            Me.idPago = idPago
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply for ObtieneImportePagado. It carries a Double amount at Order 0 and the payment id at
    ''' Order 1 inside the ObtieneImportePagadoResponse wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneImportePagadoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class ObtieneImportePagadoResponse
        
        ''' <summary>
        ''' The amount the flat overload returns. It is a Double, so 0.0 is also the value left by
        ''' the parameterless constructor if nothing is assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public ObtieneImportePagadoResult As Double
        
        ''' <summary>
        ''' Echoed payment id. The flat overload writes it back into the caller's variable, so a
        ''' caller passing 7 that receives 12 here ends up holding 12.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public idPago As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ObtieneImportePagadoResult As Double, ByVal idPago As Integer)
            MyBase.New
            Me.ObtieneImportePagadoResult = ObtieneImportePagadoResult
            Me.idPago = idPago
        End Sub
    End Class
    
    ''' <summary>
    ''' Client proxy for the remote contract. Every call goes through MyBase.Channel, which
    ''' ClientBase creates from the endpoint chosen by the constructor. DebuggerStepThrough makes
    ''' the debugger step over these forwarding bodies. Under standard WCF behaviour, once the
    ''' channel faults the instance cannot be reused and a new client is needed.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class WCFSolderelExternoClient
        Inherits System.ServiceModel.ClientBase(Of PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno)
        Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno
        
        ''' <summary>
        ''' Reads the endpoint configured for IWCFSolderelExterno in the application configuration.
        ''' It throws InvalidOperationException when there is none or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks a named endpoint element from configuration, so the address and binding come
        ''' entirely from that entry.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses the named configuration entry for the binding but replaces its address with the
        ''' given string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration at all: the caller supplies both the binding and the address in
        ''' code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Request-object form, hidden from IntelliSense by the Advanced EditorBrowsable setting.
        ''' The flat overloads reach the service through this member, so it is the single point
        ''' where the request leaves the client.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function aa(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaRequest) As PelroNix.ServicioWCFSolderelExterno.aaResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aa
            Return MyBase.Channel.aa(request)
        End Function
        
        ''' <summary>
        ''' Flat form of aa. It copies every argument into a new aaRequest, sends it, then copies
        ''' MensajeError back from the response. The caller's current MensajeError is therefore also
        ''' transmitted, and on return it holds the service's value instead.
        ''' </summary>
        Public Function aa(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByRef MensajeError As String) As String
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.aaRequest = New PelroNix.ServicioWCFSolderelExterno.aaRequest()
            inValue.a = a
            inValue.u = u
            inValue.C = C
            inValue.V = V
            inValue.MensajeError = MensajeError
            ' Casting Me to the interface makes the call dispatch to the Implements member above,
            ' which forwards to the channel. Any communication exception propagates from here, so
            ' the ByRef assignments below never run and MensajeError keeps the caller's original
            ' value.
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.aaResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).aa(inValue)
            MensajeError = retVal.MensajeError
            ' Only the string result and MensajeError are taken from the response; the other
            ' response fields, if any, are dropped.
            Return retVal.aaResult
        End Function
        
        ''' <summary>
        ''' The Task form has no flat overload. Async callers must fill aaRequest themselves and
        ''' read MensajeError from the completed aaResponse.
        ''' </summary>
        Public Function aaAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.aaResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aaAsync
            Return MyBase.Channel.aaAsync(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function aaa(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaaRequest) As PelroNix.ServicioWCFSolderelExterno.aaaResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aaa
            Return MyBase.Channel.aaa(request)
        End Function
        
        ''' <summary>
        ''' Same pattern as aa, with an extra nullable integer iU that is both sent and returned. A
        ''' caller can pass Nothing and read the service's value from iU afterwards.
        ''' </summary>
        Public Function aaa(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByRef iU As System.Nullable(Of Integer), ByRef MensajeError As String) As String
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.aaaRequest = New PelroNix.ServicioWCFSolderelExterno.aaaRequest()
            inValue.a = a
            inValue.u = u
            inValue.C = C
            inValue.V = V
            inValue.iU = iU
            inValue.MensajeError = MensajeError
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.aaaResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).aaa(inValue)
            ' iU is overwritten before MensajeError, and both are assigned only after the call
            ' returns normally.
            iU = retVal.iU
            MensajeError = retVal.MensajeError
            Return retVal.aaaResult
        End Function
        
        Public Function aaaAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaaRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.aaaResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aaaAsync
            Return MyBase.Channel.aaaAsync(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function aaaa(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaaaRequest) As PelroNix.ServicioWCFSolderelExterno.aaaaResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aaaa
            Return MyBase.Channel.aaaa(request)
        End Function
        
        ''' <summary>
        ''' The parameter list matches aaa exactly, including the nullable iU and MensajeError round
        ''' trips, but it builds an aaaaRequest and goes through the separate aaaa operation.
        ''' </summary>
        Public Function aaaa(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByRef iU As System.Nullable(Of Integer), ByRef MensajeError As String) As String
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.aaaaRequest = New PelroNix.ServicioWCFSolderelExterno.aaaaRequest()
            inValue.a = a
            inValue.u = u
            inValue.C = C
            inValue.V = V
            inValue.iU = iU
            inValue.MensajeError = MensajeError
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.aaaaResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).aaaa(inValue)
            iU = retVal.iU
            MensajeError = retVal.MensajeError
            Return retVal.aaaaResult
        End Function
        
        Public Function aaaaAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.aaaaRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.aaaaResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.aaaaAsync
            Return MyBase.Channel.aaaaAsync(request)
        End Function
        
        ''' <summary>
        ''' Operations with plain parameters need no message contract. The return value comes
        ''' straight from the channel as a Date.
        ''' </summary>
        Public Function ObtieneHora() As Date Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneHora
            Return MyBase.Channel.ObtieneHora
        End Function
        
        ''' <summary>
        ''' Task-returning form of the same parameterless call, with no extra packing.
        ''' </summary>
        Public Function ObtieneHoraAsync() As System.Threading.Tasks.Task(Of Date) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneHoraAsync
            Return MyBase.Channel.ObtieneHoraAsync
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ObtieneNRL(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneNRLRequest) As PelroNix.ServicioWCFSolderelExterno.ObtieneNRLResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneNRL
            Return MyBase.Channel.ObtieneNRL(request)
        End Function
        
        ''' <summary>
        ''' Flat form of ObtieneNRL. Six inputs plus the current MensajeError go into the request,
        ''' and the string result and the new MensajeError come back. ImportePagoAnticipado is a
        ''' Double, so amounts are sent as binary floating point.
        ''' </summary>
        Public Function ObtieneNRL(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NumeroInstalacion As String, ByVal idDocumento As Integer, ByVal ReferenciaPagoAnticipado As String, ByVal ImportePagoAnticipado As Double, ByRef MensajeError As String) As String
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.ObtieneNRLRequest = New PelroNix.ServicioWCFSolderelExterno.ObtieneNRLRequest()
            inValue.a = a
            inValue.idColegiado = idColegiado
            inValue.NumeroInstalacion = NumeroInstalacion
            inValue.idDocumento = idDocumento
            inValue.ReferenciaPagoAnticipado = ReferenciaPagoAnticipado
            inValue.ImportePagoAnticipado = ImportePagoAnticipado
            inValue.MensajeError = MensajeError
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.ObtieneNRLResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).ObtieneNRL(inValue)
            ' Replaces the caller's MensajeError with the service's value, which may be Nothing if
            ' the reply carries none.
            MensajeError = retVal.MensajeError
            Return retVal.ObtieneNRLResult
        End Function
        
        Public Function ObtieneNRLAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneNRLRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.ObtieneNRLResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneNRLAsync
            Return MyBase.Channel.ObtieneNRLAsync(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function DesasignarPagoAnticipado(ByVal request As PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoRequest) As PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.DesasignarPagoAnticipado
            Return MyBase.Channel.DesasignarPagoAnticipado(request)
        End Function
        
        ''' <summary>
        ''' Declared as a Sub, so the service's reply is reduced to MensajeError alone. Callers
        ''' learn about problems only through that ByRef string or through an exception.
        ''' </summary>
        Public Sub DesasignarPagoAnticipado(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NRL As String, ByVal ReferenciaPagoAnticipado As String, ByVal ImportePagoAnticipado As Double, ByRef MensajeError As String)
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoRequest = New PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoRequest()
            inValue.a = a
            inValue.idColegiado = idColegiado
            inValue.NRL = NRL
            inValue.ReferenciaPagoAnticipado = ReferenciaPagoAnticipado
            inValue.ImportePagoAnticipado = ImportePagoAnticipado
            inValue.MensajeError = MensajeError
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).DesasignarPagoAnticipado(inValue)
            ' This is the only output of the flat form, and it is assigned after a successful
            ' round trip.
            MensajeError = retVal.MensajeError
        End Sub
        
        Public Function DesasignarPagoAnticipadoAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.DesasignarPagoAnticipadoResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.DesasignarPagoAnticipadoAsync
            Return MyBase.Channel.DesasignarPagoAnticipadoAsync(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ObtieneCertificadoG2(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Request) As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Response Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneCertificadoG2
            Return MyBase.Channel.ObtieneCertificadoG2(request)
        End Function
        
        ''' <summary>
        ''' Flat form of ObtieneCertificadoG2. CRC and MensajeError are ByRef and round trip, while
        ''' OtrosParametros is ByVal and only sent. The returned byte array is the response's main
        ''' result.
        ''' </summary>
        Public Function ObtieneCertificadoG2(ByVal a() As Byte, ByVal Instalacion As String, ByVal Contraseña As String, ByVal NumeroColegiado As String, ByVal Precertificado() As Byte, ByVal CRCPrecertificado As String, ByRef CRC As String, ByRef MensajeError As String, ByVal OtrosParametros() As String) As Byte()
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Request = New PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Request()
            inValue.a = a
            inValue.Instalacion = Instalacion
            inValue.Contraseña = Contraseña
            inValue.NumeroColegiado = NumeroColegiado
            inValue.Precertificado = Precertificado
            inValue.CRCPrecertificado = CRCPrecertificado
            ' The caller's current CRC is transmitted too, so whatever is in the variable before
            ' the call reaches the service.
            inValue.CRC = CRC
            inValue.MensajeError = MensajeError
            inValue.OtrosParametros = OtrosParametros
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Response = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).ObtieneCertificadoG2(inValue)
            ' CRC is overwritten with the reply's value before MensajeError, and the byte-array
            ' result is returned last.
            CRC = retVal.CRC
            MensajeError = retVal.MensajeError
            Return retVal.ObtieneCertificadoG2Result
        End Function
        
        Public Function ObtieneCertificadoG2Async(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Request) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoG2Response) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneCertificadoG2Async
            Return MyBase.Channel.ObtieneCertificadoG2Async(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ObtieneCertificadoRenovadoG2(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Request) As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Response Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneCertificadoRenovadoG2
            Return MyBase.Channel.ObtieneCertificadoRenovadoG2(request)
        End Function
        
        ''' <summary>
        ''' Mirrors ObtieneCertificadoG2 with Renovacion in place of Precertificado and an added
        ''' Exigir90DiasMinimo flag. The flag is passed through unchanged, and its effect is decided
        ''' by the service.
        ''' </summary>
        Public Function ObtieneCertificadoRenovadoG2(ByVal a() As Byte, ByVal Instalacion As String, ByVal Contraseña As String, ByVal NumeroColegiado As String, ByVal Renovacion() As Byte, ByVal CRCPrecertificado As String, ByRef CRC As String, ByRef MensajeError As String, ByVal OtrosParametros() As String, ByVal Exigir90DiasMinimo As Boolean) As Byte()
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Request = New PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Request()
            inValue.a = a
            inValue.Instalacion = Instalacion
            inValue.Contraseña = Contraseña
            inValue.NumeroColegiado = NumeroColegiado
            inValue.Renovacion = Renovacion
            inValue.CRCPrecertificado = CRCPrecertificado
            inValue.CRC = CRC
            inValue.MensajeError = MensajeError
            inValue.OtrosParametros = OtrosParametros
            ' The flag is the last request field set before sending, and its wire position is
            ' fixed by the request class, not by this assignment order.
            inValue.Exigir90DiasMinimo = Exigir90DiasMinimo
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Response = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).ObtieneCertificadoRenovadoG2(inValue)
            CRC = retVal.CRC
            MensajeError = retVal.MensajeError
            Return retVal.ObtieneCertificadoRenovadoG2Result
        End Function
        
        Public Function ObtieneCertificadoRenovadoG2Async(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Request) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.ObtieneCertificadoRenovadoG2Response) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneCertificadoRenovadoG2Async
            Return MyBase.Channel.ObtieneCertificadoRenovadoG2Async(request)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CompruebaPermisoRenovacion(ByVal request As PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionRequest) As PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.CompruebaPermisoRenovacion
            Return MyBase.Channel.CompruebaPermisoRenovacion(request)
        End Function
        
        ''' <summary>
        ''' Returns the boolean from CompruebaPermisoRenovacionResponse and hands back its
        ''' MensajeError. A False result can thus be read together with the error text the service
        ''' supplied.
        ''' </summary>
        Public Function CompruebaPermisoRenovacion(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal CERT_ID As String, ByRef MensajeError As String, ByVal OtrosParametros() As String, ByVal Exigir90DiasMinimo As Boolean) As Boolean
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionRequest = New PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionRequest()
            inValue.a = a
            inValue.NumeroColegiado = NumeroColegiado
            inValue.CERT_ID = CERT_ID
            inValue.MensajeError = MensajeError
            inValue.OtrosParametros = OtrosParametros
            inValue.Exigir90DiasMinimo = Exigir90DiasMinimo
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).CompruebaPermisoRenovacion(inValue)
            ' This is copied from the response's Order 1 member; the result comes from its Order 0
            ' member.
            MensajeError = retVal.MensajeError
            Return retVal.CompruebaPermisoRenovacionResult
        End Function
        
        Public Function CompruebaPermisoRenovacionAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.CompruebaPermisoRenovacionResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.CompruebaPermisoRenovacionAsync
            Return MyBase.Channel.CompruebaPermisoRenovacionAsync(request)
        End Function
        
        ''' <summary>
        ''' Here MensajeError is ByVal and is only sent; nothing comes back from this call apart
        ''' from exceptions.
        ''' </summary>
        Public Sub ComunicaExcepcion(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ComunicaExcepcion
            MyBase.Channel.ComunicaExcepcion(a, NumeroInstalacion, MensajeError)
        End Sub
        
        Public Function ComunicaExcepcionAsync(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String) As System.Threading.Tasks.Task Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ComunicaExcepcionAsync
            Return MyBase.Channel.ComunicaExcepcionAsync(a, NumeroInstalacion, MensajeError)
        End Function
        
        ''' <summary>
        ''' Same as ComunicaExcepcion with an extra byte array appended as the fourth argument. All
        ''' four values are forwarded to the channel in the same order.
        ''' </summary>
        Public Sub ComunicaExcepcionConCaptura(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String, ByVal CapturaPantalla() As Byte) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ComunicaExcepcionConCaptura
            MyBase.Channel.ComunicaExcepcionConCaptura(a, NumeroInstalacion, MensajeError, CapturaPantalla)
        End Sub
        
        Public Function ComunicaExcepcionConCapturaAsync(ByVal a() As Byte, ByVal NumeroInstalacion As String, ByVal MensajeError As String, ByVal CapturaPantalla() As Byte) As System.Threading.Tasks.Task Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ComunicaExcepcionConCapturaAsync
            Return MyBase.Channel.ComunicaExcepcionConCapturaAsync(a, NumeroInstalacion, MensajeError, CapturaPantalla)
        End Function
        
        ''' <summary>
        ''' Plain-parameter call whose string result is returned directly. The value is computed by
        ''' the service, not locally.
        ''' </summary>
        Public Function SHA256Fichero(ByVal a() As Byte, ByVal CIFColegiado As String, ByVal Fichero As String) As String Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.SHA256Fichero
            Return MyBase.Channel.SHA256Fichero(a, CIFColegiado, Fichero)
        End Function
        
        Public Function SHA256FicheroAsync(ByVal a() As Byte, ByVal CIFColegiado As String, ByVal Fichero As String) As System.Threading.Tasks.Task(Of String) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.SHA256FicheroAsync
            Return MyBase.Channel.SHA256FicheroAsync(a, CIFColegiado, Fichero)
        End Function
        
        ''' <summary>
        ''' Forwards five arguments to the channel in declaration order and returns nothing, so
        ''' success is known only by the absence of an exception.
        ''' </summary>
        Public Sub GuardaCP(ByVal a() As Byte, ByVal CodigoPostal As String, ByVal CodigoMunicipio As String, ByVal DescripcionAdicional As String, ByVal idColegiado As Integer) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.GuardaCP
            MyBase.Channel.GuardaCP(a, CodigoPostal, CodigoMunicipio, DescripcionAdicional, idColegiado)
        End Sub
        
        Public Function GuardaCPAsync(ByVal a() As Byte, ByVal CodigoPostal As String, ByVal CodigoMunicipio As String, ByVal DescripcionAdicional As String, ByVal idColegiado As Integer) As System.Threading.Tasks.Task Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.GuardaCPAsync
            Return MyBase.Channel.GuardaCPAsync(a, CodigoPostal, CodigoMunicipio, DescripcionAdicional, idColegiado)
        End Function
        
        ''' <summary>
        ''' Sends the two byte arrays unchanged; the client neither checks nor transforms their
        ''' contents.
        ''' </summary>
        Public Sub GuardaCertCol(ByVal a() As Byte, ByVal FichContCert() As Byte) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.GuardaCertCol
            MyBase.Channel.GuardaCertCol(a, FichContCert)
        End Sub
        
        Public Function GuardaCertColAsync(ByVal a() As Byte, ByVal FichContCert() As Byte) As System.Threading.Tasks.Task Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.GuardaCertColAsync
            Return MyBase.Channel.GuardaCertColAsync(a, FichContCert)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ObtieneImportePagado(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoRequest) As PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoResponse Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneImportePagado
            Return MyBase.Channel.ObtieneImportePagado(request)
        End Function
        
        ''' <summary>
        ''' Flat form of ObtieneImportePagado. idDocumento is only sent, while idPago is sent and
        ''' then replaced by the response's idPago. The Double result is returned. It is the only
        ''' flat overload here without a MensajeError round trip.
        ''' </summary>
        Public Function ObtieneImportePagado(ByVal a() As Byte, ByVal idDocumento As Integer, ByRef idPago As Integer) As Double
            Dim inValue As PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoRequest = New PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoRequest()
            inValue.a = a
            inValue.idDocumento = idDocumento
            inValue.idPago = idPago
            Dim retVal As PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoResponse = CType(Me,PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno).ObtieneImportePagado(inValue)
            ' Runs only when the call returns normally. On an exception the caller's idPago keeps
            ' the value it had before the call.
            idPago = retVal.idPago
            Return retVal.ObtieneImportePagadoResult
        End Function
        
        ''' <summary>
        ''' Async callers receive the whole ObtieneImportePagadoResponse and must read both
        ''' ObtieneImportePagadoResult and idPago from it themselves.
        ''' </summary>
        Public Function ObtieneImportePagadoAsync(ByVal request As PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoRequest) As System.Threading.Tasks.Task(Of PelroNix.ServicioWCFSolderelExterno.ObtieneImportePagadoResponse) Implements PelroNix.ServicioWCFSolderelExterno.IWCFSolderelExterno.ObtieneImportePagadoAsync
            Return MyBase.Channel.ObtieneImportePagadoAsync(request)
        End Function
    End Class
End Namespace
