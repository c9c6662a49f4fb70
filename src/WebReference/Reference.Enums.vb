Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GARMERIA.WebReference
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Enum PkpDigestType
        
        '''<remarks/>
        SHA256
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Enum PkpCipherType
        
        '''<remarks/>
        RSA2048
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Enum PkpEncodingType
        
        '''<remarks/>
        base64
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Enum BkpDigestType
        
        '''<remarks/>
        SHA1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1067.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://fs.mfcr.cz/eet/schema/v3")>  _
    Public Enum BkpEncodingType
        
        '''<remarks/>
        base16
    End Enum
    
End Namespace
