' CheckInstall, run at the example's start.
Imports Xunit

Public Class InstallTests
    <Fact>
    Public Sub FirstStartCreatesTableFieldsAuthorisationsAndProcedure()
        Dim db As String = NewDatabase()
        Assert.Contains("CheckInstall: True (Modif: True)", Start(db))
        ' group_concat over an inner ORDER BY gives the user table's field aliases in sorted
        ' order, so the assert holds however the fields were created.
        Assert.Equal("DI_PropName,FieldDescr,FormType,SQL_CHECK,SQL_FieldName,UPDZU_CLOSEDLINE",
                     Sql(db, "SELECT group_concat(AliasID) FROM (SELECT AliasID FROM CUFD WHERE TableID = '@SYMETIX_DIMAJ_DOCL' ORDER BY AliasID);"))
        ' FormType gets 21 valid values, one per supported document form, 139 and 720 among them.
        ' The FILTER keeps only those two in the concatenated list.
        Assert.Equal("21|139,720", Sql(db, "SELECT COUNT(*), group_concat(FldValue) FILTER (WHERE FldValue IN ('139', '720')) FROM UFD1 JOIN CUFD USING (TableID, FieldID) WHERE AliasID = 'FormType';"))
        Assert.Equal("Y", Sql(db, "SELECT ""NotNull"" FROM CUFD WHERE AliasID = 'UPDZU_CLOSEDLINE';"))
        ' An insert that leaves the flag out still reads 'Y', so the field is mandatory with a
        ' default of 'Y'.
        Assert.Equal("Y", Sql(db, "INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name) VALUES ('x', 'x'); SELECT U_UPDZU_CLOSEDLINE FROM ""@SYMETIX_DIMAJ_DOCL"";"))
        ' Permissions mirror the form types: there are 21 children of SYMETIX_EXTDOCLINE, each
        ' named SYMETIX_EXTUDL followed by a form type.
        Assert.Equal("21|SYMETIX_EXTUDL139", Sql(db, "SELECT COUNT(*), MIN(PermId) FILTER (WHERE PermId LIKE '%139') FROM OUPT WHERE ParentID = 'SYMETIX_EXTDOCLINE';"))
        Assert.Equal("1", Sql(db, "SELECT COUNT(*) FROM PROCEDURES WHERE Name = 'SYMETIX_DIMAJ_spTransactionNotification';"))
    End Sub

    <Fact>
    Public Sub SecondStartChangesNothingButADescriptionChangedByHand()
        Dim db As String = NewDatabase()
        Start(db)
        Dim before As String = Sql(db, ".dump")
        Assert.Contains("CheckInstall: True (Modif: False)", Start(db))
        Assert.Equal(before, Sql(db, ".dump"))
        Sql(db, "UPDATE CUFD SET Descr = 'autre' WHERE AliasID = 'UPDZU_CLOSEDLINE';")
        Assert.Contains("CheckInstall: True (Modif: True)", Start(db))
        Assert.Equal("Auth. MAJ ZU ligne fermée", Sql(db, "SELECT Descr FROM CUFD WHERE AliasID = 'UPDZU_CLOSEDLINE';"))
    End Sub

    <Fact>
    Public Sub OldConfigurationAndAuthorisationsAreMovedOnce()
        Dim db As String = EmptyCompany()
        Sql(db, "CREATE TABLE ""@IXVINOR_MAJ_ZUFORM"" (Code, Name, U_FormType, U_ZUNAME, U_SQL_CHECK); INSERT INTO OUTB VALUES ('IXVINOR_MAJ_ZUFORM', 'Ancien', 0);
            INSERT INTO ""@IXVINOR_MAJ_ZUFORM"" VALUES ('1', '1', '139', 'Texte', NULL), ('2', '2', '133', 'Etat', 'SELECT 1');
            INSERT INTO OUSR VALUES (2, 'clerk', 'Sales clerk', 'N');
            INSERT INTO OUPT VALUES ('SYMETIX_B1-MHDU', 'Ancien', '', 0, 'N'), ('SYMETIX_MHDU139', 'Ancien 139', 'SYMETIX_B1-MHDU', 0, 'Y');
            INSERT INTO USR3 VALUES ('clerk', 'SYMETIX_MHDU139', 'F');")
        Assert.Contains("CheckInstall: True", Start(db))
        Assert.Equal("1:139:Texte,2:133:Etat", Sql(db, "SELECT group_concat(Code || ':' || U_FormType || ':' || U_SQL_FieldName) FROM ""@SYMETIX_DIMAJ_DOCL"";"))
        ' The clerk's 'F' on SYMETIX_MHDU139 is carried over to SYMETIX_EXTUDL139. Form 133 had no
        ' grant, so it gets 'N'.
        Assert.Equal("F|N", Sql(db, "SELECT MAX(Permission) FILTER (WHERE PermId = 'SYMETIX_EXTUDL139'), MAX(Permission) FILTER (WHERE PermId = 'SYMETIX_EXTUDL133') FROM USR3 WHERE UserCode = 'clerk';"))
        Assert.Equal("0", Sql(db, "SELECT COUNT(*) FROM OUPT WHERE PermId LIKE '%MHDU%';"))
        ' Deleting a moved row and starting again must not bring it back: the move happens only
        ' once and the second start reports no change.
        Sql(db, "DELETE FROM ""@SYMETIX_DIMAJ_DOCL"" WHERE Code = '2';")
        Assert.Contains("CheckInstall: True (Modif: False)", Start(db))
        Assert.Equal("1", Sql(db, "SELECT COUNT(*) FROM ""@SYMETIX_DIMAJ_DOCL"";"))
    End Sub

    <Fact>
    Public Sub FailuresReportTheirSource()
        Dim db As String = EmptyCompany()
        Sql(db, "CREATE TABLE ""@SYMETIX_DIMAJ_DOCL"" (Code, Name);")
        Dim output As String = Start(db)
        Assert.Contains("CheckInstall: False", output)
        Assert.Contains("LastErrorCode: -1", output)
        Assert.Contains("LastErrorDesc: SQLite error", output)
        Assert.Contains("LasrErrorSource: Création Table SYMETIX_DIMAJ_DOCL", output)
        db = EmptyCompany()
        ' This time the table is registered in OUTB and already has U_DI_PropName, so the failure
        ' is expected at that field rather than at the table.
        Sql(db, "CREATE TABLE ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_DI_PropName); INSERT INTO OUTB VALUES ('SYMETIX_DIMAJ_DOCL', 'Zones', 0);")
        Assert.Contains("LasrErrorSource: Création champ DI_PropName", Start(db))
    End Sub
End Class
