' Signs an XML element by SHA-512 hashing a secret key prefixed to its markup with spaces and line
' breaks stripped, then appending the lowercase hex digest as a Hash child of that same element,
' which is also returned.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.Linq

Public Module LeapEncryption

    Private secretKey As String = "YOUR-SECRET-KEY"

    Public Function AddHash(xmlElement As XElement) As XElement
        Dim xmlString = xmlElement.ToString(SaveOptions.DisableFormatting)

        ' Spaces inside text and attribute values are removed too, not just those between tags.
        xmlString = xmlString.Replace(" ","").Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "")
        
        xmlString = secretKey & xmlString 

        Dim hash As String = BitConverter.ToString(ComputeHash(xmlString)).Replace("-", "").ToLower()

        xmlElement.Add(New XElement("Hash", hash))

        Return xmlElement
    End Function

    Public Function ComputeHash(sString as String) As Byte()
        Dim oEncoding As UTF8Encoding = New UTF8Encoding
        Dim sha512 As SHA512Managed = New SHA512Managed

        Return sha512.ComputeHash(oEncoding.GetBytes(sString))
    End Function
End Module
