Imports System.IO
Imports System.Xml.Linq
Imports Xunit

Public Class LOAUtilityTests
    Implements IDisposable

    Private ReadOnly _desktop As New DesktopInstall()

    Public Sub Dispose() Implements IDisposable.Dispose
        _desktop.Dispose()
    End Sub

    <Fact>
    Public Sub RequestFile_WithAnUnknownAction_IsRunAndRemovedWithoutAResponse()
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Unknown.xml"), <LEAP_Data><Action>Make_Coffee</Action></LEAP_Data>)
        DesktopInstall.Save(Path.Combine(_desktop.Work, "Notes.txt"), <LEAP_Data><Action>Make_Coffee</Action></LEAP_Data>)

        _desktop.Run("Unknown.xml Notes.txt")

        Assert.False(File.Exists(Path.Combine(_desktop.Work, "Unknown.xml")))
        Assert.False(File.Exists(Path.Combine(_desktop.Work, "Response_Unknown.xml")))
        Assert.True(File.Exists(Path.Combine(_desktop.Work, "Notes.txt")))
    End Sub
End Class
