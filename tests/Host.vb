' Drives the example as a user would: a company database, sqlite3 on it, and starts of the example
' with a user's actions, answers included.
Imports System.Text.RegularExpressions

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host
    ''' <summary>
    ''' A sales order 100 (DocEntry 1) whose lines show in the order A1 (open, Etat B, Zone N), A3
    ''' (10, 6 still open) and A2 (closed); a delivery 200 made from A1 (10) and A3 (4); an invoice
    ''' 300 made from the delivery's A1 line. Line UDFs Texte, Etat (valid values A, B) and Zone
    ''' (linked to @ZONES), configured for 139 as T (titled Commentaire), E and Z (closed lines
    ''' locked), and Texte for 140 as DT.
    ''' </summary>
    Private Const OrdersSql As String = "
INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) VALUES (2, 'clerk', 'Sales clerk', 'N');
INSERT INTO ORDR (DocEntry, DocNum) VALUES (1, 100);
INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ItemCode, Dscription, Quantity, OpenQty, LineTotal, LineStatus, ShipDate) VALUES
 (1, 0, 0, 'A1', 'Article 1', 10, 10, 100, 'O', '2026-01-05'), (1, 1, 2, 'A2', 'Article 2', 5, 0, 50, 'C', '2026-01-05'), (1, 2, 1, 'A3', 'Article 3', 10, 6, 80, 'O', '2026-01-05');
INSERT INTO ODLN (DocEntry, DocNum) VALUES (1, 200);
INSERT INTO DLN1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, LineTotal, BaseType, BaseEntry, BaseLine) VALUES
 (1, 0, 0, 'A1', 10, 10, 100, 17, 1, 0), (1, 1, 1, 'A3', 4, 4, 32, 17, 1, 2);
INSERT INTO OINV (DocEntry, DocNum) VALUES (1, 300);
INSERT INTO INV1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, LineTotal, BaseType, BaseEntry, BaseLine) VALUES (1, 0, 0, 'A1', 10, 10, 100, 15, 1, 0);
ALTER TABLE RDR1 ADD COLUMN U_Texte NVARCHAR(50); ALTER TABLE DLN1 ADD COLUMN U_Texte NVARCHAR(50); ALTER TABLE INV1 ADD COLUMN U_Texte NVARCHAR(50);
ALTER TABLE RDR1 ADD COLUMN U_Etat NVARCHAR(1); ALTER TABLE DLN1 ADD COLUMN U_Etat NVARCHAR(1); ALTER TABLE INV1 ADD COLUMN U_Etat NVARCHAR(1);
ALTER TABLE RDR1 ADD COLUMN U_Zone NVARCHAR(50); ALTER TABLE DLN1 ADD COLUMN U_Zone NVARCHAR(50); ALTER TABLE INV1 ADD COLUMN U_Zone NVARCHAR(50);
UPDATE RDR1 SET U_Etat = 'B', U_Zone = 'N' WHERE LineNum = 0;
INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, SizeID, RTable) VALUES
 ('INV1', 0, 'Texte', 'Texte ligne', 'A', 50, NULL), ('INV1', 1, 'Etat', 'Etat ligne', 'A', 1, NULL), ('INV1', 2, 'Zone', 'Zone', 'A', 50, 'ZONES');
INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES ('INV1', 1, 0, 'A', 'Actif'), ('INV1', 1, 1, 'B', 'Bloqué');
CREATE TABLE ""@ZONES"" (Code NVARCHAR(50) PRIMARY KEY, Name NVARCHAR(100));
INSERT INTO ""@ZONES"" VALUES ('N', 'Nord'), ('S', 'Sud');
INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName, U_FieldDescr, U_UPDZU_CLOSEDLINE) VALUES
 ('T', 'T', '139', 'Texte', 'Commentaire', 'Y'), ('E', 'E', '139', 'Etat', NULL, 'Y'), ('Z', 'Z', '139', 'Zone', NULL, 'N'), ('DT', 'DT', '140', 'Texte', NULL, 'Y');"
    ''' <summary>The DI configuration for 139: FreeText on FreeTxt.</summary>
    Public Const FreeTextSql As String = "INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName, U_DI_PropName, U_FieldDescr) VALUES ('F', 'F', '139', 'FreeTxt', 'FreeText', 'Texte libre');"

    ''' <summary>A database file that does not exist yet.</summary>
    Public Function NewDatabase() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "qualelia-" & Guid.NewGuid().ToString("N") & ".db")
    End Function
    ''' <summary>A new database with the stand-in schema, nothing installed.</summary>
    Public Function EmptyCompany() As String
        Dim db As String = NewDatabase()
        Call New SAPbobsCOM.Company With {.CompanyDB = db}.Connect()
        Return db
    End Function
    ''' <summary>A database installed by a first start, holding the orders described above.</summary>
    Public Function Orders() As String
        Dim db As String = NewDatabase()
        Start(db)
        Sql(db, OrdersSql)
        Return db
    End Function

    ''' <summary>Runs sqlite3 on the database; its output, trimmed.</summary>
    Public Function Sql(db As String, statements As String) As String
        Dim info As New ProcessStartInfo("sqlite3", """" & db & """") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        Using sqlite As Process = Process.Start(info)
            sqlite.StandardInput.Write(statements)
            sqlite.StandardInput.Close()
            Dim result As String = sqlite.StandardOutput.ReadToEnd()
            sqlite.WaitForExit()
            Return result.Trim()
        End Using
    End Function

    Public Function Start(db As String, ParamArray lines As String()) As String
        Return StartAs("manager", db, lines)
    End Function
    ''' <summary>Starts the example on db as user with these input lines; {grid} is the grid form last named.</summary>
    Public Function StartAs(user As String, db As String, ParamArray lines As String()) As String
        Dim output As New IO.StringWriter
        Example.Program.Run({db, user}, New Script(lines, output), output)
        Return output.ToString()
    End Function

    Private Class Script
        Inherits IO.TextReader
        Private ReadOnly lines As Queue(Of String), output As IO.StringWriter
        Public Sub New(input As String(), writer As IO.StringWriter)
            lines = New Queue(Of String)(input)
            output = writer
        End Sub
        Public Overrides Function ReadLine() As String
            If lines.Count = 0 Then Return Nothing
            Dim grid As Match = Regex.Matches(output.ToString(), "SYMETIX_Updzu\d+").Cast(Of Match).LastOrDefault()
            Return lines.Dequeue().Replace("{grid}", grid?.Value)
        End Function
    End Class

    ''' <summary>The menu entry's state when a user right-clicks the document.</summary>
    Public Function EntryState(db As String, user As String, formType As String) As String
        Return Regex.Match(StartAs(user, db, "open " & formType & " 1", "rightclick F_1"), "SYMETIX_UPD_LINES-F_1 "".*"" (\w+)").Groups(1).Value
    End Function
End Module
