Namespace GARMERIA
''' <summary>
''' Buffers everything written into a private StringBuilder instead of the inner writer. When the
''' Envelope element closes, it signs the buffered XML, stores the plain and signed text on the
''' SoapDataObject, and writes only the signed text to the inner writer before closing it.
''' </summary>
Friend Class SigningXmlTextWriter
    Inherits Xml.XmlTextWriter
    
    Private _inner As Xml.XmlWriter
    Private _builder As System.Text.StringBuilder
    ''' <summary>
    ''' A value of -1 means no Envelope has been seen yet. After that it counts the open elements
    ''' from the Envelope down, so writing Envelope, Body, end Body and end Envelope gives 1, 2, 1,
    ''' 0.
    ''' </summary>
    Private _level As Integer = -1
    Private _soapDO As SoapDataObject
    
    Public Sub New(ByVal inner As Xml.XmlWriter, ByVal soapDO As SoapDataObject)
        Me.New(inner, soapDO, New System.Text.StringBuilder)
    End Sub
    
    Private Sub New(ByVal inner As Xml.XmlWriter, ByVal soapDO As SoapDataObject, ByVal builder As System.Text.StringBuilder)
        MyBase.New(New System.IO.StringWriter(builder))
        Me._inner = inner
        Me._soapDO = soapDO
        Me._builder = builder
    End Sub
    
    Public Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        MyBase.WriteStartElement(prefix, localName, ns)
        If localName.Equals("Envelope", StringComparison.OrdinalIgnoreCase) Then
            ' Once the first Envelope has opened, _level is 0 or more, so a second Envelope is
            ' rejected.
            If Me._level >= 0 Then
                Throw New Xml.XmlException("XML contains more than one Envelope elements.")
            End If
            Me._level = 1
        ElseIf Me._level > 0 Then
            Me._level += 1
        End If
    End Sub
    
    Public Overrides Sub WriteEndElement()
        MyBase.WriteEndElement()
        If Me._level > 0 Then
            Me._level -= 1
        End If
        'Sign
        If (Me._level = 0) Then
            Dim xmlText As String = Me._builder.ToString
            Dim xmlSigned As String = XmlSigner.SignXml(xmlText, Me._soapDO.SigningCertificate)
            Me._soapDO.RequestXml = xmlText
            Me._soapDO.RequestXmlSigned = xmlSigned
            Me._inner.WriteRaw(xmlSigned)
            Me._inner.Flush()
            Me._inner.Close()
        End If
    End Sub
End Class
End Namespace
