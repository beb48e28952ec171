' Defines the message contracts exchanged with a WCF service: each class is the whole body of one
' request or one response. That body is written as a wrapper element named by WrapperName, in the
' namespace given in the attributes, with each public field as a child element in ascending Order.
' Request wrappers carry the operation name and response wrappers add Response to it, so aaRequest
' travels as aa and pairs with aaResponse. Every request puts the byte array a at Order 0, every
' class has MensajeError, and each class has an empty constructor and one that assigns every field
' in Order sequence.
Option Strict On
Option Explicit On


Namespace ServicioWCFSolderelExterno
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aa", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaRequest
        
        ''' <summary>
        ''' Body members are written in ascending Order, so a goes first and the four strings
        ''' follow. The other end matches elements by this sequence and name, so changing an Order
        ''' value changes the message it expects. DataContractSerializer writes a Byte array as
        ''' base64 text.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        ''' <summary>
        ''' These are public fields, not properties, and each element takes its field name. Renaming
        ''' u, C or V therefore renames the element on the wire, even though nothing in the code
        ''' would fail to compile.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public u As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public C As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public V As String
        
        ''' <summary>
        ''' MensajeError is also a member of aaResponse under the same element name, so a value can
        ''' travel out in the request and another can come back in the response.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public MensajeError As String
        
        ''' <summary>
        ''' Leaves every field Nothing until it is assigned. DebuggerStepThroughAttribute on the
        ''' class makes the debugger step over this constructor and the other one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow Order 0 to 4, so a positional call lines up with the wire sequence.
        ''' Assigning the array stores a reference to the caller's array, so changes made to it
        ''' before sending appear in the message.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByVal MensajeError As String)
            MyBase.New
            Me.a = a
            Me.u = u
            Me.C = C
            Me.V = V
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aaResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaResponse
        
        ''' <summary>
        ''' aaResult is a single string at Order 0 and MensajeError follows at Order 1. These two
        ''' are the only elements read back from the aa call.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public aaResult As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MensajeError As String
        
        ''' <summary>
        ''' The class is Partial, so members can be added in another declaration of aaResponse
        ''' without editing these lines.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal aaResult As String, ByVal MensajeError As String)
            MyBase.New
            Me.aaResult = aaResult
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aaa", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaaRequest
        
        ''' <summary>
        ''' Same first four members as aaRequest, but iU is inserted at Order 4, which pushes
        ''' MensajeError to Order 5 in this class.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public u As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public C As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public V As String
        
        ''' <summary>
        ''' iU is Nullable(Of Integer), so Nothing is a value distinct from 0. Plain Integer fields,
        ''' such as those in ObtieneNRLRequest, cannot express that difference.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public iU As System.Nullable(Of Integer)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Takes the six values in the same sequence as their Order numbers, with iU fifth.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByVal iU As System.Nullable(Of Integer), ByVal MensajeError As String)
            MyBase.New
            Me.a = a
            Me.u = u
            Me.C = C
            Me.V = V
            Me.iU = iU
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aaaResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaaResponse
        
        ''' <summary>
        ''' Unlike aaResponse, this response also carries iU back, at Order 1 between the result
        ''' string and MensajeError.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public aaaResult As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public iU As System.Nullable(Of Integer)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The constructor argument order matches Order 0 to 2: result, iU, then MensajeError.
        ''' </summary>
        Public Sub New(ByVal aaaResult As String, ByVal iU As System.Nullable(Of Integer), ByVal MensajeError As String)
            MyBase.New
            Me.aaaResult = aaaResult
            Me.iU = iU
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aaaa", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaaaRequest
        
        ''' <summary>
        ''' Member for member the same shape as aaaRequest. Only the wrapper name aaaa distinguishes
        ''' the two calls on the wire, so the classes cannot be swapped even though their fields
        ''' match.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public u As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public C As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public V As String
        
        ''' <summary>
        ''' As in aaaRequest, iU sits at Order 4 and can be sent as Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public iU As System.Nullable(Of Integer)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow Order 0 to 5.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal u As String, ByVal C As String, ByVal V As String, ByVal iU As System.Nullable(Of Integer), ByVal MensajeError As String)
            MyBase.New
            Me.a = a
            Me.u = u
            Me.C = C
            Me.V = V
            Me.iU = iU
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="aaaaResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class aaaaResponse
        
        ''' <summary>
        ''' Same layout as aaaResponse, with iU at Order 1, distinguished only by the wrapper name
        ''' aaaaResponse and the result field name aaaaResult.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public aaaaResult As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public iU As System.Nullable(Of Integer)
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow Order 0 to 2.
        ''' </summary>
        Public Sub New(ByVal aaaaResult As String, ByVal iU As System.Nullable(Of Integer), ByVal MensajeError As String)
            MyBase.New
            Me.aaaaResult = aaaaResult
            Me.iU = iU
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneNRL", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneNRLRequest
        
        ''' <summary>
        ''' Seven members in all, with MensajeError last at Order 6.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        ''' <summary>
        ''' idColegiado and idDocumento are plain Integer, so they have no empty state. On an
        ''' instance from the empty constructor they go out as 0 unless assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public idColegiado As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public NumeroInstalacion As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public idDocumento As Integer
        
        ''' <summary>
        ''' ReferenciaPagoAnticipado is a string at Order 4, and ImportePagoAnticipado follows it at
        ''' Order 5.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public ReferenciaPagoAnticipado As String
        
        ''' <summary>
        ''' ImportePagoAnticipado is a Double, so like the Integer fields it always carries a
        ''' number, 0 when unset.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public ImportePagoAnticipado As Double
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The seven arguments follow the Order sequence, so idColegiado is second and idDocumento
        ''' fourth.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NumeroInstalacion As String, ByVal idDocumento As Integer, ByVal ReferenciaPagoAnticipado As String, ByVal ImportePagoAnticipado As Double, ByVal MensajeError As String)
            MyBase.New
            Me.a = a
            Me.idColegiado = idColegiado
            Me.NumeroInstalacion = NumeroInstalacion
            Me.idDocumento = idDocumento
            Me.ReferenciaPagoAnticipado = ReferenciaPagoAnticipado
            Me.ImportePagoAnticipado = ImportePagoAnticipado
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneNRLResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneNRLResponse
        
        ''' <summary>
        ''' The response holds a single result string and MensajeError. None of the request's
        ''' numeric fields are echoed back.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public ObtieneNRLResult As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ObtieneNRLResult As String, ByVal MensajeError As String)
            MyBase.New
            Me.ObtieneNRLResult = ObtieneNRLResult
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="DesasignarPagoAnticipado", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class DesasignarPagoAnticipadoRequest
        
        ''' <summary>
        ''' Shares idColegiado, ReferenciaPagoAnticipado and ImportePagoAnticipado with
        ''' ObtieneNRLRequest, but takes NRL in place of NumeroInstalacion and idDocumento. Their
        ''' Order values therefore differ: ImportePagoAnticipado is 4 here and 5 there.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public idColegiado As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public NRL As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public ReferenciaPagoAnticipado As String
        
        ''' <summary>
        ''' A Double, so an instance from the empty constructor sends 0 for it unless assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public ImportePagoAnticipado As Double
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The six arguments follow the Order sequence, with NRL third.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal idColegiado As Integer, ByVal NRL As String, ByVal ReferenciaPagoAnticipado As String, ByVal ImportePagoAnticipado As Double, ByVal MensajeError As String)
            MyBase.New
            Me.a = a
            Me.idColegiado = idColegiado
            Me.NRL = NRL
            Me.ReferenciaPagoAnticipado = ReferenciaPagoAnticipado
            Me.ImportePagoAnticipado = ImportePagoAnticipado
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="DesasignarPagoAnticipadoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class DesasignarPagoAnticipadoResponse
        
        ''' <summary>
        ''' MensajeError is the only body member, so a caller reading this response has only that
        ''' string to inspect.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Sets the single field; the empty constructor leaves it Nothing.
        ''' </summary>
        Public Sub New(ByVal MensajeError As String)
            MyBase.New
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCertificadoG2", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneCertificadoG2Request
        
        ''' <summary>
        ''' Nine members, the most of any class here apart from ObtieneCertificadoRenovadoG2Request,
        ''' which has ten.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public Instalacion As String
        
        ''' <summary>
        ''' The element name comes from the field name and contains ñ, so both ends must agree on
        ''' that exact spelling for the value to bind.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public Contraseña As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public NumeroColegiado As String
        
        ''' <summary>
        ''' Precertificado is a second byte array at Order 4, and CRCPrecertificado travels beside
        ''' it as a separate string. Nothing in this class computes either one or checks one against
        ''' the other.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public Precertificado() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public CRCPrecertificado As String
        
        ''' <summary>
        ''' CRC at Order 6 is a separate string from CRCPrecertificado. The response class also has
        ''' a CRC member.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public CRC As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7)>  _
        Public MensajeError As String
        
        ''' <summary>
        ''' OtrosParametros is the last element, after MensajeError. A Nothing array and an empty
        ''' array are distinct values in this field.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8)>  _
        Public OtrosParametros() As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The nine arguments follow the Order sequence, so the two byte arrays are first and
        ''' fifth.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal Instalacion As String, ByVal Contraseña As String, ByVal NumeroColegiado As String, ByVal Precertificado() As Byte, ByVal CRCPrecertificado As String, ByVal CRC As String, ByVal MensajeError As String, ByVal OtrosParametros() As String)
            MyBase.New
            Me.a = a
            Me.Instalacion = Instalacion
            Me.Contraseña = Contraseña
            Me.NumeroColegiado = NumeroColegiado
            Me.Precertificado = Precertificado
            Me.CRCPrecertificado = CRCPrecertificado
            Me.CRC = CRC
            Me.MensajeError = MensajeError
            Me.OtrosParametros = OtrosParametros
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCertificadoG2Response", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneCertificadoG2Response
        
        ''' <summary>
        ''' The result is a byte array, returned with a CRC string at Order 1 and MensajeError at
        ''' Order 2.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public ObtieneCertificadoG2Result() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public CRC As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow Order 0 to 2. The array is stored by reference.
        ''' </summary>
        Public Sub New(ByVal ObtieneCertificadoG2Result() As Byte, ByVal CRC As String, ByVal MensajeError As String)
            MyBase.New
            Me.ObtieneCertificadoG2Result = ObtieneCertificadoG2Result
            Me.CRC = CRC
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCertificadoRenovadoG2", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneCertificadoRenovadoG2Request
        
        ''' <summary>
        ''' Same layout as ObtieneCertificadoG2Request except for two things. The byte array at
        ''' Order 4 is Renovacion rather than Precertificado, while its companion string keeps the
        ''' name CRCPrecertificado. Exigir90DiasMinimo is also added at Order 9.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public Instalacion As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public Contraseña As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public NumeroColegiado As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public Renovacion() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public CRCPrecertificado As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=6)>  _
        Public CRC As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=7)>  _
        Public MensajeError As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=8)>  _
        Public OtrosParametros() As String
        
        ''' <summary>
        ''' Exigir90DiasMinimo is a plain Boolean, so an instance from the empty constructor sends
        ''' False unless it is set.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=9)>  _
        Public Exigir90DiasMinimo As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The ten arguments follow the Order sequence, ending with OtrosParametros and then
        ''' Exigir90DiasMinimo.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal Instalacion As String, ByVal Contraseña As String, ByVal NumeroColegiado As String, ByVal Renovacion() As Byte, ByVal CRCPrecertificado As String, ByVal CRC As String, ByVal MensajeError As String, ByVal OtrosParametros() As String, ByVal Exigir90DiasMinimo As Boolean)
            MyBase.New
            Me.a = a
            Me.Instalacion = Instalacion
            Me.Contraseña = Contraseña
            Me.NumeroColegiado = NumeroColegiado
            Me.Renovacion = Renovacion
            Me.CRCPrecertificado = CRCPrecertificado
            Me.CRC = CRC
            Me.MensajeError = MensajeError
            Me.OtrosParametros = OtrosParametros
            Me.Exigir90DiasMinimo = Exigir90DiasMinimo
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="ObtieneCertificadoRenovadoG2Response", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class ObtieneCertificadoRenovadoG2Response
        
        ''' <summary>
        ''' Same shape as ObtieneCertificadoG2Response: byte-array result, CRC, then MensajeError.
        ''' Only the wrapper and result field names differ.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public ObtieneCertificadoRenovadoG2Result() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public CRC As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public MensajeError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow Order 0 to 2.
        ''' </summary>
        Public Sub New(ByVal ObtieneCertificadoRenovadoG2Result() As Byte, ByVal CRC As String, ByVal MensajeError As String)
            MyBase.New
            Me.ObtieneCertificadoRenovadoG2Result = ObtieneCertificadoRenovadoG2Result
            Me.CRC = CRC
            Me.MensajeError = MensajeError
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="CompruebaPermisoRenovacion", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class CompruebaPermisoRenovacionRequest
        
        ''' <summary>
        ''' Shares a, NumeroColegiado, MensajeError, OtrosParametros and Exigir90DiasMinimo with
        ''' ObtieneCertificadoRenovadoG2Request and adds CERT_ID. It has no Instalacion, no
        ''' Contraseña and no byte array other than a, so the same names sit at different Order
        ''' values.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0)>  _
        Public a() As Byte
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)>  _
        Public NumeroColegiado As String
        
        ''' <summary>
        ''' CERT_ID is a string at Order 2, directly after NumeroColegiado.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2)>  _
        Public CERT_ID As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3)>  _
        Public MensajeError As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)>  _
        Public OtrosParametros() As String
        
        ''' <summary>
        ''' As in ObtieneCertificadoRenovadoG2Request, this Boolean is the last element and defaults
        ''' to False on an empty instance.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5)>  _
        Public Exigir90DiasMinimo As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The six arguments follow the Order sequence, with CERT_ID third and Exigir90DiasMinimo
        ''' last.
        ''' </summary>
        Public Sub New(ByVal a() As Byte, ByVal NumeroColegiado As String, ByVal CERT_ID As String, ByVal MensajeError As String, ByVal OtrosParametros() As String, ByVal Exigir90DiasMinimo As Boolean)
            MyBase.New
            Me.a = a
            Me.NumeroColegiado = NumeroColegiado
            Me.CERT_ID = CERT_ID
            Me.MensajeError = MensajeError
            Me.OtrosParametros = OtrosParametros
            Me.Exigir90DiasMinimo = Exigir90DiasMinimo
        End Sub
    End Class
    
End Namespace
