''' <summary>
''' Test driver: starts the program through its own entry point, with this process's command line,
''' and carries out commands read from standard input on the program's UI thread, as a person at
''' the screen would. Each command is answered by one line that starts with "=> ":
'''   forms                the forms on the screen as Name:Text, separated by "|"
'''   click Form.Item      clicks a button or menu item, without waiting for a dialog it opens
'''   get Form.Item        the item's Text, Checked, Value, Enabled and Items; "get Form" gives the
'''                        form's Text, Visible and WindowState
'''   set Form.Item value  sets the item's Value, Checked or Text
'''   mouse Form.Item x y  a left mouse click at x, y in the control
'''   pixels Form.Item     the control's colours on screen, as RRGGBB=count, most common first
''' Form is a form's Name or type name; Item is a control's or menu item's Name, or a button's text.
''' </summary>
Module Driver

    <STAThread>
    Sub Main(ByVal strArgs() As String)
        Dim thrCommands As New Threading.Thread(AddressOf ReadCommands)
        thrCommands.IsBackground = True
        thrCommands.Start()
#If CHAT Then
        GetType(V4Chat.V4ChatSetup).Assembly.EntryPoint.Invoke(Nothing, New Object() {strArgs})
#Else
        GetType(V4_TNC.V4Interface).Assembly.EntryPoint.Invoke(Nothing, New Object() {strArgs})
#End If
    End Sub

    Private Sub ReadCommands()
        Do
            Dim strLine As String = Console.In.ReadLine()
            If strLine Is Nothing Then Exit Do
            Dim strAnswer As String
            Try
                strAnswer = Execute(strLine.Split(" "c))
            Catch ex As Exception
                strAnswer = "error " & If(ex.InnerException, ex).Message
            End Try
            Console.Out.WriteLine("=> " & strAnswer)
            Console.Out.Flush()
        Loop
    End Sub

    ''' <summary>
    ''' The program's main form, the first one open; commands run on its thread.
    ''' </summary>
    Private frmMain As Form

    Private Function Execute(ByVal strWords() As String) As String
        Do While frmMain Is Nothing
            If Application.OpenForms.Count > 0 Then frmMain = Application.OpenForms(0) Else Threading.Thread.Sleep(100)
        Loop
        If strWords(0) = "click" Then
            Dim objItem As Object = frmMain.Invoke(Function() Find(strWords(1)))
            ' A button takes clicks only once its dialog is on the screen.
            Dim ctlButton As Control = TryCast(objItem, Control)
            Do Until ctlButton Is Nothing OrElse CBool(frmMain.Invoke(Function() ctlButton.CanSelect))
                Threading.Thread.Sleep(100)
            Loop
            frmMain.BeginInvoke(Sub() CallByName(objItem, "PerformClick", CallType.Method))
            Return "ok"
        End If
        Return CStr(frmMain.Invoke(Function() Query(strWords)))
    End Function

    ''' <summary>
    ''' The open forms; while a dialog is up, Mono lists only the dialog, so the main form is added.
    ''' </summary>
    Private Function OpenForms() As List(Of Form)
        Dim lstForms As New List(Of Form)(Application.OpenForms.Cast(Of Form))
        If Not lstForms.Contains(frmMain) Then lstForms.Insert(0, frmMain)
        Return lstForms
    End Function

    Private Function Query(ByVal strWords() As String) As String
        Select Case strWords(0)
            Case "forms"
                Dim lstForms As New List(Of String)
                For Each frmOpen As Form In OpenForms()
                    If frmOpen.Visible Then lstForms.Add(FormName(frmOpen) & ":" & frmOpen.Text)
                Next
                Return String.Join("|", lstForms)
            Case "get"
                Dim objItem As Object = Find(strWords(1))
                Dim lstValues As New List(Of String)
                For Each strProperty As String In {"Text", "Checked", "Value", "Enabled", "Visible", "WindowState"}
                    Dim objProperty As PropertyInfo = objItem.GetType.GetProperty(strProperty)
                    If objProperty IsNot Nothing Then lstValues.Add(strProperty & "=" & String.Format("{0}", objProperty.GetValue(objItem)))
                Next
                If TypeOf objItem Is ComboBox Then
                    Dim lstItems As New List(Of String)
                    For Each objEntry As Object In CType(objItem, ComboBox).Items
                        lstItems.Add(CStr(objEntry))
                    Next
                    lstValues.Add("Items=" & String.Join(";", lstItems))
                End If
                Return String.Join("|", lstValues)
            Case "set"
                Dim objItem As Object = Find(strWords(1))
                Dim strValue As String = String.Join(" ", strWords, 2, strWords.Length - 2)
                If TypeOf objItem Is NumericUpDown Then
                    CType(objItem, NumericUpDown).Value = CDec(strValue)
                ElseIf TypeOf objItem Is CheckBox Then
                    CType(objItem, CheckBox).Checked = CBool(strValue)
                Else
                    CallByName(objItem, "Text", CallType.Let, strValue)
                End If
                Return "ok"
            Case "mouse"
                Dim ctlItem As Control = CType(Find(strWords(1)), Control)
                Dim objArgs As New MouseEventArgs(MouseButtons.Left, 1, CInt(strWords(2)), CInt(strWords(3)), 0)
                GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctlItem, New Object() {objArgs})
                Return "ok"
            Case "pixels"
                Dim ctlItem As Control = CType(Find(strWords(1)), Control)
                Dim bmpScreen As New Bitmap(ctlItem.Width, ctlItem.Height)
                Using graScreen As Graphics = Graphics.FromImage(bmpScreen)
                    graScreen.CopyFromScreen(ctlItem.PointToScreen(Point.Empty), Point.Empty, ctlItem.Size)
                End Using
                Dim dicColours As New Dictionary(Of String, Integer)
                For intX As Integer = 0 To bmpScreen.Width - 1
                    For intY As Integer = 0 To bmpScreen.Height - 1
                        Dim strColour As String = (bmpScreen.GetPixel(intX, intY).ToArgb And &HFFFFFF).ToString("X6")
                        dicColours(strColour) = If(dicColours.ContainsKey(strColour), dicColours(strColour), 0) + 1
                    Next
                Next
                Dim lstColours As New List(Of KeyValuePair(Of String, Integer))(dicColours)
                lstColours.Sort(Function(a, b) b.Value.CompareTo(a.Value))
                Return String.Join(" ", lstColours.ConvertAll(Function(p) p.Key & "=" & p.Value.ToString))
        End Select
        Return "error unknown command " & strWords(0)
    End Function

    ''' <summary>
    ''' "Form" or "Form.Item": the form by Name or type name, then a control or menu item in it by
    ''' Name, or a control by its text without the "&amp;".
    ''' </summary>
    Private Function Find(ByVal strPath As String) As Object
        Dim strNames() As String = strPath.Split("."c)
        For Each frmOpen As Form In OpenForms()
            If FormName(frmOpen) = strNames(0) Or frmOpen.GetType.Name = strNames(0) Then
                If strNames.Length = 1 Then Return frmOpen
                Dim objItem As Object = FindIn(frmOpen.Controls, strNames(1))
                If objItem IsNot Nothing Then Return objItem
            End If
        Next
        Throw New ArgumentException("not found: " & strPath)
    End Function

    Private Function FindIn(ByVal colControls As Control.ControlCollection, ByVal strName As String) As Object
        For Each ctlChild As Control In colControls
            If ctlChild.Name = strName Or ctlChild.Text.Replace("&", "") = strName Then Return ctlChild
            If TypeOf ctlChild Is ToolStrip Then
                Dim objItem As Object = FindIn(CType(ctlChild, ToolStrip).Items, strName)
                If objItem IsNot Nothing Then Return objItem
            End If
            Dim objInner As Object = FindIn(ctlChild.Controls, strName)
            If objInner IsNot Nothing Then Return objInner
        Next
        Return Nothing
    End Function

    Private Function FindIn(ByVal colItems As ToolStripItemCollection, ByVal strName As String) As Object
        For Each objItem As ToolStripItem In colItems
            If objItem.Name = strName Then Return objItem
            If TypeOf objItem Is ToolStripDropDownItem Then
                Dim objInner As Object = FindIn(CType(objItem, ToolStripDropDownItem).DropDownItems, strName)
                If objInner IsNot Nothing Then Return objInner
            End If
        Next
        Return Nothing
    End Function

    Private Function FormName(ByVal frmOpen As Form) As String
        Return If(frmOpen.Name = "", frmOpen.GetType.Name, frmOpen.Name)
    End Function

End Module
