' Stand-in for the maker's framework (IXVINOR_SBOClass): SBOTools, the helpers an extension calls
' on the client and the company database that the host hands over with Init.
Imports System.Xml

Namespace IXVINOR_SBOClass
    Public Class SBOTools
        Public Shared ReadOnly Property SboApp As SAPbouiCOM.Application
        Public Shared ReadOnly Property SboCompany As SAPbobsCOM.Company

        ''' <summary>The host hands over its client and its logged-in company.</summary>
        Public Shared Sub Init(application As SAPbouiCOM.Application, company As SAPbobsCOM.Company)
            _SboApp = application
            _SboCompany = company
            ADO.ADOcnSBO = New AdoConnection(company)
        End Sub

        Public Shared Function UDTExists(TableName As String) As Boolean
            Return SboCompany.Run("SELECT 1 FROM OUTB WHERE TableName = @p0", TableName).Rows.Count > 0
        End Function
        ''' <summary>Whether the user field exists; a user table's TableID has its "@", given or not.</summary>
        Public Shared Function UDFExists(TableName As String, FieldName As String) As Boolean
            Return SboCompany.Run("SELECT 1 FROM CUFD WHERE TableID IN (@p0, '@' || @p0) AND AliasID = @p1", TableName, FieldName).Rows.Count > 0
        End Function
        ''' <summary>The first value of the first row, "" where there is none.</summary>
        Public Shared Function GetSelect(Query As String) As String
            Dim rows As DataTable = SboCompany.Run(Query)
            If rows.Rows.Count = 0 Then Return ""
            Return CStr(SAPbobsCOM.Company.Plain(rows.Rows(0)(0), rows.Columns(0).DataType))
        End Function

        ''' <summary>Creates the authorisation under ParentID when it is missing; 0 or the error code.</summary>
        Public Shared Function CheckAuth(PermissionID As String, Name As String, Options As SAPbobsCOM.BoUPTOptions, Optional ParentID As String = "", Optional FormType As String = Nothing, Optional IsItem As Boolean = False) As Integer
            Dim tree As SAPbobsCOM.UserPermissionTree = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            If tree.GetByKey(PermissionID) Then Return 0
            tree.PermissionID = PermissionID
            tree.Name = Name
            tree.Options = Options
            tree.ParentID = ParentID
            tree.IsItem = If(IsItem, SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
            Return tree.Add()
        End Function
        ''' <summary>Removes the authorisation and all below it; 0 on success.</summary>
        Public Shared Function RemoveAuth(PermissionID As String) As Integer
            For Each child As DataRow In SboCompany.Run("SELECT PermId FROM OUPT WHERE ParentID = @p0", PermissionID).Rows
                Dim result As Integer = RemoveAuth(CStr(child(0)))
                If result <> 0 Then Return result
            Next
            Dim tree As SAPbobsCOM.UserPermissionTree = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            If Not tree.GetByKey(PermissionID) Then Return 0
            Return tree.Remove()
        End Function
        ''' <summary>The logged-in user's value on the authorisation; a superuser has F.</summary>
        Public Shared Function HasAuth(PermissionID As String) As String
            Dim user As DataRow = SboCompany.Run("SELECT USER_CODE, SUPERUSER FROM OUSR WHERE USERID = @p0", SboCompany.UserSignature).Rows(0)
            If CStr(user(1)) = "Y" Then Return "F"
            Dim sboBob As SAPbobsCOM.SBObob = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            Return sboBob.GetSystemPermission(CStr(user(0)), PermissionID).Fields.Item(0).Value
        End Function

        Public Shared ReadOnly Property IsB1HVersion As Boolean
            Get
                Return SboCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
            End Get
        End Property
        Public Shared Sub StartTransaction()
            SboCompany.StartTransaction()
        End Sub
        ''' <summary>Ends the transaction; a rollback shows Message when ShowMessage is set.</summary>
        Public Shared Sub EndTransaction(Type As SAPbobsCOM.BoWfTransOpt, ShowMessage As Boolean, Retries As Integer, IsError As Boolean, Message As String)
            SboCompany.EndTransaction(Type)
            If Type = SAPbobsCOM.BoWfTransOpt.wf_RollBack AndAlso ShowMessage Then SboApp.StatusBar.SetText(Message)
        End Sub
        Public Shared ReadOnly Property InTransaction As Boolean
            Get
                Return SboCompany.InTransaction
            End Get
        End Property
        ''' <summary>A date as the company database stores it.</summary>
        Public Shared Function Date2Str(Value As Date) As String
            Return Value.ToString(SAPbobsCOM.Company.DateFormat)
        End Function

        Public Shared ReadOnly Property SboActiveForm As SAPbouiCOM.Form
            Get
                Return SboApp.Forms.ActiveForm
            End Get
        End Property
        Public Shared Function FormExists(FormUID As String) As Boolean
            Return SboApp.Forms.Item(FormUID) IsNot Nothing
        End Function
        ''' <summary>The stand-in client draws no form, so there is no layout to restore.</summary>
        Public Shared Sub FormLoadSettings(AppName As String, FormUID As String, Columns As Boolean, Size As Boolean, Suffix As String)
        End Sub
        ''' <summary>The stand-in client draws no form, so there is no layout to keep.</summary>
        Public Shared Sub FormSaveSettings(AppName As String, FormUID As String, Columns As Boolean, Size As Boolean, Suffix As String)
        End Sub
        ''' <summary>The SRF file's XML without its comments and layout white space.</summary>
        Public Shared Function LoadAndCleanSRF(FileName As String) As XmlDocument
            Dim xml As New XmlDocument
            Using reader As XmlReader = XmlReader.Create(FileName, New XmlReaderSettings With {.IgnoreComments = True, .IgnoreWhitespace = True})
                xml.Load(reader)
            End Using
            Return xml
        End Function

        Public Class DI
            ''' <summary>Hands out business objects and releases them at the end of its Using block.</summary>
            Public Class BusinessObjectManager
                Implements IDisposable
                Public Function GetBusinessObject(Type As SAPbobsCOM.BoObjectTypes) As Object
                    Return SboCompany.GetBusinessObject(Type)
                End Function
                ''' <summary>The stand-in objects hold no COM reference: nothing to release.</summary>
                Public Sub Dispose() Implements IDisposable.Dispose
                End Sub
            End Class
        End Class

        Public Class ADO
            Public Shared Property ADOcnSBO As AdoConnection
            Public Shared Function ProcExists(DBName As String, ProcName As String) As Boolean
                Return SboCompany.Run("SELECT 1 FROM PROCEDURES WHERE Name = @p0", ProcName).Rows.Count > 0
            End Function
        End Class

        Public Class UI
            Public Class Menus
                ''' <summary>Adds the entry to the menu; an entry already there is not added twice.</summary>
                Public Shared Sub Add(Menus As SAPbouiCOM.Menus, UniqueID As String, Caption As String, Type As SAPbouiCOM.BoMenuType, Position As Integer, Enabled As Boolean, Checked As Boolean, ImagePath As String)
                    If Menus.Exists(UniqueID) Then Return
                    Dim entry As SAPbouiCOM.MenuItem = Menus.Add(UniqueID, Caption, Type, Position)
                    entry.Enabled = Enabled
                    entry.Checked = Checked
                    entry.Image = ImagePath
                End Sub
                Public Shared Sub Enable(Menus As SAPbouiCOM.Menus, UniqueID As String, Enabled As Boolean, Checked As Boolean)
                    If Not Menus.Exists(UniqueID) Then Return
                    Menus.Item(UniqueID).Enabled = Enabled
                    Menus.Item(UniqueID).Checked = Checked
                End Sub
            End Class

            Public Class Grid
                ''' <summary>The combo's values from the query's first two columns (value, description).</summary>
                Public Shared Sub LoadValidValuesByInLine(Column As SAPbouiCOM.ComboBoxColumn, Query As String, AddEmptyValue As Boolean)
                    Dim values As SAPbobsCOM.Recordset = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    values.DoQuery(Query)
                    AddValues(Column, values, AddEmptyValue)
                End Sub
                ''' <summary>The combo's values from the user field's valid values.</summary>
                Public Shared Sub LoadUDFValidValuesByInLine(Column As SAPbouiCOM.ComboBoxColumn, TableID As String, AliasID As String, AddEmptyValue As Boolean)
                    Dim sboBob As SAPbobsCOM.SBObob = SboCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
                    AddValues(Column, sboBob.GetFieldValidValues(TableID, "U_" & AliasID), AddEmptyValue)
                End Sub
                Private Shared Sub AddValues(Column As SAPbouiCOM.ComboBoxColumn, values As SAPbobsCOM.Recordset, AddEmptyValue As Boolean)
                    While Not values.EoF
                        Column.ValidValues.Add(Convert.ToString(values.Fields.Item(0).Value), Convert.ToString(values.Fields.Item(1).Value))
                        values.MoveNext()
                    End While
                    If AddEmptyValue Then Column.ValidValues.Add("", "")
                End Sub
            End Class
        End Class
    End Class
End Namespace
