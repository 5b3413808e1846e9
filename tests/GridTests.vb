' The edit grid opened for the right-clicked document.
Imports Xunit
Imports IXVINOR_SBOClass

Public Class GridTests
    <Fact>
    Public Sub TheGridShowsTheDocumentLinesAndConfiguredColumns()
        ' The second right-click on the same order opens a second grid form. The regex below
        ' expects the two form ids to differ, and grids(1) is the one inspected.
        Dim output As String = Start(Orders(), "open 139 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "show {grid}", "rightclick F_1 SYMETIX_UPD_LINES-F_1")
        Assert.Contains("lTypeDoc: Commande client n°" & vbLf & "tDocNum: 100", output)
        Dim columns As String = output.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("columns: "))
        ' The standard columns come first in a fixed order, and the key columns DocEntry and
        ' LineNum stay out of the title row even though the save needs them.
        Assert.StartsWith("columns: No Ligne | Article/Cpt Général | Description | Quantité | Total Ligne | Statut Ligne (LineStatus) | ", columns)
        Assert.DoesNotContain("DocEntry", columns)
        Assert.DoesNotContain("LineNum", columns)
        ' A configured column is titled from U_FieldDescr when it is set (T gives Commentaire).
        ' Otherwise it takes the UDF's CUFD description (E gives Etat ligne, Z gives Zone),
        ' followed by its configuration code.
        Assert.Contains("Commentaire (T) +", columns)
        Assert.Contains("Etat ligne (E) +", columns)
        Assert.Contains("Zone (Z) +", columns)
        ' The rows follow VisOrder, not LineNum, and No Ligne is VisOrder + 1. A3 has LineNum 2
        ' and VisOrder 1, so it shows as row 1 with number 2. A2 has LineNum 1 and VisOrder 2, so
        ' it shows as row 2 with number 3.
        Assert.Contains("row 0: 1 | A1 | Article 1 | 10 | 100 | Ouverte | ", output)
        Assert.Contains("row 1: 2 | A3 | Article 3 | 10 | 80 | Cloturée | ", output)
        Assert.Contains("row 2: 3 | A2 | Article 2 | 5 | 50 | Cloturée | ", output)
        Dim row0 As String = output.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("row 0: "))
        Assert.Contains("Bloqué", row0)
        Assert.Contains("Nord", row0)
        Dim grids As String() = Text.RegularExpressions.Regex.Matches(output, "\nSYMETIX_Updzu\d+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value).ToArray()
        Assert.Equal(2, grids.Distinct().Count())
        Dim grid As SAPbouiCOM.Grid = SBOTools.SboApp.Forms.Item(grids(1).Trim()).Items.Item("5").Specific
        Dim zones As SAPbouiCOM.ComboBoxColumn = grid.Columns.Item("Z")
        ' The Zone combo lists the @ZONES rows in code order, then one empty entry, so a zone can
        ' be cleared.
        Assert.Equal({"N=Nord", "S=Sud", "="}, zones.ValidValues.Cast(Of KeyValuePair(Of String, String)).Select(Function(v) v.Key & "=" & v.Value))
    End Sub

    <Fact>
    Public Sub ClosedLinesAreLockedOnlyWithADiConfiguration()
        Dim db As String = Orders()
        Dim output As String = Start(db, "open 139 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "set {grid} 2 Z S", "set {grid} 0 Quantité 3", "set {grid} 2 E A")
        Assert.DoesNotContain("is locked", output)
        Assert.Contains("refused: column Quantité is not editable", output)
        ' FreeTextSql leaves out U_UPDZU_CLOSEDLINE, so F takes the column's default 'Y', as
        ' InstallTests checks.
        Sql(db, FreeTextSql)
        ' With F present, edits on the closed rows 1 and 2 are refused for F and for Z (whose flag
        ' is 'N'), but T (flag 'Y') is still accepted on row 2. Open row 0 accepts F and Z.
        output = Start(db, "open 139 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1", "set {grid} 1 F x", "set {grid} 2 Z S", "set {grid} 2 T fermée",
                       "set {grid} 0 F ouverte", "set {grid} 0 Z S", "set {grid} 1 Description y", "show {grid}")
        Assert.Contains("refused: the cell of row 1, column F is locked", output)
        Assert.Contains("refused: the cell of row 2, column Z is locked", output)
        ' Three refusals are expected: the F cell and the Z cell that are locked, and the
        ' non-editable Description column. Every other edit is accepted.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(output, "refused").Count)
        Assert.Contains("refused: column Description is not editable", output)
        Assert.Contains("mode fm_EDIT_MODE", output)
        Dim rows As String() = output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("row ")).ToArray()
        Assert.Contains("ouverte", rows(0))
        Assert.Contains("Sud", rows(0))
        Assert.DoesNotContain("*", rows(0))
        Assert.Contains("fermée", rows(2))
        ' Row 1 must carry exactly two '*' marks, matching the two cells, F and Z, that are locked
        ' on it.
        Assert.Equal(2, rows(1).Count(Function(c) c = "*"c))
    End Sub
End Class
