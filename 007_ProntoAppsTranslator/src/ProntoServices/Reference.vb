' Client proxy for a SOAP translation service with three operations: translate text from a given
' language to another, translate text to a target language, and list providers. Each operation has
' a blocking form built on Invoke and a Begin/End pair built on BeginInvoke/EndInvoke. For the
' Begin/End pair, the IAsyncResult returned by Begin must be handed to the matching End, which
' returns the result. The attributes fix the wire format: document/literal wrapped messages,
' parameters sent as unqualified elements, and results read from an element named "return". The
' provider class is the data type GetProviders returns, holding a name and language codes.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ProntoServices
    
    ''' <summary>
    ''' SoapHttpClientProtocol builds request envelopes from this binding name and namespace, so
    ''' they must match the service description or calls fail to deserialize.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TranslatorPortBinding", [Namespace]:="http://pronto.evvelio.com/")>  _
    Public Class Translator
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Default endpoint; Invoke reads Url at call time, so a caller can assign another
            ' address after construction and before the first call.
            Me.Url = "http://www.evvelio.ro:8080/ProntoServices/Translator"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://pronto.evvelio.com/", ResponseNamespace:="http://pronto.evvelio.com/"& _ 
            "", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TranslateFromTo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal deviceID As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal text As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal fromLang As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal toLang As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Invoke looks up the SOAP attributes on the method of this class named by the string,
            ' so the name must match the method exactly, and the array must follow the parameter
            ' order.
            Dim results() As Object = Me.Invoke("TranslateFromTo", New Object() {deviceID, text, fromLang, toLang})
            ' The results array puts the return value first; there are no out parameters, so index
            ' 0 is the translated text. A SOAP fault surfaces as a SoapException from Invoke,
            ' before this line runs.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginTranslateFromTo(ByVal deviceID As String, ByVal text As String, ByVal fromLang As String, ByVal toLang As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once; the callback fires when the response arrives, and asyncState is
            ' carried through unchanged in the IAsyncResult.
            Return Me.BeginInvoke("TranslateFromTo", New Object() {deviceID, text, fromLang, toLang}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndTranslateFromTo(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks until the response is in and rethrows any fault raised during the
            ' call. The argument must come from BeginTranslateFromTo.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://pronto.evvelio.com/", ResponseNamespace:="http://pronto.evvelio.com/"& _ 
            "", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TranslateTo(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal deviceID As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal text As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal toLang As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
            ' Same wrapping as TranslateFromTo, but the request has only three elements, with no
            ' fromLang.
            Dim results() As Object = Me.Invoke("TranslateTo", New Object() {deviceID, text, toLang})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginTranslateTo(ByVal deviceID As String, ByVal text As String, ByVal toLang As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TranslateTo", New Object() {deviceID, text, toLang}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndTranslateTo(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://pronto.evvelio.com/", ResponseNamespace:="http://pronto.evvelio.com/"& _ 
            "", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProviders() As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> provider()
            ' An upper bound of -1 gives an empty array, because the operation takes no
            ' parameters.
            Dim results() As Object = Me.Invoke("GetProviders", New Object(-1) {})
            ' XmlSerializer gathers the repeated "return" elements into one provider array.
            Return CType(results(0),provider())
        End Function
        
        '''<remarks/>
        Public Function BeginGetProviders(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetProviders", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetProviders(ByVal asyncResult As System.IAsyncResult) As provider()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),provider())
        End Function
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://pronto.evvelio.com/")>  _
    Public Class provider
        
        ''' <summary>
        ''' Filled from repeated "languages" elements; no such elements leaves it Nothing, not an
        ''' empty array.
        ''' </summary>
        Private languagesField() As String
        
        Private nameField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("languages", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property languages() As String()
            Get
                Return Me.languagesField
            End Get
            Set
                Me.languagesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
End Namespace
