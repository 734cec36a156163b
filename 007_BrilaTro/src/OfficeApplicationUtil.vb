Imports System.Runtime.InteropServices

''' <summary>
''' Word turns calls away (a COM error) while it is busy with a dialog or an edit; asking it
''' for something small tells whether it takes calls.
''' </summary>
Public Module WordApplicationUtil

    Public Function IsWordApplicationBusy(ByVal oWordApplication As Object) As Boolean
        Try
            Dim iCount As Integer = oWordApplication.Documents.Count
            Return False
        Catch ex As COMException
            Return True
        End Try
    End Function

End Module

''' <summary>Excel tells through Ready whether it takes calls; this waits until it does.</summary>
Public Module ExcelApplicationUtil

    ''' <summary>True once Excel is ready, False when it is not within iTimeoutMilliseconds.</summary>
    Public Function WaitForExcelApplication(ByVal oExcelApplication As Object, ByVal iTimeoutMilliseconds As Integer) As Boolean
        Dim oStopwatch As Stopwatch = Stopwatch.StartNew()
        Do
            Try
                If CBool(oExcelApplication.Ready) Then Return True
            Catch ex As COMException
            End Try
            If oStopwatch.ElapsedMilliseconds >= iTimeoutMilliseconds Then Return False
            Threading.Thread.Sleep(100)
        Loop
    End Function

End Module
