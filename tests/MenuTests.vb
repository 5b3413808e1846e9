' The event filters, the menu entry on each document, the right-click that enables it.
Imports Xunit
Imports IXVINOR_SBOClass
Imports SAPbouiCOM

Public Class MenuTests
    <Fact>
    Public Sub LoadFilterAddsTheFormTypesAndKeepsWhatTheFiltersHeld()
        Start(Orders())
        Dim filters As EventFilters = SBOTools.SboApp.GetFilter()
        filters.Cast(Of EventFilter).First(Function(f) f.EventType = BoEventTypes.et_RIGHT_CLICK).AddEx("OTHER")
        SBOTools.SboApp.SetFilter(filters)
        Assert.True(New QualeLia.clsUpdateLinesDocs().LoadFilter())
        Dim formTypes As Dictionary(Of BoEventTypes, List(Of String)) = SBOTools.SboApp.GetFilter().Cast(Of EventFilter).ToDictionary(
            Function(f) f.EventType, Function(f) Enumerable.Range(0, f.Count).Select(Function(i) f.Item(i).StringValue).ToList())
        Assert.Equal(4, formTypes.Count)
        ' There are 22 distinct right-click form types, and the count is also 22, so nothing is
        ' duplicated: the 21 document forms plus OTHER.
        Assert.Equal(22, formTypes(BoEventTypes.et_RIGHT_CLICK).Distinct().Count())
        Assert.Equal(22, formTypes(BoEventTypes.et_RIGHT_CLICK).Count)
        Assert.Contains("OTHER", formTypes(BoEventTypes.et_RIGHT_CLICK))
        ' FORM_DATA_LOAD covers the same 21 document forms, 65301 among them. ITEM_PRESSED and
        ' FORM_CLOSE are filtered to the grid form type only.
        Assert.Equal(21, formTypes(BoEventTypes.et_FORM_DATA_LOAD).Count)
        Assert.Contains("65301", formTypes(BoEventTypes.et_FORM_DATA_LOAD))
        Assert.Equal({"SYMETIX_frmupdl"}, formTypes(BoEventTypes.et_ITEM_PRESSED))
        Assert.Equal({"SYMETIX_frmupdl"}, formTypes(BoEventTypes.et_FORM_CLOSE))
    End Sub

    <Fact>
    Public Sub OpeningADocumentAddsTheEntryDisabled()
        Start(Orders(), "open 139 1")
        Dim entry As MenuItem = SBOTools.SboApp.Forms.Item("F_1").Menu.Item("SYMETIX_UPD_LINES-F_1")
        Assert.Equal("Outil de mise à jour des lignes", entry.String)
        Assert.False(entry.Enabled)
        Assert.True(IO.File.Exists(entry.Image))
    End Sub

    <Fact>
    Public Sub RightClickEnablesTheEntryWhoseChoiceOpensTheGrid()
        Dim output As String = Start(Orders(), "open 139 1", "rightclick F_1 SYMETIX_UPD_LINES-F_1")
        Assert.Contains("menu: SYMETIX_UPD_LINES-F_1 ""Outil de mise à jour des lignes"" enabled", output)
        Assert.Matches("\nSYMETIX_Updzu\d+\r?\n", output)
        Assert.False(SBOTools.SboApp.Forms.Item("F_1").Menu.Item("SYMETIX_UPD_LINES-F_1").Enabled)
    End Sub

    <Fact>
    Public Sub RightClickRule()
        Dim db As String = Orders()
        Assert.Equal("disabled", EntryState(db, "manager", "133"))
        Sql(db, "INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName) VALUES ('I', 'I', '133', 'Absent');")
        Assert.Equal("disabled", EntryState(db, "manager", "133"))
        Sql(db, "INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (Code, Name, U_FormType, U_SQL_FieldName, U_DI_PropName) VALUES ('ID', 'ID', '133', 'FreeTxt', 'FreeText');")
        Assert.Equal("enabled", EntryState(db, "manager", "133"))
        ' The clerk is not a superuser, so form 139 stays disabled despite its configurations
        ' until USR3 grants SYMETIX_EXTUDL139 'F'.
        Assert.Equal("disabled", EntryState(db, "clerk", "139"))
        Sql(db, "INSERT INTO USR3 VALUES ('clerk', 'SYMETIX_EXTUDL139', 'F');")
        Assert.Equal("enabled", EntryState(db, "clerk", "139"))
    End Sub
End Class
