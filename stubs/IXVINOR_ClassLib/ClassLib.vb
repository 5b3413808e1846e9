' Stand-in for the maker's class library (IXVINOR_ClassLib): ADO helpers on the company
' database, string and number cleaning for SQL and XML, and the local settings of the machine
' (Visual Basic's GetSetting and SaveSetting).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports IXVINOR_SBOClass

Namespace IXVINOR_ClassLib
    Public Class ADOTools
        Public Shared Function QueryToDataTable(Connection As AdoConnection, Query As String, TableName As String) As DataTable
            Dim rows As DataTable = Connection.Company.Run(Query)
            rows.TableName = TableName
            Return rows
        End Function
        Public Shared Function ColumnExists(Connection As AdoConnection, DBName As String, TableName As String, ColumnName As String, ServerType As SAPbobsCOM.BoDataServerTypes) As Boolean
            Return Connection.Company.Run("SELECT 1 FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", TableName, ColumnName).Rows.Count > 0
        End Function
    End Class

    Public Class Objets
        ''' <summary>Text ready to stand between single quotes in SQL.</summary>
        Public Shared Function StrClean(Value As String, AddQuotes As Boolean) As String
            Value = Value.Replace("'", "''")
            Return If(AddQuotes, "'" & Value & "'", Value)
        End Function
        ''' <summary>XML without the white space between its tags.</summary>
        Public Shared Function StrCleanInnerXML(Xml As String, AddQuotes As Boolean) As String
            Xml = Regex.Replace(Xml, ">\s+<", "><")
            Return If(AddQuotes, "'" & Xml & "'", Xml)
        End Function
        ''' <summary>A number as SQL writes it: with a point where Invariant is set.</summary>
        Public Shared Function ValClean(Value As Object, AddQuotes As Boolean, Invariant As Boolean) As String
            Dim text As String = Convert.ToString(Value, If(Invariant, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture))
            Return If(AddQuotes, "'" & text & "'", text)
        End Function
        Public Shared Function LocalGetSetting(AppName As String, Section As String, Key As String, DefaultValue As String) As String
            Return GetSetting(AppName, Section, Key, DefaultValue)
        End Function
        Public Shared Sub LocalSaveSetting(AppName As String, Section As String, Key As String, Value As String)
            SaveSetting(AppName, Section, Key, Value)
        End Sub
    End Class
End Namespace
