' Client proxy for one SOAP operation, OdeslaniTrzby, together with the serializable types that
' make up its request and reply. EETService extends SoapHttpClientProtocol and overrides three
' steps of each call: GetWebRequest may hand request creation to a Rebex.Net HttpRequestCreator,
' GetWriterForMessage wraps the outgoing XML writer in SigningXmlTextWriter, and
' GetReaderForMessage wraps the incoming reader through VerifyingXmlTextReader.Create. Both
' wrappers get the same SoapDataObject, so the signing certificate and per-call data sit in one
' object shared by every call on the instance. Results come back either directly from
' OdeslaniTrzby or through OdeslaniTrzbyCompletedEventArgs after OdeslaniTrzbyAsync.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Rebex.Net

Namespace GARMERIA.WebReference
    
    ''' <summary>
    ''' Each call runs through the base Invoke or InvokeAsync, which obtain the request from
    ''' GetWebRequest, serialize the body through GetWriterForMessage and deserialize the reply
    ''' through GetReaderForMessage, so all three overrides below apply to both call styles.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EETSOAP", [Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class EETService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Nothing by default, in which case GetWebRequest falls back to the base class transport.
        ''' </summary>
        Private _creator As Rebex.Net.HttpRequestCreator
        
        ''' <summary>
        ''' Backing field for SoapDO; there is one object per proxy instance, so calls made at the
        ''' same time on one instance write into the same SoapDataObject.
        ''' </summary>
        Private _soapDO As SoapDataObject
        
        ''' <summary>
        ''' Delegate handed to InvokeAsync as the completion callback; built on the first
        ''' asynchronous call and reused afterwards.
        ''' </summary>
        Private OdeslaniTrzbyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials are on because the constructor found a local URL;
        ''' the Url setter relies on it to turn them off again, and any assignment to
        ''' UseDefaultCredentials sets it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Set before a call to send requests through Rebex.Net; setting it back to Nothing returns
        ''' later calls to the base transport.
        ''' </summary>
        Public Property WebRequestCreator() As Rebex.Net.HttpRequestCreator
            Get
                Return Me._creator
            End Get
            Set
                Me._creator = value
            End Set
        End Property
        
        ''' <summary>
        ''' Of the base class settings, only Timeout is copied onto a request made by the creator;
        ''' the creator alone decides the request type.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest
            If (Me._creator Is Nothing) Then
                Return MyBase.GetWebRequest(uri)
            Else
                Dim request = Me._creator.Create(uri)
                ' Both Timeout properties count milliseconds, so the value carries over unchanged,
                ' for example 100000 stays 100000.
                request.Timeout = Me.Timeout
                Return request
            End If
        End Function
        
        ''' <summary>
        ''' Kept on SoapDO instead of a field of its own so the SigningXmlTextWriter built in
        ''' GetWriterForMessage receives it; reading or writing it creates SoapDO if needed.
        ''' </summary>
        Public Property SigningCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
            Get
                Return Me.SoapDO.SigningCertificate
            End Get
            Set
                Me.SoapDO.SigningCertificate = value
            End Set
        End Property
        
        ''' <summary>
        ''' Created on first access without locking. Friend, so other code in this assembly can read
        ''' or Clear the same object that the writer and reader wrappers receive.
        ''' </summary>
        Friend ReadOnly Property SoapDO() As SoapDataObject
            Get
                If _soapDO Is Nothing Then
                    _soapDO = New SoapDataObject
                End If
                Return _soapDO
            End Get
        End Property
        
        ''' <summary>
        ''' Called while the request body is serialized; the base writer is wrapped rather than
        ''' replaced, so the XML still reaches the stream the base class opened.
        ''' </summary>
        Protected Overrides Function GetWriterForMessage(ByVal message As System.Web.Services.Protocols.SoapClientMessage, ByVal bufferSize As Integer) As System.Xml.XmlWriter
            Return New SigningXmlTextWriter(MyBase.GetWriterForMessage(message, bufferSize), Me.SoapDO)
        End Function
        
        ''' <summary>
        ''' Called before the reply is deserialized; the serializer reads from whatever
        ''' VerifyingXmlTextReader.Create returns, built over the base reader and given the same
        ''' SoapDO as the writer.
        ''' </summary>
        Protected Overrides Function GetReaderForMessage(ByVal message As System.Web.Services.Protocols.SoapClientMessage, ByVal bufferSize As Integer) As System.Xml.XmlReader
            Return VerifyingXmlTextReader.Create(MyBase.GetReaderForMessage(message, bufferSize), Me.SoapDO)
        End Function
        
        ''' <summary>
        ''' The URL comes from application settings. Default credentials are switched on only when
        ''' that URL is localhost on port 1024 or above, and the flag stays False then so the Url
        ''' setter may switch them off later; for any other URL the flag is True and Url never
        ''' changes the setting.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.My.MySettings.Default.EET_cz_etrzby_www_EETService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a local URL to a non-local one drops the
        ''' default credentials the constructor turned on. Example: settings give localhost on port
        ''' 8080, the constructor sets UseDefaultCredentials True with the flag False; assigning a
        ''' remote URL then sets it False before the new URL is stored. Shadows binds by declared
        ''' type, so code holding the proxy as SoapHttpClientProtocol calls the base Url and skips
        ''' this check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' MyBase.Url still holds the old value here, which is why the test has to come
                ' before the assignment below.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed so that any assignment, even of the current value, marks the setting as chosen
        ''' by the caller, after which Url never changes it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OnOdeslaniTrzbyOperationCompleted when an asynchronous call ends, whether it
        ''' succeeded, failed or was cancelled.
        ''' </summary>
        Public Event OdeslaniTrzbyCompleted As OdeslaniTrzbyCompletedEventHandler
        
        ''' <summary>
        ''' Invoke serializes the three arguments as children of a Trzba element, sends them with
        ''' the given SOAP action and returns the children of the Odpoved reply as an array: header
        ''' at 0, the Chyba or Potvrzeni element at 1, the Varovani elements at 2. A SOAP fault
        ''' comes out of Invoke as a SoapException instead of a return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://fs.mfcr.cz/eet/OdeslaniTrzby", RequestElementName:="Trzba", RequestNamespace:="http://fs.mfcr.cz/eet/schema/v3", ResponseElementName:="Odpoved", ResponseNamespace:="http://fs.mfcr.cz/eet/schema/v3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function OdeslaniTrzby(ByVal Hlavicka As TrzbaHlavickaType, ByVal Data As TrzbaDataType, ByVal KontrolniKody As TrzbaKontrolniKodyType, <System.Xml.Serialization.XmlElementAttribute("Chyba", GetType(OdpovedChybaType)),  _
                    System.Xml.Serialization.XmlElementAttribute("Potvrzeni", GetType(OdpovedPotvrzeniType))>  _
                ByRef Item As Object, <System.Xml.Serialization.XmlElementAttribute("Varovani")> ByRef Varovani() As OdpovedVarovaniType) As <System.Xml.Serialization.XmlElementAttribute("Hlavicka")> OdpovedHlavickaType
            Dim results() As Object = Me.Invoke("OdeslaniTrzby", New Object() {Hlavicka, Data, KontrolniKody})
            ' Item is typed Object because the reply holds one of two elements; it is an
            ' OdpovedChybaType or an OdpovedPotvrzeniType, so callers test its type before use.
            Item = results(1)
            Varovani = CType(results(2),OdpovedVarovaniType())
            Return CType(results(0),OdpovedHlavickaType)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState; the base class needs a distinct userState for each call
        ''' outstanding at the same time, so this overload suits one call at a time.
        ''' </summary>
        Public Overloads Sub OdeslaniTrzbyAsync(ByVal Hlavicka As TrzbaHlavickaType, ByVal Data As TrzbaDataType, ByVal KontrolniKody As TrzbaKontrolniKodyType)
            Me.OdeslaniTrzbyAsync(Hlavicka, Data, KontrolniKody, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; the reply is handled later through the callback, which the base class
        ''' posts to the synchronization context captured when the call started.
        ''' </summary>
        Public Overloads Sub OdeslaniTrzbyAsync(ByVal Hlavicka As TrzbaHlavickaType, ByVal Data As TrzbaDataType, ByVal KontrolniKody As TrzbaKontrolniKodyType, ByVal userState As Object)
            If (Me.OdeslaniTrzbyOperationCompleted Is Nothing) Then
                Me.OdeslaniTrzbyOperationCompleted = AddressOf Me.OnOdeslaniTrzbyOperationCompleted
            End If
            ' The method name selects the SoapDocumentMethod metadata of OdeslaniTrzby, so the
            ' asynchronous call sends the same message as the synchronous one.
            Me.InvokeAsync("OdeslaniTrzby", New Object() {Hlavicka, Data, KontrolniKody}, Me.OdeslaniTrzbyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs and repackages them; with no handler
        ''' attached the outcome is dropped. Results keeps the 0, 1, 2 layout of OdeslaniTrzby.
        ''' </summary>
        Private Sub OnOdeslaniTrzbyOperationCompleted(ByVal arg As Object)
            ' OdeslaniTrzbyCompletedEvent is the hidden delegate field VB declares for the event;
            ' testing it avoids building event args nobody receives.
            If (Not (Me.OdeslaniTrzbyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent OdeslaniTrzbyCompleted(Me, New OdeslaniTrzbyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call that was started with this userState; its completion event then
        ''' reports Cancelled and its result getters throw.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Request header, serialized as attributes of the Hlavicka element. overeni goes out only when
    ''' overeniSpecified is True; uuid_zpravy is left out while Nothing, and dat_odesl and
    ''' prvni_zaslani are always written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class TrzbaHlavickaType
        
        Private uuid_zpravyField As String
        
        ''' <summary>
        ''' XmlSerializer writes a Date attribute in xsd:dateTime form, and the Kind of the value
        ''' decides the zone suffix: an offset for Local, Z for Utc, none for Unspecified.
        ''' </summary>
        Private dat_odeslField As Date
        
        Private prvni_zaslaniField As Boolean
        
        Private overeniField As Boolean
        
        Private overeniFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property uuid_zpravy() As String
            Get
                Return Me.uuid_zpravyField
            End Get
            Set
                Me.uuid_zpravyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dat_odesl() As Date
            Get
                Return Me.dat_odeslField
            End Get
            Set
                Me.dat_odeslField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property prvni_zaslani() As Boolean
            Get
                Return Me.prvni_zaslaniField
            End Get
            Set
                Me.prvni_zaslaniField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property overeni() As Boolean
            Get
                Return Me.overeniField
            End Get
            Set
                Me.overeniField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer pairs a property named XSpecified with property X: False leaves X out when
        ''' writing, and when reading it is set True only if X was present. Every Specified property
        ''' in this file follows this rule.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property overeniSpecified() As Boolean
            Get
                Return Me.overeniFieldSpecified
            End Get
            Set
                Me.overeniFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Warning from the reply, one per Varovani element. Text is an array because XmlText gathers
    ''' each text node separately; concatenating the entries gives the whole message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class OdpovedVarovaniType
        
        Private kod_varovField As Integer
        
        Private textField() As String
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property kod_varov() As Integer
            Get
                Return Me.kod_varovField
            End Get
            Set
                Me.kod_varovField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Text() As String()
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Error branch of the reply, delivered through Item. test is only meaningful when
    ''' testSpecified is True; when the attribute is absent test stays False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class OdpovedChybaType
        
        Private kodField As Integer
        
        Private testField As Boolean
        
        Private testFieldSpecified As Boolean
        
        Private textField() As String
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property kod() As Integer
            Get
                Return Me.kodField
            End Get
            Set
                Me.kodField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property test() As Boolean
            Get
                Return Me.testField
            End Get
            Set
                Me.testField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property testSpecified() As Boolean
            Get
                Return Me.testFieldSpecified
            End Get
            Set
                Me.testFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Text() As String()
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Success branch of the reply, delivered through Item; fik is Nothing if the attribute is
    ''' missing, and test follows the same Specified rule as in OdpovedChybaType.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class OdpovedPotvrzeniType
        
        Private fikField As String
        
        Private testField As Boolean
        
        Private testFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property fik() As String
            Get
                Return Me.fikField
            End Get
            Set
                Me.fikField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property test() As Boolean
            Get
                Return Me.testField
            End Get
            Set
                Me.testField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property testSpecified() As Boolean
            Get
                Return Me.testFieldSpecified
            End Get
            Set
                Me.testFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply header returned by OdeslaniTrzby. dat_prij and dat_odmit each count only when their
    ''' Specified flag is True; otherwise they keep Date's default value, which callers must not
    ''' read as a real time.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class OdpovedHlavickaType
        
        Private uuid_zpravyField As String
        
        Private bkpField As String
        
        Private dat_prijField As Date
        
        Private dat_prijFieldSpecified As Boolean
        
        Private dat_odmitField As Date
        
        Private dat_odmitFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property uuid_zpravy() As String
            Get
                Return Me.uuid_zpravyField
            End Get
            Set
                Me.uuid_zpravyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property bkp() As String
            Get
                Return Me.bkpField
            End Get
            Set
                Me.bkpField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dat_prij() As Date
            Get
                Return Me.dat_prijField
            End Get
            Set
                Me.dat_prijField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dat_prijSpecified() As Boolean
            Get
                Return Me.dat_prijFieldSpecified
            End Get
            Set
                Me.dat_prijFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dat_odmit() As Date
            Get
                Return Me.dat_odmitField
            End Get
            Set
                Me.dat_odmitField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dat_odmitSpecified() As Boolean
            Get
                Return Me.dat_odmitFieldSpecified
            End Get
            Set
                Me.dat_odmitFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Text content of the bkp element with two enum attributes. BkpDigestType and BkpEncodingType
    ''' set the allowed attribute values, and with no Specified flags both attributes are always
    ''' written, even when never assigned.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class BkpElementType
        
        Private digestField As BkpDigestType
        
        Private encodingField As BkpEncodingType
        
        Private textField() As String
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property digest() As BkpDigestType
            Get
                Return Me.digestField
            End Get
            Set
                Me.digestField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property encoding() As BkpEncodingType
            Get
                Return Me.encodingField
            End Get
            Set
                Me.encodingField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Text() As String()
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as BkpElementType with an extra cipher attribute; all three enum attributes are
    ''' always written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class PkpElementType
        
        Private digestField As PkpDigestType
        
        Private cipherField As PkpCipherType
        
        Private encodingField As PkpEncodingType
        
        Private textField() As String
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property digest() As PkpDigestType
            Get
                Return Me.digestField
            End Get
            Set
                Me.digestField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property cipher() As PkpCipherType
            Get
                Return Me.cipherField
            End Get
            Set
                Me.cipherField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property encoding() As PkpEncodingType
            Get
                Return Me.encodingField
            End Get
            Set
                Me.encodingField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlTextAttribute()>  _
        Public Property Text() As String()
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Without XmlAttribute the two properties become child elements pkp and bkp; a property left
    ''' Nothing is omitted from the request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class TrzbaKontrolniKodyType
        
        Private pkpField As PkpElementType
        
        Private bkpField As BkpElementType
        
        Public Property pkp() As PkpElementType
            Get
                Return Me.pkpField
            End Get
            Set
                Me.pkpField = value
            End Set
        End Property
        
        Public Property bkp() As BkpElementType
            Get
                Return Me.bkpField
            End Get
            Set
                Me.bkpField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Sales data written as attributes of the Data element. Amounts are Strings, so the caller
    ''' decides the exact text sent, such as the decimal separator. Each optional amount needs its
    ''' Specified flag set; String attributes left Nothing are omitted, while id_provoz, dat_trzby
    ''' and rezim are value types and always written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Class TrzbaDataType
        
        Private dic_poplField As String
        
        Private dic_poverujicihoField As String
        
        Private id_provozField As Integer
        
        Private id_poklField As String
        
        Private porad_cisField As String
        
        Private dat_trzbyField As Date
        
        Private celk_trzbaField As String
        
        Private zakl_nepodl_dphField As String
        
        Private zakl_nepodl_dphFieldSpecified As Boolean
        
        Private zakl_dan1Field As String
        
        Private zakl_dan1FieldSpecified As Boolean
        
        Private dan1Field As String
        
        Private dan1FieldSpecified As Boolean
        
        Private zakl_dan2Field As String
        
        Private zakl_dan2FieldSpecified As Boolean
        
        Private dan2Field As String
        
        Private dan2FieldSpecified As Boolean
        
        Private zakl_dan3Field As String
        
        Private zakl_dan3FieldSpecified As Boolean
        
        Private dan3Field As String
        
        Private dan3FieldSpecified As Boolean
        
        Private cest_sluzField As String
        
        Private cest_sluzFieldSpecified As Boolean
        
        Private pouzit_zboz1Field As String
        
        Private pouzit_zboz1FieldSpecified As Boolean
        
        Private pouzit_zboz2Field As String
        
        Private pouzit_zboz2FieldSpecified As Boolean
        
        Private pouzit_zboz3Field As String
        
        Private pouzit_zboz3FieldSpecified As Boolean
        
        Private urceno_cerp_zuctField As String
        
        Private urceno_cerp_zuctFieldSpecified As Boolean
        
        Private cerp_zuctField As String
        
        Private cerp_zuctFieldSpecified As Boolean
        
        ''' <summary>
        ''' Integer attribute with no Specified flag, so it is written as 0 when never assigned.
        ''' </summary>
        Private rezimField As Integer
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dic_popl() As String
            Get
                Return Me.dic_poplField
            End Get
            Set
                Me.dic_poplField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dic_poverujiciho() As String
            Get
                Return Me.dic_poverujicihoField
            End Get
            Set
                Me.dic_poverujicihoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property id_provoz() As Integer
            Get
                Return Me.id_provozField
            End Get
            Set
                Me.id_provozField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property id_pokl() As String
            Get
                Return Me.id_poklField
            End Get
            Set
                Me.id_poklField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property porad_cis() As String
            Get
                Return Me.porad_cisField
            End Get
            Set
                Me.porad_cisField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dat_trzby() As Date
            Get
                Return Me.dat_trzbyField
            End Get
            Set
                Me.dat_trzbyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property celk_trzba() As String
            Get
                Return Me.celk_trzbaField
            End Get
            Set
                Me.celk_trzbaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property zakl_nepodl_dph() As String
            Get
                Return Me.zakl_nepodl_dphField
            End Get
            Set
                Me.zakl_nepodl_dphField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property zakl_nepodl_dphSpecified() As Boolean
            Get
                Return Me.zakl_nepodl_dphFieldSpecified
            End Get
            Set
                Me.zakl_nepodl_dphFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property zakl_dan1() As String
            Get
                Return Me.zakl_dan1Field
            End Get
            Set
                Me.zakl_dan1Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Example: setting zakl_dan1 to "100.00" without also setting zakl_dan1Specified to True
        ''' sends no zakl_dan1 attribute at all.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property zakl_dan1Specified() As Boolean
            Get
                Return Me.zakl_dan1FieldSpecified
            End Get
            Set
                Me.zakl_dan1FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dan1() As String
            Get
                Return Me.dan1Field
            End Get
            Set
                Me.dan1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dan1Specified() As Boolean
            Get
                Return Me.dan1FieldSpecified
            End Get
            Set
                Me.dan1FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property zakl_dan2() As String
            Get
                Return Me.zakl_dan2Field
            End Get
            Set
                Me.zakl_dan2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property zakl_dan2Specified() As Boolean
            Get
                Return Me.zakl_dan2FieldSpecified
            End Get
            Set
                Me.zakl_dan2FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dan2() As String
            Get
                Return Me.dan2Field
            End Get
            Set
                Me.dan2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dan2Specified() As Boolean
            Get
                Return Me.dan2FieldSpecified
            End Get
            Set
                Me.dan2FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property zakl_dan3() As String
            Get
                Return Me.zakl_dan3Field
            End Get
            Set
                Me.zakl_dan3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property zakl_dan3Specified() As Boolean
            Get
                Return Me.zakl_dan3FieldSpecified
            End Get
            Set
                Me.zakl_dan3FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property dan3() As String
            Get
                Return Me.dan3Field
            End Get
            Set
                Me.dan3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dan3Specified() As Boolean
            Get
                Return Me.dan3FieldSpecified
            End Get
            Set
                Me.dan3FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property cest_sluz() As String
            Get
                Return Me.cest_sluzField
            End Get
            Set
                Me.cest_sluzField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like the tax fields, cest_sluz and the fields after it are sent only when their flag is
        ''' True; on reading, a present attribute sets the flag.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property cest_sluzSpecified() As Boolean
            Get
                Return Me.cest_sluzFieldSpecified
            End Get
            Set
                Me.cest_sluzFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property pouzit_zboz1() As String
            Get
                Return Me.pouzit_zboz1Field
            End Get
            Set
                Me.pouzit_zboz1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property pouzit_zboz1Specified() As Boolean
            Get
                Return Me.pouzit_zboz1FieldSpecified
            End Get
            Set
                Me.pouzit_zboz1FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property pouzit_zboz2() As String
            Get
                Return Me.pouzit_zboz2Field
            End Get
            Set
                Me.pouzit_zboz2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property pouzit_zboz2Specified() As Boolean
            Get
                Return Me.pouzit_zboz2FieldSpecified
            End Get
            Set
                Me.pouzit_zboz2FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property pouzit_zboz3() As String
            Get
                Return Me.pouzit_zboz3Field
            End Get
            Set
                Me.pouzit_zboz3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property pouzit_zboz3Specified() As Boolean
            Get
                Return Me.pouzit_zboz3FieldSpecified
            End Get
            Set
                Me.pouzit_zboz3FieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property urceno_cerp_zuct() As String
            Get
                Return Me.urceno_cerp_zuctField
            End Get
            Set
                Me.urceno_cerp_zuctField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property urceno_cerp_zuctSpecified() As Boolean
            Get
                Return Me.urceno_cerp_zuctFieldSpecified
            End Get
            Set
                Me.urceno_cerp_zuctFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property cerp_zuct() As String
            Get
                Return Me.cerp_zuctField
            End Get
            Set
                Me.cerp_zuctField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property cerp_zuctSpecified() As Boolean
            Get
                Return Me.cerp_zuctFieldSpecified
            End Get
            Set
                Me.cerp_zuctFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAttributeAttribute()>  _
        Public Property rezim() As Integer
            Get
                Return Me.rezimField
            End Get
            Set
                Me.rezimField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Signature of handlers for OdeslaniTrzbyCompleted; e carries the same three results as a
    ''' synchronous call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub OdeslaniTrzbyCompletedEventHandler(ByVal sender As Object, ByVal e As OdeslaniTrzbyCompletedEventArgs)
    
    ''' <summary>
    ''' Each getter calls RaiseExceptionIfNecessary first: after a failed call it throws
    ''' TargetInvocationException with the Error inside, after a cancelled call
    ''' InvalidOperationException, so check Error and Cancelled before reading results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class OdeslaniTrzbyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results array from InvokeCompletedEventArgs, indexed as in OdeslaniTrzby: 0 header, 1
        ''' Chyba or Potvrzeni, 2 warnings.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, here OnOdeslaniTrzbyOperationCompleted, builds
        ''' instances.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As OdpovedHlavickaType
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),OdpovedHlavickaType)
            End Get
        End Property
        
        ''' <summary>
        ''' Object, as in the synchronous call: test for OdpovedChybaType or OdpovedPotvrzeniType
        ''' before use.
        ''' </summary>
        Public ReadOnly Property Item() As Object
            Get
                Me.RaiseExceptionIfNecessary
                Return Me.results(1)
            End Get
        End Property
        
        Public ReadOnly Property Varovani() As OdpovedVarovaniType()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),OdpovedVarovaniType())
            End Get
        End Property
    End Class
End Namespace
