' Stand-in for the ERP client's DI API (SAPbobsCOM): the Company and the company database, on a
' SQLite file through Debian's Mono.Data.Sqlite. Only the members that QualeLia, the example and
' the tests call. The database is of the MSSQL kind: procedures are recorded in PROCEDURES.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM
    ''' <summary>
    ''' These numbers are not the DI API's. Starting at 1001 keeps them apart from document object
    ''' types such as 17, which GetBusinessObject also accepts.
    ''' </summary>
    Public Enum BoObjectTypes
        oUserFields = 1001
        oUserTables
        BoRecordset
        BoBridge
        oUserPermissionTree
    End Enum
    Public Enum BoDataServerTypes
        dst_MSSQL
        dst_HANADB
    End Enum
    Public Enum BoWfTransOpt
        wf_RollBack
        wf_Commit
    End Enum
    Public Enum BoYesNoEnum
        tNO
        tYES
    End Enum

    Public Class Company
        ''' <summary>Header/lines table prefix of each document object type (ORDR/RDR1 for 17).</summary>
        Friend Shared ReadOnly DocTables As New Dictionary(Of Integer, String) From {
            {23, "QUT"}, {17, "RDR"}, {15, "DLN"}, {16, "RDN"}, {13, "INV"}, {14, "RIN"}, {203, "DPI"},
            {540000006, "PQT"}, {22, "POR"}, {20, "PDN"}, {21, "RPD"}, {18, "PCH"}, {19, "RPC"}, {204, "DPO"},
            {67, "WTR"}, {59, "IGN"}, {60, "IGE"}}
        ''' <summary>How dates are stored as text.</summary>
        Friend Const DateFormat As String = "yyyy-MM-dd"
        Public Property CompanyDB As String
        Public Property UserName As String = "manager"
        ''' <summary>
        ''' Fixed to MSSQL and read-only here, whereas in the DI API the caller sets DbServerType
        ''' before Connect.
        ''' </summary>
        Public ReadOnly Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_MSSQL
        ''' <summary>
        ''' A fixed number here, where the DI API reports the version of the connected server.
        ''' </summary>
        Public ReadOnly Property Version As Integer = 1000000
        Public ReadOnly Property UserSignature As Integer
        Public ReadOnly Property InTransaction As Boolean
        Private cn As SqliteConnection
        Private lastCode As Integer, lastDesc As String = ""

        ''' <summary>Opens CompanyDB, made with the stand-in schema when missing, and logs UserName in.</summary>
        Public Function Connect() As Integer
            ' Unlike the DI API's Connect, which logs in to a server with a password, this opens a
            ' local SQLite file, builds the schema when the file is new, and only checks that
            ' UserName exists in OUSR.
            Dim isNew As Boolean = Not IO.File.Exists(CompanyDB)
            cn = New SqliteConnection("Data Source=" & CompanyDB)
            cn.Open()
            If isNew Then Run(Schema())
            Dim user As DataTable = Run("SELECT USERID FROM OUSR WHERE USER_CODE = @p0", UserName)
            If user.Rows.Count = 0 Then Return Fail(-1, "Utilisateur inconnu : " & UserName)
            _UserSignature = CInt(user.Rows(0)(0))
            Return 0
        End Function

        Private Shared Function Schema() As String
            Dim sql As String = "CREATE TABLE OUSR (USERID INTEGER PRIMARY KEY, USER_CODE NVARCHAR(25) NOT NULL UNIQUE, U_NAME NVARCHAR(155), SUPERUSER CHAR(1) NOT NULL DEFAULT 'N');" &
                "INSERT INTO OUSR VALUES (1, 'manager', 'manager', 'Y');" &
                "CREATE TABLE OUTB (TableName NVARCHAR(20) PRIMARY KEY, Descr NVARCHAR(30), ObjectType INTEGER);" &
                "CREATE TABLE CUFD (TableID NVARCHAR(20), FieldID INTEGER, AliasID NVARCHAR(50), Descr NVARCHAR(80), TypeID CHAR(1), SizeID INTEGER, Dflt NVARCHAR(254), ""NotNull"" CHAR(1) DEFAULT 'N', RTable NVARCHAR(20), PRIMARY KEY (TableID, FieldID));" &
                "CREATE TABLE UFD1 (TableID NVARCHAR(20), FieldID INTEGER, IndexID INTEGER, FldValue NVARCHAR(254), Descr NVARCHAR(254), PRIMARY KEY (TableID, FieldID, IndexID));" &
                "CREATE TABLE OUPT (PermId NVARCHAR(20) PRIMARY KEY, Name NVARCHAR(100), ParentID NVARCHAR(20), Options INTEGER, IsItem CHAR(1));" &
                "CREATE TABLE USR3 (UserCode NVARCHAR(25), PermId NVARCHAR(20), Permission CHAR(1), PRIMARY KEY (UserCode, PermId));" &
                "CREATE TABLE PROCEDURES (Name NVARCHAR(128) PRIMARY KEY, Params NVARCHAR(4000), Body TEXT);"
            For Each doc As KeyValuePair(Of Integer, String) In DocTables
                sql &= String.Format("CREATE TABLE O{0} (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, DocType CHAR(1) DEFAULT 'I', ObjType NVARCHAR(20) DEFAULT '{1}');" &
                    "CREATE TABLE {0}1 (DocEntry INTEGER, LineNum INTEGER, VisOrder INTEGER, ItemCode NVARCHAR(50), AcctCode NVARCHAR(15), Dscription NVARCHAR(200), " &
                    "Quantity NUMERIC, OpenQty NUMERIC, LineTotal NUMERIC, LineStatus CHAR(1) DEFAULT 'O', BaseType INTEGER DEFAULT -1, BaseEntry INTEGER, BaseLine INTEGER, " &
                    "ObjType NVARCHAR(20) DEFAULT '{1}', FreeTxt NVARCHAR(100), ShipDate DATETIME, PRIMARY KEY (DocEntry, LineNum));", doc.Value, doc.Key)
            Next
            Return sql
        End Function

        ''' <summary>
        ''' Runs SQL as written, values bound to @p0, @p1…; a CREATE PROCEDURE script is recorded, and
        ''' EXEC name args runs the recorded body with the arguments bound to its @parameters in order.
        ''' </summary>
        Friend Function Run(sql As String, ParamArray values() As Object) As DataTable
            Dim m As Match = Regex.Match(sql, "^\s*EXEC\s+""?(\w+)""?(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If m.Success Then Return RunProcedure(m.Groups(1).Value, m.Groups(2).Value)
            m = Regex.Match(sql, "^\s*CREATE\s+PROCEDURE\s+""?(\w+)""?(.*?)\bAS\b\s*(?:BEGIN\b(.*)\bEND|(.*))\s*;?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If m.Success Then
                Dim params As String = String.Join(" ", Regex.Matches(m.Groups(2).Value, "@\w+").Cast(Of Match).Select(Function(p) p.Value))
                Return Run("INSERT INTO PROCEDURES (Name, Params, Body) VALUES (@p0, @p1, @p2)", m.Groups(1).Value, params, (m.Groups(3).Value & m.Groups(4).Value).Trim())
            End If
            Using cmd As New SqliteCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return Read(cmd)
            End Using
        End Function

        Private Function RunProcedure(name As String, args As String) As DataTable
            Dim proc As DataTable = Run("SELECT Params, Body FROM PROCEDURES WHERE Name = @p0", name)
            If proc.Rows.Count = 0 Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            Using cmd As New SqliteCommand(CStr(proc.Rows(0)(1)), cn)
                Dim names() As String = CStr(proc.Rows(0)(0)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim values As MatchCollection = Regex.Matches(args, "'((?:[^']|'')*)'|[^,\s]+")
                For i As Integer = 0 To Math.Min(names.Length, values.Count) - 1
                    cmd.Parameters.AddWithValue(names(i), If(values(i).Groups(1).Success, values(i).Groups(1).Value.Replace("''", "'"), values(i).Value))
                Next
                Return Read(cmd)
            End Using
        End Function

        ''' <summary>The rows of the first result, each column typed by its values (else as declared).</summary>
        Private Shared Function Read(cmd As SqliteCommand) As DataTable
            Dim table As New DataTable
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim index As Integer = i
                    Dim type As Type = rows.Select(Function(r) r(index)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).FirstOrDefault()
                    If type Is Nothing Then
                        Try
                            type = reader.GetFieldType(i)
                        Catch ex As Exception
                            type = GetType(String)
                        End Try
                    End If
                    Dim name As String = reader.GetName(i)
                    If table.Columns.Contains(name) Then name &= "_" & i
                    table.Columns.Add(name, type)
                Next
                For Each values As Object() In rows
                    table.Rows.Add(values)
                Next
                While reader.NextResult()
                End While
            End Using
            Return table
        End Function

        ''' <summary>A null read as the host gives it: "" for text, 0 for numbers, Nothing for dates.</summary>
        Friend Shared Function Plain(value As Object, type As Type) As Object
            If Not IsDBNull(value) Then Return value
            If type Is GetType(String) OrElse type Is GetType(Object) Then Return ""
            If type Is GetType(DateTime) Then Return Nothing
            Return Activator.CreateInstance(type)
        End Function

        ''' <summary>Runs a metadata change as a whole: 0, or the error code with its description kept.</summary>
        Friend Function Attempt(change As Action) As Integer
            Run("SAVEPOINT md")
            Try
                change()
                Run("RELEASE md")
                Return 0
            Catch ex As Exception
                Run("ROLLBACK TO md")
                Run("RELEASE md")
                Return Fail(-1, ex.Message)
            End Try
        End Function

        Friend Function Fail(code As Integer, description As String) As Integer
            lastCode = code
            lastDesc = description
            Return code
        End Function

        Public Function GetLastErrorCode() As Integer
            Return lastCode
        End Function
        Public Function GetLastErrorDescription() As String
            Return lastDesc
        End Function

        Public Sub StartTransaction()
            Run("BEGIN")
            _InTransaction = True
        End Sub
        Public Sub EndTransaction(endType As BoWfTransOpt)
            _InTransaction = False
            Run(If(endType = BoWfTransOpt.wf_Commit, "COMMIT", "ROLLBACK"))
        End Sub

        ''' <summary>A metadata or helper object, else the document object of that object type.</summary>
        Public Function GetBusinessObject(type As BoObjectTypes) As Object
            Select Case type
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oUserPermissionTree : Return New UserPermissionTree(Me)
            End Select
            ' Any other type is read as a document object type; one missing from DocTables throws
            ' KeyNotFoundException here.
            Return New Documents(Me, DocTables(type))
        End Function
    End Class
End Namespace
