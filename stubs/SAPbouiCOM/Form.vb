' Stand-in for the UI API's forms (SAPbouiCOM): Forms, Form built from SRF XML or opened on a
' document, items, data sources and the simple controls.
Imports System.Xml

Namespace SAPbouiCOM
    Public Enum BoFormMode
        fm_FIND_MODE
        fm_OK_MODE
        fm_EDIT_MODE
        fm_PRINT_MODE
    End Enum

    Public Class FormCreationParams
        Public Property XmlData As String
        Public Property UniqueID As String = ""
    End Class

    Public Class Forms
        Private ReadOnly app As Application
        Private ReadOnly list As New List(Of Form)
        Public Property ActiveForm As Form
        Friend Sub New(application As Application)
            app = application
        End Sub
        ''' <summary>The open form of that UID, Nothing when none.</summary>
        Public Function Item(UniqueID As Object) As Form
            ' The UI API raises an error for a UID with no open form, whereas this returns
            ' Nothing, so callers that catch that error see no error here.
            Return list.FirstOrDefault(Function(f) f.UniqueID = CStr(UniqueID))
        End Function
        Friend Sub Add(form As Form)
            list.Add(form)
            ActiveForm = form
        End Sub
        Friend Sub Remove(form As Form)
            list.Remove(form)
            If ActiveForm Is form Then ActiveForm = list.LastOrDefault()
        End Sub
        ''' <summary>Builds a form from SRF XML: its type, user data sources and items.</summary>
        Public Function AddEx(creationPackage As FormCreationParams) As Form
            Dim xml As New XmlDocument
            xml.LoadXml(creationPackage.XmlData)
            Dim node As XmlElement = xml.SelectSingleNode("//form")
            Dim uid As String = If(creationPackage.UniqueID <> "", creationPackage.UniqueID, node.GetAttribute("uid"))
            If Item(uid) IsNot Nothing Then Throw New Exception("Form - Already exists [" & uid & "]")
            Dim form As New Form(app, uid, node.GetAttribute("FormType"))
            For Each source As XmlElement In node.SelectNodes(".//userdatasources//datasource")
                form.DataSources.UserDataSources.Add(source.GetAttribute("uid"))
            Next
            For Each element As XmlElement In node.SelectNodes(".//items/action/item")
                Dim specific As XmlElement = element.SelectSingleNode("specific")
                Dim caption As String = specific?.GetAttribute("caption")
                ' Items of any other type in the SRF are skipped and never reach Items, whereas
                ' the UI API creates every item the XML describes.
                Select Case element.GetAttribute("type")
                    Case "4" : form.Items.Add(element.GetAttribute("uid"), New Button)
                    Case "8" : form.Items.Add(element.GetAttribute("uid"), New StaticText With {.Caption = caption})
                    Case "16" : form.Items.Add(element.GetAttribute("uid"), New EditText)
                    Case "121" : form.Items.Add(element.GetAttribute("uid"), New CheckBox With {.Caption = caption, .DataSource = form.DataSources.UserDataSources.Item(specific.SelectSingleNode("databind/@alias").Value)})
                    Case "128" : form.Items.Add(element.GetAttribute("uid"), New Grid(app.Company))
                End Select
            Next
            Add(form)
            Return form
        End Function
    End Class

    Public Class Form
        Friend ReadOnly App As Application
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public Property AutoManaged As Boolean
        Public ReadOnly Property Menu As New Menus
        Public ReadOnly Property DataSources As New DataSources
        Public ReadOnly Property Items As New Items
        Public ReadOnly Property Settings As New FormSettings
        Friend Sub New(application As Application, uid As String, formType As String)
            App = application
            UniqueID = uid
            TypeEx = formType
            Items.Form = Me
        End Sub
        ''' <summary>Nothing is drawn, so there is nothing to hold back.</summary>
        Public Sub Freeze(newVal As Boolean)
        End Sub
        ''' <summary>Format searches are not run by the stand-in.</summary>
        Public Sub EnableFormatSearch()
        End Sub
        Public Sub [Select]()
            App.Forms.ActiveForm = Me
        End Sub
        ''' <summary>A user closes the form: FORM_CLOSE first, which a handler may refuse.</summary>
        Public Sub Close()
            If Not App.RaiseItem(Me, "", BoEventTypes.et_FORM_CLOSE, True) Then Return
            App.Forms.Remove(Me)
            App.RaiseItem(Me, "", BoEventTypes.et_FORM_CLOSE, False)
        End Sub
        ''' <summary>Loads the document whose header column has that value, in OK mode.</summary>
        Friend Sub LoadDocument(column As String, value As Object)
            If Not App.RaiseDataLoad(Me, True) Then Return
            Dim header As DBDataSource = DataSources.DBDataSources.First
            header.Load(column, value)
            Items.Item("8").Specific.Value = header.GetValue("DocNum", 0)
            Mode = BoFormMode.fm_OK_MODE
            App.RaiseDataLoad(Me, False)
        End Sub
    End Class

    Public Class FormSettings
        Public Property MatrixUID As String
        Public Property Enabled As Boolean
    End Class

    Public Class Items
        Implements IEnumerable
        Friend Form As Form
        Private ReadOnly list As New List(Of Item)
        Public Function Item(UniqueID As Object) As Item
            Return list.First(Function(i) i.UniqueID = CStr(UniqueID))
        End Function
        Friend Sub Add(uid As String, specific As Object)
            list.Add(New Item(Form, uid, specific))
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Item
        Private ReadOnly form As Form
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Specific As Object
        Friend Sub New(owner As Form, uid As String, control As Object)
            form = owner
            UniqueID = uid
            Specific = control
        End Sub
        ''' <summary>
        ''' A user clicks the item: ITEM_PRESSED before, which a handler may refuse, then the click's
        ''' effect (1 in find mode finds the document of item 8; 1 in OK mode and 2 close the form),
        ''' then ITEM_PRESSED after.
        ''' </summary>
        Public Sub Click()
            If Not form.App.RaiseItem(form, UniqueID, BoEventTypes.et_ITEM_PRESSED, True) Then Return
            If UniqueID = "1" AndAlso form.Mode = BoFormMode.fm_FIND_MODE Then
                form.LoadDocument("DocNum", form.Items.Item("8").Specific.Value)
            ElseIf UniqueID = "2" OrElse (UniqueID = "1" AndAlso form.Mode = BoFormMode.fm_OK_MODE) Then
                form.Close()
            End If
            form.App.RaiseItem(form, UniqueID, BoEventTypes.et_ITEM_PRESSED, False)
        End Sub
    End Class

    Public Class Button
    End Class
    Public Class StaticText
        Public Property Caption As String
    End Class
    Public Class EditText
        Public Property Value As String = ""
        Public Property [String] As String
            Get
                Return Value
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property
    End Class
    Public Class CheckBox
        Public Property Caption As String
        Friend DataSource As UserDataSource
        ''' <summary>Ticked when its user data source holds Y.</summary>
        Public ReadOnly Property Checked As Boolean
            Get
                ' Checked here can only be read and is tied to a stored Y, whereas in the UI API a
                ' checkbox's Checked can also be set.
                Return DataSource.ValueEx = "Y"
            End Get
        End Property
    End Class

    Public Class DataSources
        Public ReadOnly Property DBDataSources As New DBDataSources
        Public ReadOnly Property UserDataSources As New UserDataSources
    End Class
    Public Class DBDataSources
        Inherits List(Of DBDataSource)
        Public Shadows Function Item(UniqueID As String) As DBDataSource
            Return Find(Function(d) d.TableName = UniqueID)
        End Function
    End Class
    ''' <summary>A table's rows as the form shows them.</summary>
    Public Class DBDataSource
        Private ReadOnly company As SAPbobsCOM.Company
        Private rows As New Data.DataTable
        Public ReadOnly Property TableName As String
        Friend Sub New(comp As SAPbobsCOM.Company, table As String)
            company = comp
            TableName = table
        End Sub
        Friend Sub Load(column As String, value As Object)
            rows = company.Run("SELECT * FROM " & TableName & " WHERE """ & column & """ = @p0", value)
            If rows.Rows.Count = 0 Then Throw New Exception("Aucun enregistrement correspondant dans " & TableName & " (" & column & " " & CStr(value) & ")")
        End Sub
        Public Function GetValue(Index As String, RecordNumber As Integer) As String
            Return CStr(SAPbobsCOM.Company.Plain(rows.Rows(RecordNumber)(Index), rows.Columns(Index).DataType))
        End Function
    End Class
    Public Class UserDataSources
        Private ReadOnly list As New List(Of UserDataSource)
        Public Function Item(UniqueID As String) As UserDataSource
            Return list.First(Function(d) d.UID = UniqueID)
        End Function
        Friend Sub Add(uid As String)
            list.Add(New UserDataSource With {.UID = uid})
        End Sub
    End Class
    Public Class UserDataSource
        Public Property UID As String
        Public Property ValueEx As String = ""
    End Class
End Namespace
