' Stand-in for the UI API's Grid (SAPbouiCOM): its DataTable runs queries on the company
' database and keeps each column's type; columns, combo columns and cell locks.
Imports System.Globalization

Namespace SAPbouiCOM
    ''' <summary>
    ''' This stub has only two column types, while the UI API's BoGridColumnType also has others,
    ''' such as gct_CheckBox and gct_LinkedButton.
    ''' </summary>
    Public Enum BoGridColumnType
        gct_EditText
        gct_ComboBox
    End Enum
    Public Enum BoComboDisplayType
        cdt_Value
        cdt_Description
    End Enum

    Public Class Grid
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property Columns As New GridColumns
        Public ReadOnly Property CommonSetting As New CommonSetting
        Friend Sub New(company As SAPbobsCOM.Company)
            DataTable = New DataTable(company, Me)
        End Sub
        Public ReadOnly Property Rows As DataRows
            Get
                Return DataTable.Rows
            End Get
        End Property
        ''' <summary>Grid rows are neither sorted nor collapsed: row i shows data table row i.</summary>
        Public Function GetDataTableRowIndex(RowIndex As Integer) As Integer
            Return RowIndex
        End Function
    End Class

    Public Class DataTable
        Private ReadOnly company As SAPbobsCOM.Company, grid As Grid
        Private table As New Data.DataTable
        Friend Sub New(comp As SAPbobsCOM.Company, owner As Grid)
            company = comp
            grid = owner
        End Sub
        ''' <summary>Fills the table, and the grid's columns anew, from the query.</summary>
        Public Sub ExecuteQuery(Query As String)
            table = company.Run(Query)
            grid.Columns.Reset(table)
            grid.CommonSetting.Reset()
        End Sub
        Private Function Column(index As Object) As Data.DataColumn
            Return If(TypeOf index Is String, table.Columns(CStr(index)), table.Columns(CInt(index)))
        End Function
        Public Function GetValue(Column As Object, rowIndex As Integer) As Object
            Dim c As Data.DataColumn = Me.Column(Column)
            Return SAPbobsCOM.Company.Plain(table.Rows(rowIndex)(c), c.DataType)
        End Function
        ''' <summary>Stores the value in the column's type; text is read as the invariant culture writes it.</summary>
        Public Sub SetValue(Column As Object, rowIndex As Integer, Value As Object)
            Dim c As Data.DataColumn = Me.Column(Column)
            If TypeOf Value Is String AndAlso c.DataType IsNot GetType(String) Then
                Value = If(CStr(Value) = "", DBNull.Value, Convert.ChangeType(Value, c.DataType, CultureInfo.InvariantCulture))
            End If
            table.Rows(rowIndex)(c) = Value
        End Sub
        Public ReadOnly Property Rows As New DataRows(Function() table.Rows.Count)
    End Class

    Public Class DataRows
        Private ReadOnly counter As Func(Of Integer)
        Friend Sub New(count As Func(Of Integer))
            counter = count
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return counter()
            End Get
        End Property
    End Class

    Public Class GridColumns
        Implements IEnumerable
        Private list As New List(Of GridColumn)
        Friend Sub Reset(table As Data.DataTable)
            list = table.Columns.Cast(Of Data.DataColumn).Select(Function(c) New GridColumn(c.ColumnName)).ToList()
        End Sub
        Public Function Item(Index As Object) As GridColumn
            Return If(TypeOf Index Is String, list.First(Function(c) c.UniqueID = CStr(Index)), list(CInt(Index)))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Interface ComboBoxColumn
        Property DisplayType As BoComboDisplayType
        ReadOnly Property ValidValues As ValidValues
    End Interface

    ''' <summary>A grid column; once its Type is gct_ComboBox, it is used as a ComboBoxColumn too.</summary>
    Public Class GridColumn
        Implements ComboBoxColumn
        Public ReadOnly Property UniqueID As String
        Public Property Visible As Boolean = True
        Public Property Editable As Boolean = True
        Public Property Type As BoGridColumnType
        Public ReadOnly Property TitleObject As New ColumnTitle
        Public Property DisplayType As BoComboDisplayType Implements ComboBoxColumn.DisplayType
        Public ReadOnly Property ValidValues As New ValidValues Implements ComboBoxColumn.ValidValues
        Friend Sub New(uid As String)
            UniqueID = uid
            TitleObject.Caption = uid
        End Sub
    End Class
    Public Class ColumnTitle
        Public Property Caption As String
    End Class

    Public Class ValidValues
        Implements IEnumerable
        Private ReadOnly list As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' Add returns nothing in this stub, while the UI API's ValidValues.Add returns the
        ''' ValidValue it added.
        ''' </summary>
        Public Sub Add(Value As String, Description As String)
            list.Add(New KeyValuePair(Of String, String)(Value, Description))
        End Sub
        ''' <summary>
        ''' In this stub, enumeration yields KeyValuePair(Value, Description). The UI API's
        ''' ValidValues holds ValidValue objects that expose Value and Description properties.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    ''' <summary>Cell locks, by 1-based row and column numbers.</summary>
    Public Class CommonSetting
        Private ReadOnly locked As New HashSet(Of String)
        Friend Sub Reset()
            locked.Clear()
        End Sub
        Public Sub SetCellEditable(Row As Integer, Column As Integer, Editable As Boolean)
            If Editable Then locked.Remove(Row & "," & Column) Else locked.Add(Row & "," & Column)
        End Sub
        Public Function GetCellEditable(Row As Integer, Column As Integer) As Boolean
            Return Not locked.Contains(Row & "," & Column)
        End Function
    End Class
End Namespace
