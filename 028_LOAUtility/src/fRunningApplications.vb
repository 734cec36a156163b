' Shows a dialog listing the running processes, in the current session, of the executables named
' in ApplicationsToCheck. It refreshes that list every second and closes itself with OK once none
' of them remain. CollectRunningApps rebuilds ProcessRunning from those names. LoadApps, driven by
' the timer tick, calls it and then redraws the tree through AddAppsToList. Entering or clicking
' the tree pauses the timer and activating the form resumes it. After ten seconds a force-close
' button appears that closes or kills every listed process.
Imports System.ComponentModel
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports BrilaTro.Classes.General
Imports BrilaTro.Public
Imports BrilaTro.Tools.WindowsAPI
Public Class fRunningApplications

#Region "Variables / Constants / Properies"
   Private WithEvents m_oTimer As Timer
   Public Property ApplicationsToCheck As New List(Of String)
   Public Property ProcessRunning As New List(Of ProcessToClose)
   ''' <summary>
   ''' Delay after Load before the force-close button is offered, measured by m_oSW.
   ''' </summary>
   Private ReadOnly m_oTimeOut As TimeSpan = New TimeSpan(0, 0, 10)
   Private m_oSW As Stopwatch = Nothing
   Private _logger As ILogger = LoggerFactory.Create("fRunningApplications")
#End Region

   Private Sub fRunningApplications_Activated(sender As Object, e As EventArgs) Handles Me.Activated
      EnableDisableTimer(True)
   End Sub

   Private Sub fRunningApplications_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      _logger = LoggerFactory.Create("fRunningApplications")
      Me.Text = ApplicationName & " Repair"
      Me.lblHeader.Text = ApplicationName & " Repair"
      Me.pbHeader.Image = Bitmap.FromHicon(ApplicationIcon.Handle)
      Me.Icon = ApplicationIcon
      WindowsAPI.CentreFormInLEAP(Me)
      m_oTimer = New Timer() With {
         .Enabled = True,
         .Interval = 1000
      }
      m_oTimer.Start()
      ' The stopwatch starts at Load and is never reset, so the timeout counts from first display
      ' rather than from each reactivation.
      m_oSW = Stopwatch.StartNew()

      ' One image list is shared by all nodes across refreshes, and AddAppsToList adds icons to it
      ' by key.
      tvApps.ImageList = New ImageList()

      LoadApps()

   End Sub

   Private Sub btnCancelUpdate_Click(sender As Object, e As EventArgs) Handles btnCancelUpdate.Click
      m_oTimer.Stop()
      Me.DialogResult = DialogResult.Cancel
   End Sub

   Private Sub LoadApps()
      Try
         ' Ticks may still arrive while the form is being torn down, so a disposed form is left
         ' untouched.
         If IsDisposed Then Return
         CollectRunningApps()
         tvApps.BeginUpdate()
         tvApps.Nodes.Clear()
         AddAppsToList()
         ' Setting DialogResult on a modal form closes it, so ShowDialog returns OK as soon as a
         ' refresh finds nothing left running.
         If tvApps.Nodes.Count = 0 Then
            Me.DialogResult = DialogResult.OK
            Return
         End If

         ' Once ten seconds have passed the button is shown and nothing hides it again.
         If m_oSW.Elapsed >= m_oTimeOut Then
            btnForceClose.Visible = True
         End If
      Catch ex As Exception
         m_oTimer.Stop()
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      Finally
         ' Runs on the early OK return and after errors too, so redrawing is always resumed.
         tvApps.EndUpdate()
      End Try
   End Sub

   Private Sub AddAppsToList()
      Dim oNodes = New List(Of TreeNode)()
      Try
         If IsNothing(ProcessRunning) Then Return
         For Each oProcess In ProcessRunning
            For Each image In oProcess.ImageList
               ' Keys already in the shared list are skipped, so an icon enters it only once
               ' across processes and refreshes.
               If tvApps.ImageList.Images.ContainsKey(image.Key) Then
                  Continue For
               End If
               tvApps.ImageList.Images.Add(image.Key, image.Value)
            Next
            oNodes.Add(oProcess.ToTreeNode())
         Next
         ' Nodes are added only after all their images are registered, so their image keys
         ' resolve.
         tvApps.Nodes.AddRange(oNodes.ToArray())
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      End Try
   End Sub

   Private Sub m_oTimer_Tick(sender As Object, e As EventArgs) Handles m_oTimer.Tick
      LoadApps()
   End Sub

   Private Sub btnForceClose_Click(sender As Object, e As EventArgs) Handles btnForceClose.Click
      Try

         ' Refresh is resumed so that, once the processes are gone, a later tick closes the dialog
         ' with OK.
         EnableDisableTimer(True)
         Me.Cursor = Cursors.WaitCursor
         For Each oProcess In ProcessRunning
            ' Drops cached process data so HasExited reflects the current state.
            oProcess.Process.Refresh()
            If (Not oProcess.Process.HasExited) Then
               oProcess.Process.CloseMainWindow()
               ' Each process gets up to five seconds to close gracefully before it is killed, so
               ' the UI can block for five seconds per listed process.
               oProcess.Process.WaitForExit(CInt(New TimeSpan(0, 0, 5).TotalMilliseconds))
               If Not oProcess.Process.HasExited Then
                  oProcess.Process.Kill()
               End If
            End If
         Next
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      End Try
      Me.Cursor = Cursors.Default

   End Sub

   Public Sub CollectRunningApps()
      Try
         ' Cleared on each call so the list mirrors only what is running now.
         ProcessRunning.Clear()
         For Each sProcess In ApplicationsToCheck
            ' GetProcessesByName takes names without extension, so "Excel.exe" is searched as
            ' "Excel". Replace is case-sensitive. Processes in other logon sessions are excluded.
            Dim oRunnningProcesses As IEnumerable(Of Process) = Process.GetProcessesByName(sProcess.Replace(".exe", "")).Where(Function(oRecord) oRecord.SessionId = Process.GetCurrentProcess().SessionId)
            For Each oProcess In oRunnningProcesses
               If Not oProcess.HasExited Then
                  ProcessRunning.Add(New ProcessToClose(oProcess))
               End If
            Next
         Next
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      End Try
   End Sub

   Private Sub tvApps_DoubleClick(sender As Object, e As EventArgs) Handles tvApps.DoubleClick
      Try
         ' Sender is accessed late-bound, and only nodes whose Tag is an IntPtr are brought to the
         ' front. A missing selection throws and lands in the handler below.
         If Not sender.selectedNode.Tag.GetType() Is GetType(IntPtr) Then Return
         WindowsAPI.BringWindowToFront(sender.SelectedNode.Tag)
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      End Try
   End Sub

   ''' <summary>
   ''' The tree is rebuilt on every tick, so refresh pauses while the user works with it. Activated
   ''' turns it back on.
   ''' </summary>
   Private Sub tvApps_Enter(sender As Object, e As EventArgs) Handles tvApps.Enter, tvApps.Click
      EnableDisableTimer(False)
   End Sub

   Private Sub EnableDisableTimer(bEnabled As Boolean)
      Try
         ' Does nothing if called before Load has created the timer.
         If IsNothing(m_oTimer) Then Return
         m_oTimer.Enabled = bEnabled
         _logger.Debug($"Timer: {IIf(bEnabled, "Enabled", "Disabled")}")
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      End Try
   End Sub

End Class
