' Stand-in for the DI API's Documents and Document_Lines (SAPbobsCOM): a document's lines read
' from its lines table, with their user fields and the DI properties FreeText (column FreeTxt)
' and ShipDate; Update writes what changed.
Namespace SAPbobsCOM
    Public Class Documents
        Private ReadOnly comp As Company, prefix As String
        Public ReadOnly Property Lines As Document_Lines
        Friend Sub New(company As Company, tablePrefix As String)
            comp = company
            prefix = tablePrefix
        End Sub
        Public Function GetByKey(DocEntry As Integer) As Boolean
            If comp.Run("SELECT 1 FROM O" & prefix & " WHERE DocEntry = @p0", DocEntry).Rows.Count = 0 Then
                comp.Fail(-2028, "Document introuvable : " & DocEntry)
                Return False
            End If
            Dim rows As DataTable = comp.Run("SELECT * FROM " & prefix & "1 WHERE DocEntry = @p0 ORDER BY VisOrder", DocEntry)
            rows.AcceptChanges()
            _Lines = New Document_Lines(rows)
            Return True
        End Function
        ''' <summary>Writes each changed value of each line: 0, or an error code.</summary>
        Public Function Update() As Integer
            ' Only the changed columns of lines that were read are written, unlike the DI API's
            ' Update, which also saves the header and any lines that were added.
            Return comp.Attempt(Sub()
                                    For Each row As DataRow In Lines.Rows.Rows
                                        If row.RowState <> DataRowState.Modified Then Continue For
                                        For Each column As DataColumn In Lines.Rows.Columns
                                            Dim value As Object = row(column)
                                            If value.Equals(row(column, DataRowVersion.Original)) Then Continue For
                                            If TypeOf value Is Date Then value = CDate(value).ToString(Company.DateFormat)
                                            comp.Run("UPDATE " & prefix & "1 SET """ & column.ColumnName & """ = @p0 WHERE DocEntry = @p1 AND LineNum = @p2", value, row("DocEntry"), row("LineNum"))
                                        Next
                                    Next
                                End Sub)
        End Function
    End Class

    Public Class Document_Lines
        Friend ReadOnly Rows As DataTable
        Private current As DataRow
        Friend Sub New(lines As DataTable)
            Rows = lines
            If lines.Rows.Count > 0 Then current = lines.Rows(0)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Rows.Count
            End Get
        End Property
        Public Sub SetCurrentLine(LineNum As Integer)
            current = Rows.Rows(LineNum)
        End Sub
        Public ReadOnly Property LineNum As Integer
            Get
                Return CInt(current("LineNum"))
            End Get
        End Property
        Public Property FreeText As String
            Get
                Return Company.Plain(current("FreeTxt"), GetType(String))
            End Get
            Set(value As String)
                current("FreeTxt") = value
            End Set
        End Property
        Public Property ShipDate As Date
            Get
                Return If(IsDBNull(current("ShipDate")), Nothing, CDate(current("ShipDate")))
            End Get
            Set(value As Date)
                current("ShipDate") = If(value = Nothing, DBNull.Value, CObj(value))
            End Set
        End Property
        Public ReadOnly Property UserFields As UserFields
            Get
                Return New UserFields(New Fields(current))
            End Get
        End Property
    End Class

    Public Class UserFields
        Public ReadOnly Property Fields As Fields
        Friend Sub New(lineFields As Fields)
            Fields = lineFields
        End Sub
    End Class
End Namespace
