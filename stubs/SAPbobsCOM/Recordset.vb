' Stand-in for the DI API's Recordset, Fields and SBObob (SAPbobsCOM), on the stand-in Company's
' SQLite database.
Namespace SAPbobsCOM
    Public Class Recordset
        Private ReadOnly comp As Company
        Private table As New DataTable, position As Integer
        Friend Sub New(company As Company)
            comp = company
        End Sub
        Public Sub DoQuery(sql As String)
            Load(comp.Run(sql))
        End Sub
        Friend Function Load(rows As DataTable) As Recordset
            table = rows
            position = 0
            Return Me
        End Function
        Public ReadOnly Property EoF As Boolean
            Get
                Return position >= table.Rows.Count
            End Get
        End Property
        Public Sub MoveNext()
            position += 1
        End Sub
        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(table.Rows(position))
            End Get
        End Property
    End Class

    ''' <summary>The fields of one row, by index or by column name.</summary>
    Public Class Fields
        Private ReadOnly row As DataRow
        Friend Sub New(dataRow As DataRow)
            row = dataRow
        End Sub
        Public Function Item(index As Object) As Field
            Return New Field(row, row.Table.Columns(index))
        End Function
    End Class

    Public Class Field
        Private ReadOnly row As DataRow, column As DataColumn
        Friend Sub New(dataRow As DataRow, dataColumn As DataColumn)
            row = dataRow
            column = dataColumn
        End Sub
        Public Property Value As Object
            Get
                Return Company.Plain(row(column), column.DataType)
            End Get
            Set(value As Object)
                row(column) = If(value, DBNull.Value)
            End Set
        End Property
    End Class

    Public Class SBObob
        Private ReadOnly comp As Company
        Friend Sub New(company As Company)
            comp = company
        End Sub
        ''' <summary>Value and description of each valid value of a user field (FieldName with U_).</summary>
        Public Function GetFieldValidValues(TableName As String, FieldName As String) As Recordset
            Return New Recordset(comp).Load(comp.Run("SELECT V.FldValue, V.Descr FROM UFD1 V INNER JOIN CUFD F ON F.TableID = V.TableID AND F.FieldID = V.FieldID " &
                "WHERE F.TableID = @p0 AND 'U_' || F.AliasID = @p1 ORDER BY V.IndexID", TableName, FieldName))
        End Function
        ''' <summary>The user's value on a permission: F, R or N (none when never set).</summary>
        Public Function GetSystemPermission(UserCode As String, PermissionID As String) As Recordset
            Return New Recordset(comp).Load(comp.Run("SELECT COALESCE((SELECT Permission FROM USR3 WHERE UserCode = @p0 AND PermId = @p1), 'N')", UserCode, PermissionID))
        End Function
        Public Sub SetSystemPermission(UserCode As String, PermissionID As String, Permission As String)
            comp.Run("INSERT OR REPLACE INTO USR3 (UserCode, PermId, Permission) VALUES (@p0, @p1, @p2)", UserCode, PermissionID, Permission)
        End Sub
    End Class
End Namespace
