' The host's part: the client with the extension loaded on a company database, driven by a
' user's actions, one a line, until the input ends (see README.md).
Imports System.Globalization

Public Module Program
    ''' <summary>
    ''' Exit code 2 when no database path is given; otherwise Run's code, which is 1 for a failed
    ''' login and 0 otherwise.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: QualeLia.Example.exe COMPANY.db [USER]")
            Return 2
        End If
        Return Run(args, Console.In, Console.Out)
    End Function

    ''' <summary>Logs USER (default manager) in to the database args(0), loads the extension, then runs each action of input.</summary>
    Public Function Run(args As String(), input As IO.TextReader, output As IO.TextWriter) As Integer
        Dim company As New SAPbobsCOM.Company With {.CompanyDB = args(0)}
        If args.Length > 1 Then company.UserName = args(1)
        ' Any non-zero result from Connect ends the run with exit code 1, before the client or the
        ' extension is created.
        If company.Connect() <> 0 Then
            output.WriteLine("login failed: " & company.GetLastErrorDescription())
            Return 1
        End If
        Dim app As New SAPbouiCOM.Application(company, input, output)
        ' Init has to come before any call on the extension, because the extension's base class
        ' reads the client, company and connection back from SBOTools.
        IXVINOR_SBOClass.SBOTools.Init(app, company)
        Dim extension As New QualeLia.clsUpdateLinesDocs
        Dim modif As Boolean
        ' A failed install does not stop the run: the error fields are printed, and the filters,
        ' handlers and input loop still follow.
        Dim installed As Boolean = extension.CheckInstall(modif)
        output.WriteLine("CheckInstall: " & installed & " (Modif: " & modif & ")")
        If Not installed Then
            output.WriteLine("LastErrorCode: " & extension.LastErrorCode)
            output.WriteLine("LastErrorDesc: " & extension.LastErrorDesc)
            output.WriteLine("LasrErrorSource: " & extension.LasrErrorSource)
        End If
        extension.LoadFilter()
        AddHandler app.ItemEvent, AddressOf extension.SBOapp_ItemEvent
        AddHandler app.RightClickEvent, AddressOf extension.SBOapp_RightClickEvent
        AddHandler app.FormDataEvent, AddressOf extension.SBOapp_FormDataEvent
        AddHandler app.MenuEvent, AddressOf extension.SBOapp_MenuEvent
        Dim line As String = input.ReadLine()
        ' One action per line, until ReadLine returns Nothing. An exception in an action is
        ' printed and the next line still runs, so a run whose login succeeded always ends with 0.
        While line IsNot Nothing
            Try
                Perform(app, line, output)
            Catch ex As Exception
                output.WriteLine("error: " & ex.Message)
            End Try
            line = input.ReadLine()
        End While
        Return 0
    End Function

    Private Sub Perform(app As SAPbouiCOM.Application, line As String, output As IO.TextWriter)
        ' At most five words, so the fifth keeps its spaces: "set F1 0 U_Text two words" gives
        ' words(4) = "two words".
        Dim words As String() = line.Split({" "c}, 5)
        If line.Trim() = "" Then Return
        ' For open TYPE KEY, words(1) is passed as given and words(2) as an integer. The new
        ' form's UniqueID is printed so that later lines can name that form.
        If words(0) = "open" Then
            output.WriteLine(app.OpenDocument(words(1), CInt(words(2))).UniqueID)
            Return
        End If
        ' Every other action needs a form's UniqueID as its second word. A missing or unknown form
        ' throws, and Run prints the error.
        If words.Length < 2 Then Throw New Exception("unknown action: " & line)
        Dim form As SAPbouiCOM.Form = app.Forms.Item(words(1))
        If form Is Nothing Then Throw New Exception("no open form " & words(1))
        Select Case words(0)
            Case "rightclick"
                ' When the right-click is refused, the action ends with no menu listed and no
                ' closing RightClick call.
                If Not app.RightClick(form.UniqueID, True) Then Return
                For Each entry As SAPbouiCOM.MenuItem In form.Menu
                    output.WriteLine("menu: " & entry.UID & " """ & entry.String & """ " & If(entry.Enabled, "enabled", "disabled") & " " & entry.Image)
                Next
                If words.Length > 2 Then
                    ' An entry is activated only when it exists and is enabled. Otherwise a
                    ' refusal is printed and nothing runs.
                    If form.Menu.Exists(words(2)) AndAlso form.Menu.Item(words(2)).Enabled Then
                        app.ActivateMenuItem(words(2))
                        ' When the entry made another form active, that form's UniqueID is printed
                        ' for later actions.
                        If app.Forms.ActiveForm IsNot form Then output.WriteLine(app.Forms.ActiveForm.UniqueID)
                    Else
                        output.WriteLine("refused: menu entry " & words(2) & " is not enabled")
                    End If
                End If
                app.RightClick(form.UniqueID, False)
            Case "set"
                ' For set FORM ROW COLUMN [VALUE], a missing value types the empty string.
                TypeIn(form, CInt(words(2)), words(3), If(words.Length > 4, words(4), ""), output)
            Case "tick"
                ' tick writes the user data source directly, with no editability check, unlike
                ' set.
                form.DataSources.UserDataSources.Item(words(2)).ValueEx = words(3)
            Case "press"
                form.Items.Item(words(2)).Click()
            Case "close"
                form.Close()
            Case "show"
                Show(form, output)
            Case Else
                output.WriteLine("unknown action: " & words(0))
        End Select
    End Sub

    ''' <summary>A user types value into grid 5 at data row row, column uid.</summary>
    Private Sub TypeIn(form As SAPbouiCOM.Form, row As Integer, uid As String, value As String, output As IO.TextWriter)
        Dim grid As SAPbouiCOM.Grid = form.Items.Item("5").Specific
        Dim column As SAPbouiCOM.GridColumn = grid.Columns.Item(uid)
        ' The position counts hidden columns too, because GetCellEditable addresses a column by
        ' its place among all of grid.Columns.
        Dim index As Integer = grid.Columns.Cast(Of SAPbouiCOM.GridColumn).ToList().IndexOf(column)
        If Not column.Visible OrElse Not column.Editable Then
            output.WriteLine("refused: column " & uid & " is not editable")
        ElseIf Not grid.CommonSetting.GetCellEditable(row + 1, index + 1) Then
            output.WriteLine("refused: the cell of row " & row & ", column " & uid & " is locked")
        Else
            grid.DataTable.SetValue(uid, row, value)
            ' Only OK mode turns into edit mode on a change; add or find mode stays as it is.
            If form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then form.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE
        End If
    End Sub

    ''' <summary>The form's type and mode, its texts and check boxes, and grid 5: visible columns, then a line a row, locked cells marked *.</summary>
    Private Sub Show(form As SAPbouiCOM.Form, output As IO.TextWriter)
        output.WriteLine("form " & form.UniqueID & " type " & form.TypeEx & " mode " & form.Mode.ToString())
        For Each item As SAPbouiCOM.Item In form.Items
            Select Case TypeName(item.Specific)
                Case "StaticText"
                    output.WriteLine(item.UniqueID & ": " & item.Specific.Caption)
                Case "EditText"
                    output.WriteLine(item.UniqueID & ": " & item.Specific.Value)
                Case "CheckBox"
                    output.WriteLine(item.UniqueID & ": [" & If(item.Specific.Checked, "x", " ") & "] " & item.Specific.Caption)
                Case "Grid"
                    Dim grid As SAPbouiCOM.Grid = item.Specific
                    Dim columns As List(Of SAPbouiCOM.GridColumn) = grid.Columns.Cast(Of SAPbouiCOM.GridColumn).ToList()
                    ' Only visible columns are printed, but columns keeps them all so that IndexOf
                    ' gives the position GetCellEditable needs.
                    Dim shown As List(Of SAPbouiCOM.GridColumn) = columns.Where(Function(c) c.Visible).ToList()
                    ' Each header cell shows the caption, then the UID in parentheses when it
                    ' differs, then + when the column is editable, e.g. "Qty (Quantity) +".
                    output.WriteLine("columns: " & String.Join(" | ", shown.Select(Function(c) c.TitleObject.Caption & If(c.TitleObject.Caption = c.UniqueID, "", " (" & c.UniqueID & ")") & If(c.Editable, " +", ""))))
                    For row As Integer = 0 To grid.Rows.Count - 1
                        Dim r As Integer = row
                        ' Each visible cell is printed as Text renders it, with * when
                        ' GetCellEditable reports the cell locked.
                        output.WriteLine("row " & row & ": " & String.Join(" | ", shown.Select(Function(c) Text(grid.DataTable.GetValue(c.UniqueID, r), c) & If(grid.CommonSetting.GetCellEditable(r + 1, columns.IndexOf(c) + 1), "", "*"))))
                    Next
            End Select
        Next
    End Sub

    ''' <summary>A cell as a user sees it: a combo's description, a date as yyyy-MM-dd.</summary>
    Private Function Text(value As Object, column As SAPbouiCOM.GridColumn) As String
        ' Dates are caught before Convert.ToString, so they print as year-month-day whatever the
        ' culture.
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd")
        Dim shown As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        ' For a combo column that displays descriptions, the stored value is swapped for the
        ' matching valid value's description; with no match, the raw value is shown.
        If column.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox AndAlso column.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description Then
            For Each valid As KeyValuePair(Of String, String) In column.ValidValues
                If valid.Key = shown Then Return valid.Value
            Next
        End If
        Return shown
    End Function
End Module
