Imports System.Runtime.InteropServices

Public Module RecipientExtensions

    ' This is a simple convenience function.
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetRecipientSMTPAddress(r As Microsoft.Office.Interop.Outlook.Recipient) As String
        Const PR_SMTP_ADDRESS As String = _
        "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
        Dim strSMTPAddress As String = Nothing
        Dim objPA As Microsoft.Office.Interop.Outlook.PropertyAccessor
        objPA = r.PropertyAccessor
        ' An unresolved recipient is resolved first. The SMTP address property is then read
        ' through its PropertyAccessor, which goes to ComObjects.Release before the string is
        ' returned.
        If Not r.Resolved Then r.Resolve()
        strSMTPAddress = objPA.GetProperty(PR_SMTP_ADDRESS)
        ElriZa.Services.Utils.ComObjects.Release(objPA)
        Return strSMTPAddress
    End Function
End Module
