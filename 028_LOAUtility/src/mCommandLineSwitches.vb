' Handlers for command-line switches, each receiving the whole argument array with the switch
' itself first. P and W change the show state of a window found by process id or by process name.
' C picks one of three executables from a numeric constant and, if instances are running, shows
' fRunningApplications until they are gone. It then writes a result code to standard output.
' Malformed arguments are only logged at debug level and nothing is done.
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Module mCommandLineSwitches
   Private ReadOnly _logger As ILogger = LoggerFactory.Create("mCommandLineSwitches")
   Friend Sub CommandLineSwitchP(sArgs() As String)
      If sArgs.Length <> 3 Then
         _logger.Debug($"Invalid Command line. Syntax ({sArgs.First.ToUpper} [ProcessID] [WindowState])")
         Return
      End If
      If Not IsNumeric(sArgs(1)) Then
         _logger.Debug("Invalid Argument: Process ID needs to be a number")
         Return
      End If
      If Not IsNumeric(sArgs(2)) Then
         _logger.Debug("Invalid Argument: Window State needs to be a number")
         Return
      End If

      ' IsNumeric also accepts decimals, which CInt rounds, so "2.5" becomes 2.
      Dim iProcessID As Integer = CInt(sArgs(1))
      ' The number is converted straight to the enum without a range check, so any integer is
      ' passed on.
      Dim iWindowsState As Global.BrilaTro.Tools.WindowsAPI.WindowsAPI.ShowWindowCommands = CInt(sArgs(2))
      BrilaTro.Tools.WindowsAPI.WindowsAPI.ChangeApplicationWindow(iProcessID, iWindowsState)


   End Sub

   Friend Sub CommandLineSwitchW(sArgs() As String)
      If sArgs.Length <> 3 Then
         _logger.Debug($"Invalid Command line. Syntax ({sArgs.First.ToUpper} [ProcessName] [WindowState])")
         Return
      End If

      If Not IsNumeric(sArgs(2)) Then
         _logger.Debug("Invalid Argument: Window State needs to be a number")
         Return
      End If

      Dim iWindowsState As Global.BrilaTro.Tools.WindowsAPI.WindowsAPI.ShowWindowCommands = CInt(sArgs(2))
      BrilaTro.Tools.WindowsAPI.WindowsAPI.ChangeApplicationWindow(sArgs(1), iWindowsState)
   End Sub

   Friend Sub CommandLineSwitchC(sArgs() As String)
      ' Stays -1 unless the flow reaches the success line, so invalid arguments, an unknown
      ' constant, a cancelled dialog or an exception all report -1.
      Dim iFunctionResult As BrilaTro.LEAPFunctionResult = -1
      Try
         If sArgs.Length <> 2 Then
            _logger.Debug($"Invalid Command line. Syntax ({sArgs.First.ToUpper} [ProcessConstant])")
            Exit Sub
         End If
         If Not IsNumeric(sArgs(1)) Then
            _logger.Debug("Invalid Argument: Application Constant needs to be numeric")
            Exit Sub
         End If
         Using fRunningApps = New fRunningApplications
            ' The string argument is compared numerically with the integer cases, so "1" and "1.0"
            ' both select the first case.
            Select Case sArgs(1)
               Case 1
                  fRunningApps.ApplicationsToCheck.Add("Winword.exe")

               Case 3
                  fRunningApps.ApplicationsToCheck.Add("Excel.exe")

               Case 2
                  fRunningApps.ApplicationsToCheck.Add("Outlook.exe")

               Case Else
                  _logger.Debug("Invalid Argument: Unknown Office Application")
                  Exit Sub
            End Select
            fRunningApps.CollectRunningApps()
            ' With nothing running the dialog is skipped and success is reported at once.
            ' Cancelling it exits with -1.
            If fRunningApps.ProcessRunning.Count <> 0 Then
               If fRunningApps.ShowDialog() <> DialogResult.OK Then Exit Sub
            End If
         End Using
         iFunctionResult = BrilaTro.LEAPFunctionResult.Success
      Catch ex As Exception
         _logger.Error(ex)
         ShowUnexpectedError(ex, "Northwind")
      Finally
         ' Runs even after Exit Sub, so the caller always receives a code on standard output.
         Console.Out.Write(iFunctionResult)
      End Try
   End Sub

End Module
