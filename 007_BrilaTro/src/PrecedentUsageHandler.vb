' Builds precedent-usage XML from the request's ids and type plus the active Word window's
' position and size. The XML is saved as a timestamped file in the Office-to-LEAP request folder.
' The handler returns the path where a response with the same file name is expected in the
' response folder, without waiting for or reading it.
Imports System.Threading
Imports System.Threading.Tasks
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools.XML
Imports ElriZa.Services.Communication
Imports MediatR

Public Class PrecedentUsageHandler
    Implements IRequestHandler(Of PrecedentUsageRequest, String)

    Public Function Handle(request As PrecedentUsageRequest, cancellationToken As CancellationToken) As Task(Of String) Implements IRequestHandler(Of PrecedentUsageRequest, String).Handle
        Dim wApp As Microsoft.Office.Interop.Word.Window = CType(Word.WordApplication.ActiveWindow, Microsoft.Office.Interop.Word.Window)
        ' The window's Left, Top, Width and Height map straight onto the rectangle's X, Y, Width
        ' and Height.
        Dim windowScreenPosition As New System.Drawing.Rectangle(wApp.Left, wApp.Top, wApp.Width, wApp.Height)
        Dim xd As System.Xml.Linq.XElement = WordXMLToLEAP.GetPrecedentUsageXML(request.InternalGUID, request.PrecedentId, request.PrecedentType, windowScreenPosition)

        Dim sDateTimeRequest As String = Now.ToString("yyyyMMddHHmmssfffffff")
        ' Request and response files share this timestamped name, which is how the returned
        ' response path is paired with the saved request.
        Dim sRequestFilename As String = String.Format("DocToLeap_{0}.xml", sDateTimeRequest)
        Dim sRequestPath As String = IO.Path.Combine(My.DirectoryPaths.Office2LEAP_Request.FullName, sRequestFilename)
        Dim sResponsePath As String = IO.Path.Combine(My.DirectoryPaths.Office2LEAP_Response.FullName, sRequestFilename)
        SaveXML(sRequestPath, xd)
        Return Task.FromResult(sResponsePath)
    End Function
End Class
