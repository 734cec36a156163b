' Shared helpers for a Windows Forms application: preparing forms and list views from XML layout
' elements, owner-drawing list rows and headers, finding processes and restoring their windows,
' formatting phone numbers, byte sizes and underlined rich-text runs, and mapping enum
' descriptions. Option Compare Text makes string = and <> comparisons case-insensitive here, which
' affects the default form-name lookup and the matching of column titles. The list-preparation
' routines read columns from a form element. If the list ends up with no columns, they retry with
' the same-named entry in the DefaultAutomationSettings resource. The window-raising routines find
' process ids and, after half a second on a task, call ChangeApplicationWindow with SW_SHOWNORMAL.
Option Compare Text

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Imports System.Drawing.Drawing2D

Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Imports BrilaTro.Tools.WindowsAPI

Imports Microsoft.Win32

Namespace Tools
Public Module Toolbox
    Private Const SPI_GETFOREGROUNDLOCKTIMEOUT As Integer = 8192
    Private Const SPI_SETFOREGROUNDLOCKTIMEOUT As Integer = 8193
    Private Const SPIF_UPDATEINIFILE As Integer = 1
    ''' <summary>
    ''' The handle value -1, passed as hWndInsertAfter to SetWindowPos, places a window above all
    ''' non-topmost windows.
    ''' </summary>
    Private ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

    Private Declare Function SetWindowPos Lib "User32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(Toolbox))
    ''' <summary>
    ''' Nullable so that "not yet read" is distinct from any real id; the ProcessId property fills
    ''' it on first use and reuses it afterwards.
    ''' </summary>
    Private _processId As Integer?

    ''' <summary>
    ''' On and Off pick which value ForegroundLockTimeoutSwitch writes to the registry, and GetValue
    ''' makes it read instead. The numeric values are not the values written.
    ''' </summary>
    Public Enum ForegroundLockTimeoutState As Integer
        [On] = 0
        Off = -1
        GetValue = 1
    End Enum

    ''' <summary>
    ''' Sets the application icon and name and hides the maximize and minimize boxes. oFormXML is
    ''' only tested for Nothing. Any failure is rethrown as a BrilaTroException that keeps the
    ''' message and the inner exception.
    ''' </summary>
    Public Sub PrepareForm(ByRef oForm As Form, Optional oFormXML As System.Xml.Linq.XElement = Nothing)
        Try
            With oForm
                .Icon = My.AutomationSettings.ApplicationIcon
                .Text = My.AutomationSettings.ApplicationName
                .MaximizeBox = False
                .MinimizeBox = False

                If IsNothing(oFormXML) Then Exit Sub
            End With
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Throws if obj is not a BaseRowData, or if it is Nothing.
    ''' </summary>
    Public Function ImageSetter(ByVal obj As Object) As String
        Return CType(obj, BaseRowData).ImageKey
    End Function

    ''' <summary>
    ''' Fills the row rectangle with a horizontal gold-to-fuchsia gradient and draws a 2-pixel
    ''' light-grey line along its bottom edge. It always returns True, and neither e nor model is
    ''' read.
    ''' </summary>
    Public Function RenderItem(ByVal e As DrawListViewItemEventArgs, ByVal g As Graphics, ByVal r As Rectangle, ByVal model As Object) As Boolean
        Using linGrBrush As New LinearGradientBrush(r, Color.Gold, Color.Fuchsia, LinearGradientMode.Horizontal)
            g.FillRectangle(linGrBrush, r)
        End Using

        Using oPen As New Pen(Color.FromArgb(221, 221, 221), 2)
            g.DrawLine(oPen, _
                   New Point(r.Left, r.Bottom),
                   New Point(r.Right, r.Bottom))
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Only the text alignment of the column at columnIndex changes.
    ''' </summary>
    Public Sub SetObjectListViewColumn(ByRef oListView As BrightIdeasSoftware.ObjectListView, columnIndex As Integer, textAlign As HorizontalAlignment, Optional renderer As BrightIdeasSoftware.BaseRenderer = Nothing)
        oListView.GetColumn(columnIndex).TextAlign = textAlign
    End Sub

    ''' <summary>
    ''' Paints a column header by hand: a grey bottom border and right divider, then the header text
    ''' aligned to match the column and padded by one space width on each side.
    ''' </summary>
    Public Sub DrawObjectListViewHeader(ByRef e As DrawListViewColumnHeaderEventArgs, ByVal itemFont As Font, Optional sort As Boolean = False)
        Dim newBounds As Rectangle

        ' don't draw the standard list header
        e.DrawDefault = False

        ' set the smoothing mode to high quality
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

        newBounds = e.Bounds
        newBounds.Width -= 1
        newBounds.Height -= 1

        Using oPen As New Pen(Color.FromArgb(221, 221, 221), 2)
            ' The line is drawn one pixel above Bounds.Bottom so the 2-pixel pen stays inside the
            ' header cell; the second line is the divider on the right edge.
            e.Graphics.DrawLine(oPen, _
                            New Point(e.Bounds.Left, e.Bounds.Bottom - 1),
                            New Point(e.Bounds.Right, e.Bounds.Bottom - 1))

            e.Graphics.DrawLine(oPen, _
                        New Point(e.Bounds.Right, e.Bounds.Top),
                        New Point(e.Bounds.Right, e.Bounds.Bottom))
        End Using

        Dim flags As TextFormatFlags

        ' Center and Left map to their flags, and Right or any other value draws right-aligned;
        ' every case is vertically centered.
        Select Case e.Header.TextAlign
            Case HorizontalAlignment.Center
                flags = TextFormatFlags.Top Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
            Case HorizontalAlignment.Left
                flags = TextFormatFlags.Top Or TextFormatFlags.Left Or TextFormatFlags.VerticalCenter
            Case Else
                flags = TextFormatFlags.Top Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter
        End Select

        Dim sText As String = e.Header.Text()
        ' The padding is the width of a single space measured in the header font, while the text
        ' itself is drawn in itemFont.
        Dim w As Integer = TextRenderer.MeasureText(" ", e.Font).Width

        ' Inflate with a negative width shrinks both sides. For example, bounds at X=0 with
        ' Width=100 and w=4 become X=4 with Width=92.
        newBounds = Rectangle.Inflate(e.Bounds, -w, 0)
        TextRenderer.DrawText(e.Graphics, sText, itemFont, newBounds, e.ForeColor, flags)
    End Sub

    ''' <summary>
    ''' Turns on owner drawing for both header and rows, so the header and row painting come from
    ''' the list's draw handlers. Each call assigns a new Segoe UI 9 font.
    ''' </summary>
    Public Sub SetObjectListView(ByRef oListView As BrightIdeasSoftware.ObjectListView, ByVal RowHeight As Integer)
        Try
            oListView.OwnerDrawnHeader = True
            oListView.OwnerDraw = True
            oListView.ShowGroups = False
            oListView.RowHeight = RowHeight
            oListView.Font = New Font("Segoe UI", 9)
            oListView.FullRowSelect = True
            oListView.SelectedBackColor = Color.FromArgb(205, 230, 247)
            oListView.SelectedForeColor = Color.Black
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless all three arguments are set; oForm and oFormXML are only checked, not
    ''' read. The row height is fixed at 45, and RebuildColumns applies the column set.
    ''' </summary>
    Public Sub PrepareObjectViewListOnForm(ByRef oForm As Object, oListView As BrightIdeasSoftware.ObjectListView, oFormXML As System.Xml.Linq.XElement)
        Try
            If IsNothing(oForm) Then Exit Sub
            If IsNothing(oListView) Then Exit Sub
            If IsNothing(oFormXML) Then Exit Sub

            oListView.ShowGroups = False
            oListView.RowHeight = 45
            oListView.FullRowSelect = True
            oListView.SelectedBackColor = Color.FromArgb(205, 230, 247)
            oListView.SelectedForeColor = Color.Black

            oListView.RebuildColumns()
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' oForm is late-bound, so SortDirection and Name are resolved at run time on whatever object
    ''' is passed.
    ''' </summary>
    Public Sub PrepareListOnForm(ByRef oForm As Object, oListView As ListView, oFormXML As System.Xml.Linq.XElement)
        Try
            If IsNothing(oForm) Then Exit Sub
            If IsNothing(oListView) Then Exit Sub
            If IsNothing(oFormXML) Then Exit Sub

            ' Takes the value of the first SortDirection child, or Nothing if there is none.
            oForm.SortDirection = oFormXML.<SortDirection>.Value

            ' Order is compared as a number, so a column with Order "2" sorts before one with Order
            ' "10".
            For Each oColumnXML In oFormXML.<Columns>.Elements().OrderBy(Function(oRecord) Val(oRecord.@Order))
                ' Val of a missing Order gives 0, so such columns sort first; OrderBy is stable,
                ' so ties keep document order. A non-numeric Width throws, which is rewrapped
                ' below.
                Dim oListViewColumn = New System.Windows.Forms.ColumnHeader() With {
                    .Text = oColumnXML.@Text,
                    .Width = CInt(oColumnXML.@Width)
                }

                oListView.Columns.Add(oListViewColumn)
            Next
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' Finally runs even after the early Exit Sub statements. Passing Nothing for oFormXML
            ' therefore still loads the default entry whose Name equals oForm.Name, compared
            ' case-insensitively.
            If Not IsNothing(oForm) AndAlso Not IsNothing(oListView) AndAlso oListView.Columns.Count = 0 Then
                Dim sDefaultFormName As String = oForm.Name
                Dim oXMLForm As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(My.Resources.DefaultAutomationSettings).<Forms>.Elements().Where(Function(oRecord) oRecord.@Name = sDefaultFormName).FirstOrDefault

                If Not IsNothing(oXMLForm) Then PrepareListOnForm(oForm, oListView, oXMLForm)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' With isStaticHeaders False, one OLVColumn is added per XML column, and its AspectName is set
    ''' to the title so it binds to the property of that name. With True, only the widths of
    ''' existing columns are updated.
    ''' </summary>
    Public Sub PrepareObjListOnForm(ByRef oForm As Object, ByRef oListView As BrightIdeasSoftware.ObjectListView, isStaticHeaders As Boolean, oFormXML As System.Xml.Linq.XElement)
        Try
            If IsNothing(oForm) Then Exit Sub
            If IsNothing(oListView) Then Exit Sub
            If IsNothing(oFormXML) Then Exit Sub

            oForm.SortDirection = oFormXML.<SortDirection>.Value

            For Each oColumnXML In oFormXML.<Columns>.Elements().OrderBy(Function(oRecord) Val(oRecord.@Order))
                If Not isStaticHeaders Then
                    Dim oListViewColumn = New BrightIdeasSoftware.OLVColumn() With {
                        .Text = oColumnXML.@Text,
                        .Width = CInt(oColumnXML.@Width),
                        .AspectName = oColumnXML.@Text
                    }

                    oListView.Columns.Add(oListViewColumn)
                Else
                    ' Only the first column whose title matches is resized, and XML columns with
                    ' no existing match are ignored.
                    For Each oListViewColumn As BrightIdeasSoftware.OLVColumn In oListView.Columns
                        If oListViewColumn.Text = oColumnXML.@Text Then
                            oListViewColumn.Width = CInt(oColumnXML.@Width)
                            Exit For
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' This runs on every exit, as in PrepareListOnForm, and recurses with the default
            ' entry unless headers are static. The recursion ends only if that entry leaves the list with at least one
            ' column.
            If Not isStaticHeaders AndAlso Not IsNothing(oForm) AndAlso Not IsNothing(oListView) AndAlso oListView.Columns.Count = 0 Then
                Dim sDefaultFormName As String = oForm.Name
                Dim oXMLForm As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Parse(My.Resources.DefaultAutomationSettings).<Forms>.Elements().Where(Function(oRecord) oRecord.@Name = sDefaultFormName).FirstOrDefault

                If Not IsNothing(oXMLForm) Then PrepareObjListOnForm(oForm, oListView, isStaticHeaders, oXMLForm)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id of the first process with the given name in the caller's terminal session, or
    ''' -1 if none matches. On error, it logs and shows the error and returns whatever id it had
    ''' found.
    ''' </summary>
    Public Function GetProcessID(sEXEName As String) As Integer
        Dim iProcID As Long = -1
        Dim oRunningProcesses() As System.Diagnostics.Process

        Try
            ' GetProcessesByName expects the name without its extension; for example,
            ' "Notepad.exe" and "notepad.EXE" both become "Notepad" or "notepad".
            If UCase(sEXEName).EndsWith(".EXE") Then sEXEName = sEXEName.Substring(0, sEXEName.Length - ".EXE".Length)

            oRunningProcesses = System.Diagnostics.Process.GetProcessesByName(sEXEName)

            For Each oMatchingProcess As System.Diagnostics.Process In oRunningProcesses.Where(Function(oRunningProcess) oRunningProcess.SessionId = System.Diagnostics.Process.GetCurrentProcess().SessionId)
                iProcID = oMatchingProcess.Id
                Exit For
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return CInt(iProcID)
    End Function

    Public Function IsGUID(sString As String) As Boolean
        Return sString.IsGUID()
    End Function

    ''' <summary>
    ''' A missing process id makes GetProcessById throw, and that surfaces as a BrilaTroException
    ''' rather than as False.
    ''' </summary>
    Public Function IsProcessMine(iProcessId As Integer) As Boolean
        Dim bResult As Boolean = False

        Try
            bResult = System.Diagnostics.Process.GetProcessById(iProcessId).SessionId = System.Diagnostics.Process.GetCurrentProcess().SessionId
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' The task is started but not awaited, so this returns at once; the window is restored half a
    ''' second later on a pool thread, and its result is discarded.
    ''' </summary>
    Public Sub BringToFrontCurrentProcess()
        Try
            Dim iProcID As Integer = ProcessId

            If iProcID <> -1 Then
                Task.Factory.StartNew(Function()
                                          Threading.Thread.Sleep(TimeSpan.FromSeconds(0.5))
                                          Return WindowsAPI.WindowsAPI.ChangeApplicationWindow(iProcID, WindowsAPI.WindowsAPI.ShowWindowCommands.SW_SHOWNORMAL)
                                      End Function)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process is disposed once Id is copied. Two first reads at the same time would both store the
    ''' same value.
    ''' </summary>
    Public ReadOnly Property ProcessId As Integer
        Get
            If Not _processId.HasValue Then
                Using currentProcess As Process = System.Diagnostics.Process.GetCurrentProcess()
                    _processId = currentProcess.Id
                End Using
            End If

            Return _processId.Value
        End Get
    End Property

    ''' <summary>
    ''' Each child of the BringToFront resource names a process; every one that is found gets its
    ''' own fire-and-forget restore task.
    ''' </summary>
    Public Sub BringToFront()
        Try
            For Each oRecord As System.Xml.Linq.XElement In System.Xml.Linq.XElement.Parse(My.Resources.BringToFront).Elements
                ' This local shadows the module field. It is declared inside the loop, so each
                ' lambda captures the id from its own iteration.
                Dim _processId As Integer = GetProcessID(oRecord.<ProcessName>.Value)

                If _processId <> -1 Then
                    Task.Factory.StartNew(Function()
                                              Threading.Thread.Sleep(TimeSpan.FromSeconds(0.5))
                                              Return WindowsAPI.WindowsAPI.ChangeApplicationWindow(_processId, WindowsAPI.WindowsAPI.ShowWindowCommands.SW_SHOWNORMAL)
                                          End Function)
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Spaces are removed first, and any other non-digit character returns the input unchanged.
    ''' Only 8 and 10 digits are reformatted; for example, "1234 5678" becomes "12345678" and then
    ''' "1234 5678". Other lengths, including empty input, come back exactly as given.
    ''' </summary>
    Friend Function FormatPhoneNumber(sPhoneNumber As String) As String
        Dim sNewPhoneNumber As String

        Dim sPhone As String = Replace(sPhoneNumber, " ", "")
        If sPhone.Any(Function(c) "0123456789".IndexOf(c) < 0) Then Return sPhoneNumber

        Select Case sPhone.Length
            Case 8
                ' CInt drops a leading zero and the format mask pads it back. For example,
                ' "0298765432" becomes 298765432 and then "02 9876 5432". Ten-digit values above
                ' 2147483647 throw, and nothing here catches them.
                sNewPhoneNumber = Format(CInt(sPhone), "0000 0000")
            Case 10
                sNewPhoneNumber = Format(CInt(sPhone), "00 0000 0000")
            Case Else
                sNewPhoneNumber = sPhoneNumber
        End Select

        Return sNewPhoneNumber
    End Function
    ''' <summary>
    ''' Find selects each whole-word occurrence in turn. Protection is lifted just long enough to
    ''' apply the underlined font and is then restored, so the run stays read-only. Starting the
    ''' next search one character past the match start keeps the same match from being found again.
    ''' </summary>
    Friend Sub FormatRichTextbox(ByRef txtTextbox As RichTextBox, sText As String)
        Dim SearchIndex As Integer = 0

        With txtTextbox
            SearchIndex = 0

            While .Find(sText, SearchIndex, RichTextBoxFinds.WholeWord) <> -1
                .SelectionProtected = False
                .SelectionFont = LEAP_RTF_UNDERLINED
                .SelectionProtected = True

                SearchIndex = .SelectionStart + 1
            End While
        End With
    End Sub

    ''' <summary>
    ''' Hyphens replace colons because Windows file names cannot contain colons. Two calls within
    ''' the same ten-thousandth of a second return the same text.
    ''' </summary>
    Public Function ReturnUniqueTimeFilename() As String
        Return Now.ToString("yyyy-MM-dd HH-mm-ss-ffff")
    End Function

    ''' <summary>
    ''' Expands the selection to the underlined run around the caret, for example one marked by
    ''' FormatRichTextbox. Scanning moves the selection, so the final Select is needed to set the
    ''' result. For underlined indexes 2 to 4 and caret 3, the forward scan stops at 5 and the
    ''' backward scan at 1, giving start 2 and length 3. With the caret on a non-underlined
    ''' character at i, the result is an empty selection at i.
    ''' </summary>
    Friend Sub RichTextBoxSelectText(ByRef txtTextbox As RichTextBox)
        Dim iOriginalStart As Integer = txtTextbox.SelectionStart
        Dim iNewStart As Integer = 0
        Dim iNewEnd As Integer = txtTextbox.TextLength

        If txtTextbox.Text <> "" Then
            For iLoop As Integer = iOriginalStart To txtTextbox.TextLength
                txtTextbox.Select(iLoop, 1)

                If txtTextbox.SelectionFont.Underline = False Then
                    iNewEnd = iLoop
                    Exit For
                End If
            Next

            For iLoop As Integer = iOriginalStart To 0 Step -1
                txtTextbox.Select(iLoop, 1)

                If txtTextbox.SelectionFont.Underline = False Then
                    iNewStart = Math.Min(iLoop + 1, iNewEnd)
                    Exit For
                End If
            Next

            txtTextbox.Select(iNewStart, iNewEnd - iNewStart)
        End If
    End Sub
    ''' <summary>
    ''' Arrays of different lengths are unequal; otherwise bytes are compared in order until the
    ''' first mismatch. Two empty arrays are equal, and a Nothing array throws.
    ''' </summary>
    Public Function ByteArrayEquals(ByVal oBytesA As Byte(), ByVal oBytesB As Byte()) As Boolean
        Dim bResult As Boolean = False

        If oBytesA.Length = oBytesB.Length Then
            bResult = True
            For lLoop As Long = 0 To oBytesA.Length - 1
                If oBytesA(lLoop) <> oBytesB(lLoop) Then
                    bResult = False
                    Exit For
                End If
            Next
        End If

        Return bResult
    End Function
    ''' <summary>
    ''' Checked buttons are left alone. An unchecked Flat button becomes Standard, and any other
    ''' style becomes Flat.
    ''' </summary>
    Public Sub ChangeButtonAppearance(ByRef oButton As RadioButton)
        If oButton.Checked = False Then oButton.FlatStyle = IIf(oButton.FlatStyle = FlatStyle.Flat, FlatStyle.Standard, FlatStyle.Flat)
    End Sub

    ''' <summary>
    ''' Outside debug mode, the password dialog must return OK. The two accepted passwords end in
    ''' the current day of the month, so they change daily. Setting InDebugMode afterwards lets
    ''' later calls skip the prompt.
    ''' </summary>
    Public Sub ShowAutomationInfo()
        Try
            Using ofrm = New fPassword
                With ofrm
                    .ExpectedPasswords.Add($"SUPPORT_PASSWORD_1{DateAndTime.Day(Now())}")
                    .ExpectedPasswords.Add($"SUPPORT_PASSWORD_2{DateAndTime.Day(Now())}")

                    If My.Debug.InDebugMode = False AndAlso ofrm.ShowDialog() <> DialogResult.OK Then Exit Sub
                End With
            End Using
            My.Debug.InDebugMode = True

            Using ofrm = New fOfficeAutomationInfo
                ofrm.ShowDialog()
            End Using
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a trailing backslash only when one is missing, so "C:\Temp" and "C:\Temp\" both give
    ''' "C:\Temp\". An empty string gives "\".
    ''' </summary>
    Public Function MakeFolderFormat(sPath As String) As String
        Return IIf(sPath.EndsWith("\"), sPath, sPath & "\")
    End Function

    ''' <summary>
    ''' Uses powers of 1024 and two decimals, checking from the largest unit down. For example, 1536
    ''' becomes 1.50 KB, shown with the culture's separators, while 512 and negative values stay in
    ''' Bytes.
    ''' </summary>
    Public Function FormatBytes(lBytes As Long) As String
        Dim sString As String = lBytes.ToString & " Bytes"

        Try
            If lBytes >= 1099511627776 Then
                sString = FormatNumber((lBytes / 1099511627776), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " TB"
            ElseIf lBytes >= 1073741824 Then
                sString = FormatNumber((lBytes / 1073741824), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " GB"
            ElseIf lBytes >= 1048576 Then
                sString = FormatNumber((lBytes / 1048576), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " MB"
            ElseIf lBytes >= 1024 Then
                sString = FormatNumber((lBytes / 1024), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " KB"
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return sString
    End Function

    ''' <summary>
    ''' On writes 200000 and Off writes 0 to ForegroundLockTimeout under HKCU\Control Panel\Desktop,
    ''' and GetValue reads it into iValue, defaulting to 0. iValue is assigned only for GetValue.
    ''' lpvParam stays -1, so the result is Success unless an exception occurs.
    ''' </summary>
    Public Function ForegroundLockTimeoutSwitch(iState As ForegroundLockTimeoutState, ByRef iValue As Long) As LEAPFunctionResult
        Dim oLEAPFunctionResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim lpvParam As Integer = -1

        Try
            Select Case iState
                Case ForegroundLockTimeoutState.On
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ForegroundLockTimeout", 200000)
                Case ForegroundLockTimeoutState.Off
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ForegroundLockTimeout", 0)
                Case ForegroundLockTimeoutState.GetValue
                    iValue = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ForegroundLockTimeout", 0)
            End Select

            If lpvParam <> 0 Then oLEAPFunctionResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        _logger.Debug($"{NameOf(ForegroundLockTimeoutSwitch)}: {oLEAPFunctionResult.ToString()}")

        Return oLEAPFunctionResult
    End Function


    ''' <summary>
    ''' Returns the integer value of the first member whose description, or name if it has none,
    ''' matches sDescription case-insensitively. When nothing matches, it returns 0, which is the
    ''' same as a member valued 0.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Function ReturnEnum(oEnum As Type, sDescription As String) As Integer
        Dim iResult As Integer = Nothing

        Try
            For Each value In [Enum].GetValues(oEnum)
                If String.Compare(sDescription, ReturnEnumDescription(value), True) = 0 Then
                    iResult = value
                    Exit For
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return iResult
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function ReturnEnumDescription(oEnum As [Enum]) As String
        Dim sString As String = oEnum.ToString()
        Dim sEnumDescription As Object = Nothing

        Try
            sEnumDescription = oEnum.GetType().GetMember(oEnum.ToString())(0).GetCustomAttributes(GetType(DescriptionAttribute), False)

            If sEnumDescription.Length > 0 Then sString = sEnumDescription(0).Description
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        sEnumDescription = vbNullString

        Return sString
    End Function

    ''' <summary>
    ''' Splits on single spaces and drops each word whose lowercase form is found in the Noise_Words
    ''' resource. Kept words keep their original case and are rejoined with single spaces, Join's
    ''' default delimiter.
    ''' </summary>
    Public Function RemoveNoiseWordsForSearch(sSearchText As String) As String
        Dim lstWords As New List(Of String)

        Try
            For Each sWord In sSearchText.Split(" "c)
                If Not My.Resources.Noise_Words.Contains(LCase(sWord)) Then
                    lstWords.Add(sWord)
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        Return Join(lstWords.ToArray)
    End Function

    ''' <summary>
    ''' Unlike BringToFront, each restore is awaited, so windows are raised one after another, half
    ''' a second apart. The returned task finishes only after the last one. Errors are logged only,
    ''' not shown.
    ''' </summary>
    Public Async Function BringToFrontAsync() As Task
        Try
            For Each oRecord As System.Xml.Linq.XElement In System.Xml.Linq.XElement.Parse(My.Resources.BringToFront).Elements
                Dim iFoundProcessId As Integer = GetProcessID(oRecord.<ProcessName>.Value)

                If iFoundProcessId <> -1 Then
                    Await Task.Factory.StartNew(Function()
                                                    Threading.Thread.Sleep(TimeSpan.FromSeconds(0.5))
                                                    Return WindowsAPI.WindowsAPI.ChangeApplicationWindow(iFoundProcessId, WindowsAPI.WindowsAPI.ShowWindowCommands.SW_SHOWNORMAL)
                                                End Function)
                End If
            Next
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Function

End Module
End Namespace
