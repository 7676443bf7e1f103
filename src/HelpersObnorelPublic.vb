Namespace HelpersObnorelPublic.XML
    Public Class XmlBuilder
        Public Class XmlNodeAttribute
            Public Name As String, Value As String

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        Public Shared Function XmlInitXmlDoc(rootName As String) As XmlDocument
            Dim xmlDoc As New XmlDocument
            ' The declaration goes first so OuterXml starts with it, and the root element then
            ' becomes DocumentElement.
            xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            xmlDoc.AppendChild(xmlDoc.CreateElement(rootName))
            Return xmlDoc
        End Function

        Public Shared Function XmlAppendNode(xmlDoc As XmlDocument, parent As XmlNode, name As String, value As String) As XmlNode
            Return XmlAppendNode(xmlDoc, parent, name, New List(Of XmlNodeAttribute), value)
        End Function

        Public Shared Function XmlAppendNode(xmlDoc As XmlDocument, parent As XmlNode, name As String, attributes As List(Of XmlNodeAttribute), value As String) As XmlNode
            Dim xNode As XmlElement = xmlDoc.CreateElement(name)
            For Each attribute In attributes
                ' SetAttribute replaces an existing attribute of the same name, so a name repeated
                ' in the list keeps its last value.
                xNode.SetAttribute(attribute.Name, attribute.Value)
            Next
            ' InnerText escapes markup characters, so a value such as "a<b" is stored as text
            ' rather than parsed as XML.
            xNode.InnerText = value
            ' Returns the appended element so callers can attach children to it.
            Return parent.AppendChild(xNode)
        End Function

        Public Shared Sub XmlResponseToPage(xmlDoc As XmlDocument, bEndResponse As Boolean)
            Dim oHttpResponse As HttpResponse = HttpContext.Current.Response
            ' Clear discards anything already buffered so the page holds only this XML. End stops
            ' further processing of the request, so code after a call with True does not run.
            oHttpResponse.Clear()
            oHttpResponse.ContentType = "text/xml"
            oHttpResponse.Write(xmlDoc.OuterXml)
            If bEndResponse Then oHttpResponse.End()
        End Sub
    End Class
End Namespace

Namespace HelpersObnorelPublic.Crypt
    Public Class MD5
        Public Enum MD5Format
            Hex
        End Enum

        ' Hex: lower-case hexadecimal of the hash of the text's UTF-8 bytes.
        Public Shared Function MD5Hash(text As String, format As MD5Format) As String
            Using oMD5 = System.Security.Cryptography.MD5.Create()
                ' The result is 32 lower-case characters: BitConverter writes the 16 bytes as
                ' upper-case pairs joined by dashes, which are then removed and lowered.
                Return BitConverter.ToString(oMD5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
            End Using
        End Function
    End Class

    ' AES whose key and IV are the given strings' bytes; the cipher text travels as Base64.
    Public Class AES
        Private ReadOnly oAes As System.Security.Cryptography.Aes, oEncoding As Encoding

        Public Sub New(key As String, iv As String, keySize As Integer, mode As System.Security.Cryptography.CipherMode, encoding As Encoding)
            oEncoding = encoding
            oAes = System.Security.Cryptography.Aes.Create()
            ' Key and IV must have valid AES byte lengths (16, 24 or 32 for the key, 16 for the
            ' IV), or the assignment throws. A 32-character hex key under UTF-8 is 32 bytes, which
            ' gives AES-256.
            oAes.KeySize = keySize
            oAes.Mode = mode
            oAes.Key = encoding.GetBytes(key)
            oAes.IV = encoding.GetBytes(iv)
        End Sub

        Public Function EncryptData(data As String) As String
            Dim bytes = oEncoding.GetBytes(data)
            Return Convert.ToBase64String(oAes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Function

        Public Function DecryptData(data As String) As String
            Dim bytes = Convert.FromBase64String(data)
            ' Each call builds a new transform with the default PKCS7 padding. Bad Base64 throws
            ' FormatException, and a wrong key usually fails the padding check with a
            ' CryptographicException.
            Return oEncoding.GetString(oAes.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
        End Function
    End Class
End Namespace
