' Takes a scanned document path from the first command-line argument, copies that file under a
' GUID name into the current user's Cu folder, then writes an XML import request naming the copy
' into the user's Office2LEAP\Request folder. Main runs these steps in order and stops at the
' first Failure; each step catches its own exceptions and returns Failure instead of throwing.
' HandleScanSnapFile must run before WriteLEAPXML, because it sets mFilePaths.ScanSnapFile, which
' both LEAPFile and the request's Name element read.
Option Explicit On
Option Infer On
Option Strict On

Imports System.IO
Imports System.Xml.Linq

Friend Module mMain

    ''' <summary>
    ''' Main Routine for the application
    ''' </summary>
    ''' <remarks>If successful, application should always launch</remarks>
    Public Sub Main()

        ' Starts as Failure so every early Exit Try is traced as Failure.
        Dim eResult As mTools.LEAPFunctionResult = mTools.LEAPFunctionResult.Failure, sCommand As String = String.Empty, sLEAPFile As String = String.Empty

        Try
            If mTools.GetCommandLine(sCommand) = mTools.LEAPFunctionResult.Failure Then Exit Try

            If HandleScanSnapFile(sCommand, sLEAPFile) = mTools.LEAPFunctionResult.Failure Then Exit Try

            If WriteLEAPXML(sLEAPFile) = mTools.LEAPFunctionResult.Failure Then Exit Try

            eResult = mTools.LEAPFunctionResult.Success

        Catch ex As Exception
            mTools.WriteDebugInfo(ex.Message)
        End Try

        ' Traced on every path; the result is not returned to the caller.
        mTools.WriteDebugInfo("LEAPScan: " & eResult.ToString)
    End Sub

    ''' <summary>
    ''' Write the Import Request XML for the copied document
    ''' </summary>
    ''' <param name="sLEAPFile">Path of the copied document</param>
    Private Function WriteLEAPXML(ByVal sLEAPFile As Object) As mTools.LEAPFunctionResult

        Dim eResult As mTools.LEAPFunctionResult = mTools.LEAPFunctionResult.Failure, xResult As XElement = Nothing

        Dim sLEAPToken As XName = XNamespace.Get(String.Empty).GetName("LEAP_Data"), sActionToken As XName = XNamespace.Get(String.Empty).GetName("Action")
        Dim sLEAPPath As XName = XNamespace.Get(String.Empty).GetName("Saved_Copy_Path"), sNameToken As XName = XNamespace.Get(String.Empty).GetName("Name")
        Dim xLEAP_DATA As New XElement(sLEAPToken), xAction As XElement, xSavedCopy As XElement, xFileName As XElement

        xAction = New XElement(sActionToken)

        xAction.Add("Import_Scanned_Document")

        xLEAP_DATA.Add(xAction)

        xResult = New XElement(xLEAP_DATA)
        Try
            xSavedCopy = New XElement(sLEAPPath)
            ' sLEAPFile is the full path of the GUID copy, added as the element's text.
            xSavedCopy.Add(sLEAPFile)
            xResult.Add(xSavedCopy)
            xFileName = New XElement(sNameToken)
            xFileName.Add(System.IO.Path.GetFileNameWithoutExtension(mFilePaths.ScanSnapFile.FullName))
            xResult.Add(xFileName)

            ' Name is DocToLeap plus a 21-digit timestamp (14 digits to the second, 7 fractional),
            ' so separate runs get distinct request files.
            If mTools.SaveXML(Path.Combine(mTools.EnsureDirectoryExists(Path.Combine(My.DirectoryPaths.CDEUser.FullName, "Office2LEAP\Request")).ToString, "DocToLeap" & Now.ToString("yyyyMMddHHmmssfffffff") & ".xml"), xResult) = mTools.LEAPFunctionResult.Failure Then Exit Try

            eResult = mTools.LEAPFunctionResult.Success

        Catch ex As Exception
            mTools.ErrorHandler(ex)
        End Try

        xResult = Nothing

        Return eResult

    End Function

    ''' <summary>
    ''' Copy the ScanSnap File to a Unique GUID File and set the global ScanSnap File and LEAP File Paths
    ''' </summary>
    ''' <param name="sCommand">Path of the scanned document</param>
    ''' <returns>sLEAPFile</returns>
    Private Function HandleScanSnapFile(ByVal sCommand As String, ByRef sLEAPFile As String) As mTools.LEAPFunctionResult

        Dim eResult As mTools.LEAPFunctionResult = mTools.LEAPFunctionResult.Failure

        Try
            ' Set before the existence check so later steps can read the shared path.
            mFilePaths.ScanSnapFile = New FileInfo(sCommand)

            mTools.WriteDebugInfo(String.Format("ScanSnap File Exists: {0}", mFilePaths.ScanSnapFile.Exists.ToString))

            If Not mFilePaths.ScanSnapFile.Exists Then Exit Try

            ' Without Last.dat in the NetClient folder the current user cannot be resolved, so the
            ' user is shown a message and nothing is copied.
            If Not mFilePaths.Last.Exists Then
                Call MsgBox(My.Resources.MessageStartLEAP, CType(MsgBoxStyle.OkOnly + MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, MsgBoxStyle), My.Application.Info.ProductName)
                Exit Try
            End If

            ' Each read of LEAPFile makes a new GUID name, so the path is read once and reused for
            ' both the copy and the request.
            sLEAPFile = mFilePaths.LEAPFile.FullName

            mFilePaths.ScanSnapFile.CopyTo(sLEAPFile)

            eResult = mTools.LEAPFunctionResult.Success

        Catch ex As Exception
            mTools.ErrorHandler(ex)
        End Try

        Return eResult
    End Function

End Module
