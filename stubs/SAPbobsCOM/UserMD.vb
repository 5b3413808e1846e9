' Stand-in for the DI API's metadata objects (SAPbobsCOM): UserTablesMD, UserFieldsMD and
' UserPermissionTree, kept in OUTB, CUFD/UFD1 and OUPT/USR3 of the stand-in database.
Namespace SAPbobsCOM
    Public Enum BoUTBTableType
        bott_NoObject
    End Enum
    Public Enum BoFieldTypes
        db_Alpha
        db_Memo
    End Enum
    Public Enum BoUPTOptions
        bou_FullNone
    End Enum

    Public Class UserTablesMD
        Private ReadOnly comp As Company
        Public Property TableName As String
        Public Property TableDescription As String
        Public Property TableType As BoUTBTableType
        Friend Sub New(company As Company)
            comp = company
        End Sub
        ''' <summary>Creates "@TableName" with Code and Name, registered as a user table.</summary>
        Public Function Add() As Integer
            Return comp.Attempt(Sub()
                                    comp.Run("CREATE TABLE ""@" & TableName & """ (Code NVARCHAR(50) PRIMARY KEY, Name NVARCHAR(100))")
                                    comp.Run("INSERT INTO OUTB (TableName, Descr, ObjectType) VALUES (@p0, @p1, @p2)", TableName, TableDescription, CInt(TableType))
                                End Sub)
        End Function
    End Class

    Public Class ValidValuesMD
        Private ReadOnly added As New List(Of String())
        Public Property Value As String = ""
        Public Property Description As String = ""
        ''' <summary>Keeps the current value and starts a new one.</summary>
        Public Sub Add()
            added.Add({Value, Description})
            Value = ""
            Description = ""
        End Sub
        Friend Function All() As List(Of String())
            Dim values As New List(Of String())(added)
            If Value <> "" Then values.Add({Value, Description})
            Return values
        End Function
    End Class

    Public Class UserFieldsMD
        Private ReadOnly comp As Company
        Private key As Integer
        Public Property TableName As String
        Public Property Name As String
        Public Property Description As String
        Public Property Type As BoFieldTypes
        Public Property Size As Integer = 10
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property DefaultValue As String = ""
        Public ReadOnly Property ValidValues As New ValidValuesMD
        Friend Sub New(company As Company)
            comp = company
        End Sub
        ''' <summary>A user table's TableID has its "@", given or not.</summary>
        Private Function TableID() As String
            If TableName.StartsWith("@") OrElse comp.Run("SELECT 1 FROM OUTB WHERE TableName = @p0", TableName).Rows.Count = 0 Then Return TableName
            Return "@" & TableName
        End Function
        ''' <summary>
        ''' Adds column U_Name with its CUFD and UFD1 rows; a field on INV1 goes onto every lines table.
        ''' </summary>
        Public Function Add() As Integer
            Dim id As String = TableID()
            Dim sqlType As String = {"NVARCHAR(" & Size & ")", "TEXT"}(Type)
            Dim tables As IEnumerable(Of String) = If(id = "INV1", Company.DocTables.Values.Select(Function(p) p & "1"), {id})
            Return comp.Attempt(Sub()
                                    For Each table As String In tables
                                        comp.Run("ALTER TABLE """ & table & """ ADD COLUMN ""U_" & Name & """ " & sqlType & If(Mandatory = BoYesNoEnum.tYES, " NOT NULL", "") &
                                                 If(DefaultValue = "", "", " DEFAULT '" & DefaultValue.Replace("'", "''") & "'"))
                                    Next
                                    key = CInt(comp.Run("SELECT COALESCE(MAX(FieldID) + 1, 0) FROM CUFD WHERE TableID = @p0", id).Rows(0)(0))
                                    comp.Run("INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, SizeID, Dflt, ""NotNull"") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                             id, key, Name, Description, "AM".Substring(Type, 1), Size, DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"))
                                    Dim index As Integer = 0
                                    For Each value As String() In ValidValues.All()
                                        comp.Run("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@p0, @p1, @p2, @p3, @p4)", id, key, index, value(0), value(1))
                                        index += 1
                                    Next
                                End Sub)
        End Function
        ''' <summary>
        ''' Only the name and description are read back, unlike the DI API's GetByKey, which also
        ''' loads the field's type, size, default value and valid values.
        ''' </summary>
        Public Function GetByKey(TableName As String, FieldID As Integer) As Boolean
            Dim field As DataTable = comp.Run("SELECT AliasID, Descr FROM CUFD WHERE TableID = @p0 AND FieldID = @p1", TableName, FieldID)
            If field.Rows.Count = 0 Then Return False
            Me.TableName = TableName
            key = FieldID
            Name = CStr(field.Rows(0)(0))
            Description = CStr(field.Rows(0)(1))
            Return True
        End Function
        ''' <summary>Writes the description of the field read by GetByKey.</summary>
        Public Function Update() As Integer
            ' Only Description is written, whatever else was changed; the DI API's Update also
            ' writes the field's other properties.
            Return comp.Attempt(Sub() comp.Run("UPDATE CUFD SET Descr = @p0 WHERE TableID = @p1 AND FieldID = @p2", Description, TableName, key))
        End Function
    End Class

    Public Class UserPermissionTree
        Private ReadOnly comp As Company
        Public Property PermissionID As String
        Public Property Name As String
        Public Property ParentID As String = ""
        Public Property Options As BoUPTOptions
        Public Property IsItem As BoYesNoEnum
        Friend Sub New(company As Company)
            comp = company
        End Sub
        Public Function GetByKey(PermissionID As String) As Boolean
            Dim entry As DataTable = comp.Run("SELECT Name, ParentID, Options, IsItem FROM OUPT WHERE PermId = @p0", PermissionID)
            If entry.Rows.Count = 0 Then Return False
            Me.PermissionID = PermissionID
            Name = CStr(entry.Rows(0)(0))
            ParentID = Company.Plain(entry.Rows(0)(1), GetType(String))
            Options = CInt(entry.Rows(0)(2))
            IsItem = If(CStr(entry.Rows(0)(3)) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            Return True
        End Function
        ''' <summary>Adds the entry under ParentID, which must exist.</summary>
        Public Function Add() As Integer
            Return comp.Attempt(Sub()
                                    If ParentID <> "" AndAlso comp.Run("SELECT 1 FROM OUPT WHERE PermId = @p0", ParentID).Rows.Count = 0 Then Throw New Exception("Autorisation parente introuvable : " & ParentID)
                                    comp.Run("INSERT INTO OUPT (PermId, Name, ParentID, Options, IsItem) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                             PermissionID, Name, ParentID, CInt(Options), If(IsItem = BoYesNoEnum.tYES, "Y", "N"))
                                End Sub)
        End Function
        ''' <summary>Removes the entry read by GetByKey and the users' values on it; refused while it has children.</summary>
        Public Function Remove() As Integer
            Return comp.Attempt(Sub()
                                    If comp.Run("SELECT 1 FROM OUPT WHERE ParentID = @p0", PermissionID).Rows.Count > 0 Then Throw New Exception("Autorisation avec des sous-autorisations : " & PermissionID)
                                    comp.Run("DELETE FROM USR3 WHERE PermId = @p0", PermissionID)
                                    comp.Run("DELETE FROM OUPT WHERE PermId = @p0", PermissionID)
                                End Sub)
        End Function
    End Class
End Namespace
