' Message contract for file transfers: FileName, FirmId and Length travel as headers and
' FileStream forms the body, so identity and size are readable before the stream is consumed.
Option Explicit On

Imports System.IO
Imports System.ServiceModel

<System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
 MessageContract(WrapperName:="RemoteFileInfo", WrapperNamespace:="http://bratania.example/svc", IsWrapped:=True)> _
Public Class RemoteFileInfo

    <MessageHeader([Namespace]:="http://bratania.example/svc")> _
    Public FileName As String

    <MessageHeader([Namespace]:="http://bratania.example/svc")> _
    Public FirmId As Guid

    <MessageHeader([Namespace]:="http://bratania.example/svc")> _
    Public Length As Long

    ''' <summary>
    ''' The only body member; WCF streaming needs the stream to be the sole body element, so other
    ''' data must go in headers.
    ''' </summary>
    <MessageBodyMember([Namespace]:="http://bratania.example/svc", Order:=0)> _
    Public FileStream As Stream

    ''' <summary>
    ''' Used by the client overloads, which fill the fields one at a time.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(FileName As String, FirmId As Guid, Length As Long, FileStream As Stream)
        Me.FileName = FileName
        Me.FirmId = FirmId
        Me.Length = Length
        Me.FileStream = FileStream
    End Sub
End Class
