' Stand-in for the ERP client's UI API (SAPbouiCOM): the client application, its events and
' their filters, menus, message boxes and status bar. No window is drawn: a user's gestures are
' the Public members marked as such, messages go to Output and answers come from Input. Only the
' members that QualeLia, the example and the tests call.
Namespace SAPbouiCOM
    Public Enum BoEventTypes
        et_ITEM_PRESSED = 1
        et_FORM_CLOSE
        et_RIGHT_CLICK
        et_FORM_DATA_LOAD
    End Enum
    Public Enum BoMessageTime
        bmt_Short
        bmt_Long
    End Enum
    Public Enum BoStatusBarMessageType
        smt_Success
        smt_Error
    End Enum
    Public Enum BoCreatableObjectType
        cot_FormCreationParams
    End Enum

    Public Class Application
        Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        ''' <summary>The header table of each document form type.</summary>
        Private Shared ReadOnly DocumentTables As New Dictionary(Of String, String) From {
            {"149", "OQUT"}, {"139", "ORDR"}, {"140", "ODLN"}, {"180", "ORDN"}, {"133", "OINV"}, {"179", "ORIN"}, {"60091", "OINV"},
            {"65308", "ODPI"}, {"65300", "ODPI"}, {"540000988", "OPQT"}, {"142", "OPOR"}, {"143", "OPDN"}, {"182", "ORPD"}, {"141", "OPCH"},
            {"181", "ORPC"}, {"60092", "OPCH"}, {"65309", "ODPO"}, {"65301", "ODPO"}, {"940", "OWTR"}, {"721", "OIGN"}, {"720", "OIGE"}}
        Friend ReadOnly Company As SAPbobsCOM.Company
        Friend ReadOnly Output As IO.TextWriter
        Private ReadOnly Input As IO.TextReader
        Private filters As EventFilters
        Private formCount As Integer
        Public ReadOnly Property Forms As Forms
        Public ReadOnly Property StatusBar As StatusBar

        ''' <summary>The client, logged in to company, talking to a user through input and output.</summary>
        Public Sub New(company As SAPbobsCOM.Company, input As IO.TextReader, output As IO.TextWriter)
            Me.Company = company
            Me.Input = input
            Me.Output = output
            Forms = New Forms(Me)
            StatusBar = New StatusBar(output)
        End Sub

        Public Function GetFilter() As EventFilters
            Return If(filters, New EventFilters)
        End Function
        Public Sub SetFilter(NewFilters As EventFilters)
            filters = NewFilters
        End Sub
        ''' <summary>
        ''' When SetFilter was never called, no filtered event passes, so no item, right-click or
        ''' data event is raised; the UI API delivers every event when no filter has been set.
        ''' </summary>
        Private Function Passes(type As BoEventTypes, formType As String) As Boolean
            Return filters IsNot Nothing AndAlso filters.Cast(Of EventFilter).Any(Function(f) f.EventType = type AndAlso f.Contains(formType))
        End Function

        ''' <summary>Raises an item event where the filter lets it through; False when a handler refused it.</summary>
        Friend Function RaiseItem(form As Form, itemUID As String, type As BoEventTypes, before As Boolean) As Boolean
            Dim bubble As Boolean = True
            Dim info As New SAPbouiCOM.ItemEvent With {.FormUID = form.UniqueID, .FormTypeEx = form.TypeEx, .ItemUID = itemUID, .EventType = type, .BeforeAction = before}
            If Passes(type, form.TypeEx) Then RaiseEvent ItemEvent(form.UniqueID, info, bubble)
            Return bubble
        End Function
        Friend Function RaiseDataLoad(form As Form, before As Boolean) As Boolean
            Dim bubble As Boolean = True
            Dim info As New BusinessObjectInfo With {.FormUID = form.UniqueID, .EventType = BoEventTypes.et_FORM_DATA_LOAD, .BeforeAction = before}
            If Passes(BoEventTypes.et_FORM_DATA_LOAD, form.TypeEx) Then RaiseEvent FormDataEvent(info, bubble)
            Return bubble
        End Function

        ''' <summary>A user's gesture: opens document DocEntry in a form of that type, in OK mode.</summary>
        Public Function OpenDocument(FormType As String, DocEntry As Integer) As Form
            formCount += 1
            Dim form As New Form(Me, "F_" & formCount, FormType)
            form.DataSources.DBDataSources.Add(New DBDataSource(Company, DocumentTables(FormType)))
            form.Items.Add("8", New EditText)
            form.Items.Add("1", New Button)
            Forms.Add(form)
            form.LoadDocument("DocEntry", DocEntry)
            Return form
        End Function

        ''' <summary>A user's gesture: the right-click's before or after event; before it, the form becomes the active one.</summary>
        Public Function RightClick(FormUID As String, BeforeAction As Boolean) As Boolean
            Dim form As Form = Forms.Item(FormUID)
            If BeforeAction Then form.Select()
            Dim bubble As Boolean = True
            Dim info As New ContextMenuInfo With {.FormUID = FormUID, .BeforeAction = BeforeAction}
            If Passes(BoEventTypes.et_RIGHT_CLICK, form.TypeEx) Then RaiseEvent RightClickEvent(info, bubble)
            Return bubble
        End Function

        ''' <summary>Raises the menu event (menus are not filtered); 1281 puts the active form in find mode.</summary>
        Public Sub ActivateMenuItem(MenuUID As String)
            Dim bubble As Boolean = True
            Dim info As New SAPbouiCOM.MenuEvent With {.MenuUID = MenuUID, .BeforeAction = True}
            RaiseEvent MenuEvent(info, bubble)
            If Not bubble Then Return
            ' No other menu has any effect here beyond its two MenuEvent raises, whereas in the
            ' client each menu runs its own action.
            If MenuUID = "1281" Then Forms.ActiveForm.Mode = BoFormMode.fm_FIND_MODE
            info = New SAPbouiCOM.MenuEvent With {.MenuUID = MenuUID, .BeforeAction = False}
            RaiseEvent MenuEvent(info, bubble)
        End Sub

        ''' <summary>Shows the text and buttons; the next input line is the 1-based button, empty the default.</summary>
        Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
            Dim buttons As String() = {Btn1Caption, Btn2Caption, Btn3Caption}.Where(Function(b) b <> "").ToArray()
            Output.WriteLine("message: " & Text.Replace(vbCrLf, vbLf).Replace(vbLf, vbLf & "  "))
            Output.WriteLine("buttons: " & String.Join(" ", buttons.Select(Function(b, i) (i + 1) & "=" & b)))
            Dim answer As Integer
            If Integer.TryParse(Input.ReadLine(), answer) AndAlso answer >= 1 AndAlso answer <= buttons.Length Then Return answer
            Return DefaultBtn
        End Function

        Public Sub SetStatusBarMessage(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional IsError As Boolean = True)
            StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Success))
        End Sub

        ''' <summary>A value a user types reaches its data table at once, so {TAB} has nothing left to move.</summary>
        Public Sub SendKeys(Keys As String)
        End Sub

        ''' <summary>
        ''' Type is ignored and a FormCreationParams is always returned, whereas the UI API creates
        ''' an object of the type asked for.
        ''' </summary>
        Public Function CreateObject(Type As BoCreatableObjectType) As Object
            Return New FormCreationParams
        End Function
    End Class

    Public Class StatusBar
        Private ReadOnly output As IO.TextWriter
        Friend Sub New(writer As IO.TextWriter)
            output = writer
        End Sub
        Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            ' Seconds and Type are ignored and every message is written the same way, whereas the
            ' client shows it for that time, styled as an error or a success.
            output.WriteLine("status: " & Text)
        End Sub
    End Class

    Public Class ItemEvent
        Public Property FormUID As String
        Public Property FormTypeEx As String
        Public Property ItemUID As String
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
    End Class
    Public Class ContextMenuInfo
        Public Property FormUID As String
        Public Property BeforeAction As Boolean
    End Class
    Public Class BusinessObjectInfo
        Public Property FormUID As String
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
    End Class
    Public Class MenuEvent
        Public Property MenuUID As String
        Public Property BeforeAction As Boolean
    End Class

    Public Class EventFilters
        Implements IEnumerable
        Private ReadOnly list As New List(Of EventFilter)
        Public Function Add(EventType As BoEventTypes) As EventFilter
            list.Add(New EventFilter(EventType))
            Return list.Last()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class
    Public Class EventFilter
        Private ReadOnly formTypes As New List(Of String)
        Public ReadOnly Property EventType As BoEventTypes
        Friend Sub New(type As BoEventTypes)
            EventType = type
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return formTypes.Count
            End Get
        End Property
        Public Function Item(Index As Integer) As FormTypeFilter
            Return New FormTypeFilter With {.StringValue = formTypes(Index)}
        End Function
        Public Sub AddEx(FormType As String)
            formTypes.Add(FormType)
        End Sub
        Friend Function Contains(formType As String) As Boolean
            Return formTypes.Contains(formType)
        End Function
    End Class
    Public Class FormTypeFilter
        Public Property StringValue As String
    End Class

    Public Enum BoMenuType
        mt_STRING
    End Enum
    ''' <summary>A form's context menu.</summary>
    Public Class Menus
        Implements IEnumerable
        Private ReadOnly list As New List(Of MenuItem)
        Public Function Exists(UniqueID As String) As Boolean
            Return list.Any(Function(m) m.UID = UniqueID)
        End Function
        Public Function Item(UniqueID As String) As MenuItem
            Return list.First(Function(m) m.UID = UniqueID)
        End Function
        Public Function Add(UniqueID As String, [String] As String, Type As BoMenuType, Position As Integer) As MenuItem
            list.Insert(Math.Min(Math.Max(Position, 0), list.Count), New MenuItem With {.UID = UniqueID, .String = [String]})
            Return Item(UniqueID)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class
    Public Class MenuItem
        Public Property UID As String
        Public Property [String] As String
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Image As String = ""
    End Class
End Namespace
