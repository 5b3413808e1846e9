' Saving the grid, and closing it with pending edits.
Imports Xunit
Imports IXVINOR_SBOClass

Public Class SaveTests
    ''' <summary>Opens order 100's grid with both cascade boxes cleared, then these actions.</summary>
    Private Shared Function OnOrder(db As String, ParamArray actions As String()) As String
        Return Start(db, {"open 139 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "tick {grid} chTarget N", "tick {grid} chBases N"}.Concat(actions).ToArray())
    End Function
    ''' <summary>
    ''' The inner ORDER BY fixes the order of the group_concat. A null U_Texte prints as empty, so
    ''' 0=,1=,2= means three untouched lines.
    ''' </summary>
    Private Shared Function Texts(db As String, table As String) As String
        Return Sql(db, "SELECT group_concat(LineNum || '=' || COALESCE(U_Texte, '')) FROM (SELECT * FROM " & table & " ORDER BY LineNum);")
    End Function

    <Fact>
    Public Sub SavingWritesTheChangedLinesAndReloadsTheOrder()
        Dim db As String = Orders()
        Dim output As String = OnOrder(db, "set {grid} 0 T un", "set {grid} 1 T deux", "press {grid} 1", "1", "show {grid}")
        Assert.Equal("0=un,1=,2=deux", Texts(db, "RDR1"))
        ' chTarget is unticked, so the delivery lines that were copied from these order lines keep
        ' their empty text.
        Assert.Equal("0=,1=", Texts(db, "DLN1"))
        Assert.Contains("status: Mise à jour des lignes effectuée.", output)
        Assert.Contains("type SYMETIX_frmupdl mode fm_OK_MODE", output)
        Dim order As SAPbouiCOM.Form = SBOTools.SboApp.Forms.Item("F_1")
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, order.Mode)
        ' The reload after saving must leave the order with a single menu entry, not a second one
        ' added by the reload.
        Assert.Single(order.Menu.Cast(Of SAPbouiCOM.MenuItem))
    End Sub

    <Fact>
    Public Sub ClosingWithPendingEditsAsks()
        Dim db As String = Orders()
        ' Closing with pending edits asks first. Answer 2 closes without saving, as the later show
        ' fails and RDR1 stays empty.
        Dim output As String = OnOrder(db, "set {grid} 0 T non", "close {grid}", "2", "show {grid}")
        Assert.Contains("error: no open form", output)
        Assert.Equal("0=,1=,2=", Texts(db, "RDR1"))
        ' Answer 1 saves and then closes, with no second Confirmez question before the write.
        output = OnOrder(db, "set {grid} 0 T oui", "close {grid}", "1", "show {grid}")
        Assert.DoesNotContain("Confirmez", output)
        Assert.Contains("error: no open form", output)
        Assert.Equal("0=oui,1=,2=", Texts(db, "RDR1"))
        ' $[DocEntry] and $[LineNum] are filled in for each line, and a row returned by the check
        ' refuses that line.
        Sql(db, "UPDATE ""@SYMETIX_DIMAJ_DOCL"" SET U_SQL_CHECK = 'SELECT ''interdit'' FROM RDR1 WHERE DocEntry = $[DocEntry] AND LineNum = $[LineNum] AND U_Texte = ''non''' WHERE Code = 'T';")
        ' Here the check refuses the save, the empty answer dismisses the message, and the grid
        ' stays open in edit mode. RDR1 keeps the text oui from the earlier save.
        output = OnOrder(db, "set {grid} 0 T non", "close {grid}", "1", "", "show {grid}")
        Assert.Contains("mode fm_EDIT_MODE", output)
        Assert.Equal("0=oui,1=,2=", Texts(db, "RDR1"))
    End Sub

    <Fact>
    Public Sub ChecksAndTheProcedureCanRefuseTheSave()
        Dim db As String = Orders()
        Sql(db, "UPDATE ""@SYMETIX_DIMAJ_DOCL"" SET U_SQL_CHECK = 'SELECT ''trop long'' FROM RDR1 WHERE DocEntry = $[DocEntry] AND LineNum = $[LineNum] AND LENGTH(U_Texte) > 3' WHERE Code = 'T';")
        Dim output As String = OnOrder(db, "set {grid} 0 T court", "set {grid} 1 T ok", "press {grid} 1", "1", "")
        ' The message names the line by LineNum and the field by its CUFD description plus its
        ' column, then adds the text the check returned.
        Assert.Contains("message: Erreur lors de la mise à jour (Ligne 0)" & vbLf & "  Zone ""Texte ligne (U_Texte)"" : trop long", output)
        Assert.Equal("0=,1=,2=", Texts(db, "RDR1"))
        ' The procedure body returns 7 when the order with key 1 is saved. The code and message
        ' appear in the status, and nothing is written.
        Sql(db, "UPDATE PROCEDURES SET Body = 'SELECT CASE WHEN @object_type = ''17'' AND @list_of_cols_val_tab_del = ''1'' THEN 7 ELSE 0 END, ''Commande verrouillée''';")
        output = OnOrder(db, "set {grid} 1 T ok", "press {grid} 1", "1")
        Assert.Contains("status: Echec lors de la mise à jour des lignes : (7) Commande verrouillée", output)
        Assert.Equal("0=,1=,2=", Texts(db, "RDR1"))
    End Sub

    <Fact>
    Public Sub TargetsOfTheChangedLinesChangeToo()
        Dim db As String = Orders()
        Sql(db, "ALTER TABLE RDR1 ADD COLUMN U_Livr DATE; ALTER TABLE DLN1 ADD COLUMN U_Livr DATE; ALTER TABLE INV1 ADD COLUMN U_Livr DATE; UPDATE DLN1 SET U_Livr = '2026-02-01';" &
            "INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, SizeID) VALUES ('INV1', 3, 'Livr', 'Livraison', 'D', 8); INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName) VALUES ('L', 'L', '139', 'Livr');")
        OnOrder(db, "tick {grid} chTarget Y", "set {grid} 0 T cible", "press {grid} 1", "1")
        Assert.Equal("0=cible,1=,2=", Texts(db, "RDR1"))
        Assert.Equal("0=cible,1=", Texts(db, "DLN1"))
        Assert.Equal("0=cible", Texts(db, "INV1"))
        ' The delivery's U_Livr is unchanged although the order's is null, so only the edited
        ' field is carried to the targets.
        Assert.Equal("2026-02-01", Sql(db, "SELECT U_Livr FROM DLN1 WHERE LineNum = 0;"))
    End Sub

    <Fact>
    Public Sub BasesOfAnotherQuantityAreListedNotWritten()
        Dim db As String = Orders()
        Dim output As String = Start(db, "open 140 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "tick {grid} chTarget N", "tick {grid} chBases Y",
                                     "set {grid} 0 DT base", "set {grid} 1 DT base", "press {grid} 1", "1", "", "close {grid}",
                                     "rightclick F_1 SYMETIX_UPD_LINES-F_1", "show {grid}")
        Assert.Equal("0=base,1=,2=", Texts(db, "RDR1"))
        Assert.Equal("0=base,1=base", Texts(db, "DLN1"))
        Assert.Contains("manuellement sur ces derniers : " & vbLf & "  Commande client n° 100(Ligne 2)" & vbLf, output)
        ' After the grid is reopened, the boxes keep the state chosen before: bases ticked,
        ' targets unticked.
        Assert.Contains("cBases: [x]", output)
        Assert.Contains("cTarget: [ ]", output)
    End Sub

    <Fact>
    Public Sub DiConfigurationWritesThroughTheDocument()
        Dim db As String = Orders()
        Sql(db, FreeTextSql & "INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName, U_DI_PropName) VALUES ('S', 'S', '139', 'ShipDate', 'ShipDate');")
        OnOrder(db, "set {grid} 0 F libre", "set {grid} 0 S 2026-03-01", "set {grid} 0 T di", "press {grid} 1", "1")
        Assert.Equal("libre|2026-03-01|di", Sql(db, "SELECT FreeTxt, ShipDate, U_Texte FROM RDR1 WHERE LineNum = 0;"))
        Assert.Equal("||2026-01-05", Sql(db, "SELECT FreeTxt, U_Texte, ShipDate FROM RDR1 WHERE LineNum = 2;"))
    End Sub

    <Fact>
    Public Sub DeclinedAndUnchangedSavesWriteNothing()
        Dim db As String = Orders()
        ' Answer 2 declines the save, so the grid stays in edit mode and nothing is written.
        Dim output As String = OnOrder(db, "set {grid} 0 T non", "press {grid} 1", "2", "show {grid}")
        Assert.Contains("mode fm_EDIT_MODE", output)
        Assert.Equal("0=,1=,2=", Texts(db, "RDR1"))
        Sql(db, "UPDATE RDR1 SET ShipDate = NULL; INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName, U_DI_PropName) VALUES ('S', 'S', '139', 'ShipDate', 'ShipDate');")
        ' Setting an empty text over a null counts as no change, even with a null ShipDate
        ' configured through DI. The save stops with a status and writes nothing.
        output = OnOrder(db, "set {grid} 1 T ", "press {grid} 1", "1")
        Assert.Equal("0=,1=,2=", Texts(db, "RDR1"))
        Assert.Contains("status: Mise à jour des lignes abandonnée : Aucune modifications.", output)
    End Sub

    <Fact>
    Public Sub OnlyTheOpenedDocumentOfARepeatedDocNumIsShownAndSaved()
        Dim db As String = Orders()
        ' A second order with DocEntry 2 reuses DocNum 100. The grid must follow the opened
        ' DocEntry, not the number.
        Sql(db, "INSERT INTO ORDR (DocEntry, DocNum) VALUES (2, 100); INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, LineStatus) VALUES (2, 0, 0, 'B1', 3, 3, 'O');")
        Dim output As String = Start(db, "open 139 2", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "show {grid}", "set {grid} 0 T deux", "press {grid} 1", "1")
        Assert.Contains("row 0: 1 | B1 |", output)
        Assert.DoesNotContain("row 1:", output)
        Assert.Equal("deux", Sql(db, "SELECT U_Texte FROM RDR1 WHERE DocEntry = 2;"))
        ' The lines of order 1 stay untouched, so the save wrote only DocEntry 2.
        Assert.Equal("0=,1=,2=", Sql(db, "SELECT group_concat(LineNum || '=' || COALESCE(U_Texte, '')) FROM (SELECT * FROM RDR1 WHERE DocEntry = 1 ORDER BY LineNum);"))
    End Sub
End Class
