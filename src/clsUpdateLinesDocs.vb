' Adds a context-menu tool to sales, purchase and stock document forms. The tool opens a grid of
' the current document's lines in which configured line fields can be edited. CheckInstall creates
' the settings table @SYMETIX_DIMAJ_DOCL, the authorisations and a notification procedure, and
' LoadFilter registers the events the handlers need. A data load adds the menu entry disabled, a
' right-click may enable it, and choosing it runs LoadDatas. SaveDatas writes only the cells that
' changed, by SQL or through the DI Documents object, may copy them along linked documents, and
' commits once all checks accept.
Imports IXVINOR_SBOClass

''' <summary>
''' Failures follow one pattern throughout: the step sets LastErrorCode, LastErrorDesc and
''' LasrErrorSource, or shows a status-bar message, and returns False instead of raising.
''' </summary>
Public Class clsUpdateLinesDocs
    Inherits IXVINOR_SBOClass.clsExtensionBase
    ''' <summary>
    ''' Private folder under the user's temp directory that holds the image file used as the menu
    ''' entry icon.
    ''' </summary>
    Private tempPath As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "SYMETIX_UPDDOCLINES")
    ''' <summary>
    ''' Rewritten by each constructor call and passed to Menus.Add in SBOapp_FormDataEvent, so the
    ''' file must exist before any document form loads data.
    ''' </summary>
    Private logoPath As String = IO.Path.Combine(tempPath, "LogoRightClick.jpg")
    ''' <summary>
    ''' Never reset or decremented, so grid form UIDs keep growing for the life of the process, even
    ''' after earlier grids are closed.
    ''' </summary>
    Private Shared IXVINOR_UpdateZU As Integer = 0
    ''' <summary>
    ''' Pairs a UI form type string, matched against Form.TypeEx, with the French label used for
    ''' valid values and authorisation names.
    ''' </summary>
    Private Structure StructDocWithDescripion
        Public Value As String
        Public Description As String
    End Structure
    ''' <summary>
    ''' Scratch value reused by ajouteElement; because it is a Structure, adding it to the
    ''' Collection boxes a copy, so resetting it later does not alter stored entries.
    ''' </summary>
    Private strucDoc As StructDocWithDescripion
    ''' <summary>
    ''' Stays Nothing until UpdateCollTypeDocument runs, which only CheckInstall calls;
    ''' ajouteElement would fail on a Nothing collection.
    ''' </summary>
    Private collTypeDocument As Collection = Nothing
    ''' <summary>
    ''' Shared lookup keyed by the three-letter table code (RDR for ORDR and RDR1) whose value is
    ''' the label used in abort messages. Filled lazily by SaveDatas or UpdateBases when empty, and
    ''' chosen by UpdateTargets and UpdateBases so that propagation never crosses from sales to
    ''' purchase tables.
    ''' </summary>
    Private Shared ColTableVente As New Hashtable
    Private Shared ColTableAchat As New Hashtable
    ''' <summary>
    ''' Holds "ObjType-DocEntry" keys for every document touched by one save; cleared by
    ''' InitDocUpdated and read by CommitUpdatedDoc.
    ''' </summary>
    Private DocUpdated As New List(Of String)
    ''' <summary>
    ''' Only exposes the base application object; kept as an override so this class reads it the
    ''' same way as its base.
    ''' </summary>
    Protected Overrides ReadOnly Property sboapp As SAPbouiCOM.Application
        Get
            Return MyBase.sboapp
        End Get
    End Property
    ''' <summary>
    ''' Runs on every instance: the folder is created only when absent, while the image is saved
    ''' again each time, overwriting any earlier file.
    ''' </summary>
    Public Sub New()
        If Not IO.Directory.Exists(tempPath) Then IO.Directory.CreateDirectory(tempPath)
        My.Resources.LogoRightClick.Save(logoPath, System.Drawing.Imaging.ImageFormat.Jpeg)
    End Sub
    ''' <summary>
    ''' Appends one form type and label pair to collTypeDocument; the entry order is the order later
    ''' used for valid values and authorisations.
    ''' </summary>
    Private Sub ajouteElement(ValueType As String, description As String)
        strucDoc = New StructDocWithDescripion
        With strucDoc
            .Value = ValueType
            .Description = description
        End With
        collTypeDocument.Add(strucDoc)
    End Sub
    ''' <summary>
    ''' Rebuilds the list from scratch on each call, so repeated CheckInstall runs never duplicate
    ''' entries. Each Value must equal the TypeEx of the document form it stands for, because
    ''' LoadDatas and the right-click handler compare against TypeEx.
    ''' </summary>
    Private Sub UpdateCollTypeDocument()
        collTypeDocument = New Collection
        'Documents commerciaux
        ajouteElement("149", "Devis client")
        ajouteElement("139", "Commande client")
        ajouteElement("140", "BL client")
        ajouteElement("180", "Retour client")
        ajouteElement("133", "Facture client")
        ajouteElement("179", "Avoir client")
        ajouteElement("60091", "Facture de prép. client")
        'Acomptes
        ajouteElement("65308", "Demande d'acompte client")
        ajouteElement("65300", "Facture d'acompte client")
        'Achats
        ajouteElement("540000988", "Appel d'offre")
        'Commande fournisseur
        ajouteElement("142", "Commande fournisseur")
        ajouteElement("143", "BL fournisseur")
        ajouteElement("182", "Retour fournisseur")
        ajouteElement("141", "Facture fournisseur")
        ajouteElement("181", "Avoir fournisseur")
        ajouteElement("60092", "Facture de prép. four.")
        'Acomptes
        ajouteElement("65309", "Demande d'acompte four.")
        ajouteElement("65301", "Facture d'acompte four.")
        'Stock
        ajouteElement("940", "Transfert de stock")
        ajouteElement("721", "Entrée de Stock")
        ajouteElement("720", "Sortie de stock")
    End Sub
    ''' <summary>
    ''' Every step first checks whether its object already exists, so the method can run on each
    ''' start-up; Modif becomes True only when something was created or changed. The first failure
    ''' returns False and skips all later steps.
    ''' </summary>
    Public Overrides Function CheckInstall(ByRef Modif As Boolean) As Boolean
        Try
            Dim UserField As SAPbobsCOM.UserFieldsMD
            Dim lRetCode As Integer
            Dim infoElement As StructDocWithDescripion
            ' A no-object table only provides Code and Name plus the user fields added below; each
            ' row configures one editable field for one form type.
            If Not IXVINOR_SBOClass.SBOTools.UDTExists("SYMETIX_DIMAJ_DOCL") Then
                Dim UserTable As SAPbobsCOM.UserTablesMD = DirectCast(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
                UserTable.TableName = "SYMETIX_DIMAJ_DOCL"
                UserTable.TableDescription = "Zones modifiables (Ligne Doc)"
                UserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                lRetCode = UserTable.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création Table SYMETIX_DIMAJ_DOCL"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserTable)
                    Modif = True
                End If
            End If
            ' Must run before the FormType field and the authorisation loops, since both iterate
            ' collTypeDocument.
            UpdateCollTypeDocument()
            ' The valid values are written only when the field is created; a later change to the
            ' list in UpdateCollTypeDocument is not pushed to an existing field.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "FormType") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "FormType"
                UserField.Description = "Type formulaire"
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserField.Size = 20
                ' One valid value per entry, for example value "139" with description "Commande
                ' client"; DefineRightClick_AndDataLoadFilter later reads these valid values back
                ' to build the event filters.
                For Each infoElement In collTypeDocument
                    UserField.ValidValues.Value = infoElement.Value
                    UserField.ValidValues.Description = infoElement.Description
                    UserField.ValidValues.Add()
                Next
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ FormType"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            End If
            ' Holds an INV1 user field alias without the U_ prefix for SQL rows, or a line column
            ' name for rows that also set DI_PropName.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "SQL_FieldName") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "SQL_FieldName"
                UserField.Description = "Nom du champ SQL"
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserField.Size = 50
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ SQL_FieldName"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            End If
            ' When filled, the row is applied through the Document_Lines property of that name,
            ' found by reflection in SaveDatas, instead of by a direct SQL update.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "DI_PropName") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "DI_PropName"
                UserField.Description = "Nom propriété DI API"
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserField.Size = 50
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ DI_PropName"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            End If

            ' Grid column caption; for user-field rows a NULL value falls back to the CUFD
            ' description through COALESCE in LoadDatas.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "FieldDescr") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "FieldDescr"
                UserField.Description = "Nom d'affichage"
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserField.Size = 100
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ FieldDescr"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            End If

            ' Query run inside the save transaction after $[DocEntry], $[LineNum] and $[User] are
            ' replaced; any returned row is a refusal whose first column becomes the error text.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "SQL_CHECK") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "SQL_CHECK"
                UserField.Description = "Requête SQL de controle"
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ SQL_CHECK"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            End If

            ' Read by LoadDatas only when the form type also has DI rows; a value of N locks that
            ' field on closed lines.
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("SYMETIX_DIMAJ_DOCL", "UPDZU_CLOSEDLINE") Then
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                UserField.TableName = "SYMETIX_DIMAJ_DOCL"
                UserField.Name = "UPDZU_CLOSEDLINE"
                UserField.Description = "Auth. MAJ ZU ligne fermée"
                UserField.Size = 1
                UserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                UserField.ValidValues.Value = "Y"
                UserField.ValidValues.Description = "Oui"
                UserField.ValidValues.Add()
                UserField.ValidValues.Value = "N"
                UserField.ValidValues.Description = "Non"
                ' Mandatory with default Y, so rows created without a value allow updates on
                ' closed lines.
                UserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                UserField.DefaultValue = "Y"
                lRetCode = UserField.Add()
                If lRetCode <> 0 Then
                    LastErrorCode = lRetCode
                    LastErrorDesc = sbocomp.GetLastErrorDescription()
                    LasrErrorSource = "Création champ UPDZU_CLOSEDLINE"
                    Return False
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
                    Modif = True
                End If
            Else
                ' The field already exists, so only its description is compared and brought up to
                ' date.
                UserField = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ' UserFieldsMD.GetByKey needs the table name and the numeric field id, which is
                ' read from CUFD by table and alias.
                If UserField.GetByKey("@SYMETIX_DIMAJ_DOCL", SBOTools.GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '@SYMETIX_DIMAJ_DOCL' AND ""AliasID"" = 'UPDZU_CLOSEDLINE'")) Then
                    If UserField.Description <> "Auth. MAJ ZU ligne fermée" Then
                        UserField.Description = "Auth. MAJ ZU ligne fermée"
                        lRetCode = UserField.Update()
                        If lRetCode <> 0 Then
                            LastErrorCode = lRetCode
                            LastErrorDesc = sbocomp.GetLastErrorDescription()
                            LasrErrorSource = "Modification champ UPDZU_CLOSEDLINE"
                            Return False
                        Else
                            Modif = True
                        End If
                    End If
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(UserField)
            End If
            Dim oRecSet As SAPbobsCOM.Recordset
            Using BOM As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager
                oRecSet = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Rows are copied from @IXVINOR_MAJ_ZUFORM only while @SYMETIX_DIMAJ_DOCL is
                ' empty, so this runs at most once. U_ZUNAME goes to U_SQL_FieldName. DI_PropName
                ' and FieldDescr stay empty, so copied rows are UDF-based.
                oRecSet.DoQuery("SELECT 1 from ""@SYMETIX_DIMAJ_DOCL"" ")
                If oRecSet.EoF AndAlso IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_MAJ_ZUFORM") Then
                    oRecSet.DoQuery("SELECT 1 from ""@IXVINOR_MAJ_ZUFORM"" ")
                    If Not oRecSet.EoF Then
                        oRecSet.DoQuery("INSERT INTO ""@SYMETIX_DIMAJ_DOCL"" (""Code"", ""Name"", ""U_FormType"", ""U_SQL_FieldName"", ""U_SQL_CHECK"") " & vbCrLf &
                                        "SELECT ""Code"", ""Name"", ""U_FormType"", ""U_ZUNAME"", ""U_SQL_CHECK"" from ""@IXVINOR_MAJ_ZUFORM""")
                    End If
                End If
            End Using
            ' A parent authorisation plus one child per form type, such as SYMETIX_EXTUDL139 for
            ' form type 139. The right-click handler checks the child.
            IXVINOR_SBOClass.SBOTools.CheckAuth("SYMETIX_EXTDOCLINE", "MAJ lignes clôturées", SAPbobsCOM.BoUPTOptions.bou_FullNone)
            ' Runs on each start-up; one child authorisation per entry in collTypeDocument, all
            ' under SYMETIX_EXTDOCLINE.
            For Each infoElement In collTypeDocument
                IXVINOR_SBOClass.SBOTools.CheckAuth("SYMETIX_EXTUDL" & infoElement.Value, "Click-Droit " & infoElement.Description, SAPbobsCOM.BoUPTOptions.bou_FullNone, "SYMETIX_EXTDOCLINE", Nothing, True)
            Next
            Dim UserPermissionTree As SAPbobsCOM.UserPermissionTree
            Dim sboBob As SAPbobsCOM.SBObob
            Dim oSrc As SAPbobsCOM.Recordset
            Using BOM As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager
                UserPermissionTree = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
                sboBob = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

                ' While the tree SYMETIX_B1-MHDU exists, each non-superuser's value is copied from
                ' SYMETIX_MHDU<type> to SYMETIX_EXTUDL<type>. The tree is then removed, so the
                ' copy runs once. A removal failure throws, and CheckInstall returns False.
                If (UserPermissionTree.GetByKey("SYMETIX_B1-MHDU")) Then
                    ' Superusers are skipped, since they are not filtered by these permissions.
                    Dim dtUser As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(adocnSBO, "SELECT * FROM OUSR WHERE ""SUPERUSER"" <> 'Y' ORDER BY ""USER_CODE""", "")
                    For Each dRow As DataRow In dtUser.Rows
                        ' Status text is refreshed per user because the copy makes one permission
                        ' call pair for each user and form type.
                        Dim CodeUser As String = dRow("USER_CODE")
                        sboapp.SetStatusBarMessage("Transfert de l'autorisation ""SYMETIX_MHDU"" vers ""SYMETIX_EXUDL"" pour le user """ & CodeUser & """", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        For Each infoElement In collTypeDocument
                            Dim renameAuth As String = "SYMETIX_EXTUDL" & infoElement.Value
                            ' For example SYMETIX_EXTUDL139 becomes SYMETIX_MHDU139, the old name
                            ' for the same form type.
                            Dim OldAuth As String = renameAuth.Replace("EXTUDL", "MHDU")
                            oSrc = sboBob.GetSystemPermission(CodeUser, OldAuth)
                            ' The first column of the GetSystemPermission result is the user's
                            ' current level, written unchanged under the new name.
                            sboBob.SetSystemPermission(CodeUser, renameAuth, oSrc.Fields.Item(0).Value)
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oSrc)
                        Next
                    Next

                    If IXVINOR_SBOClass.SBOTools.RemoveAuth("SYMETIX_B1-MHDU") <> 0 Then
                        Throw New Exception("Erreur lors de la supression de l'authorisation ""SYMETIX_B1-MHDU""" & sbocomp.GetLastErrorDescription())
                    End If
                End If
            End Using
            ' The procedure is created only when absent; a changed script in the resources is not
            ' applied to a database that already has it.
            If Not SBOTools.ADO.ProcExists(sbocomp.CompanyDB, "SYMETIX_DIMAJ_spTransactionNotification") Then
                ' The script resource is chosen by database type, HANA or SQL Server, since the
                ' two dialects differ.
                If SBOTools.IsB1HVersion Then
                    SBOTools.ADO.ADOcnSBO.Execute(My.Resources.SYMETIX_DIMAJ_spTransactionNotification_HANA)
                Else
                    SBOTools.ADO.ADOcnSBO.Execute(My.Resources.SYMETIX_DIMAJ_spTransactionNotification_MSSQL)
                End If
            End If
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Merges into the application's existing filters rather than replacing them, so filters set by
    ''' other code survive. Each needed event type is extended when present and added when missing,
    ''' then the whole set is applied at once.
    ''' </summary>
    Public Overrides Function LoadFilter() As Boolean
        Try
            Dim bRightClick As Boolean = False
            Dim bItemPressed As Boolean = False
            Dim bDataLoad As Boolean = False
            Dim bFormClose As Boolean = False
            Dim oFilters As SAPbouiCOM.EventFilters = sboapp.GetFilter
            Dim oFilter As SAPbouiCOM.EventFilter
            ' Marks which event types are already present so that the checks below add only the
            ' missing ones.
            For Each oFilter In oFilters
                Select Case oFilter.EventType
                    Case SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                        DefineRightClick_AndDataLoadFilter(oFilter)
                        bRightClick = True
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        DefineItemPressedFilter(oFilter)
                        bItemPressed = True
                    Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                        DefineRightClick_AndDataLoadFilter(oFilter)
                        bDataLoad = True
                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                        DefineFormCloseFilter(oFilter)
                        bFormClose = True
                End Select
            Next
            ' A newly added filter starts without form types, so the same Define helpers fill it
            ' before SetFilter.
            If Not bDataLoad Then
                DefineRightClick_AndDataLoadFilter(oFilters.Add(SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD))
            End If
            If Not bRightClick Then
                DefineRightClick_AndDataLoadFilter(oFilters.Add(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK))
            End If
            If Not bItemPressed Then
                DefineItemPressedFilter(oFilters.Add(SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED))
            End If
            If Not bFormClose Then
                DefineFormCloseFilter(oFilters.Add(SAPbouiCOM.BoEventTypes.et_FORM_CLOSE))
            End If
            ' Without this call the extended filters stay local to the object and have no effect
            ' on which events arrive.
            sboapp.SetFilter(oFilters)
        Catch ex As Exception
            LastErrorCode = -1
            LastErrorDesc = ex.Message
            LasrErrorSource = ex.Source
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Used for both right-click and data-load filters because both handlers act on the document
    ''' forms themselves. It adds every form type listed as a valid value of U_FormType, whether or
    ''' not the table has rows for it.
    ''' </summary>
    Private Sub DefineRightClick_AndDataLoadFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim sParentType As New Hashtable
        ' Collects the form types already in the filter so that none is added twice.
        For i As Integer = 0 To filter.Count - 1
            sParentType.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        ' GetFieldValidValues returns the valid values of the field; column 0 is the value, such
        ' as "139".
        Dim oFilterCod As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob).GetFieldValidValues("@SYMETIX_DIMAJ_DOCL", "U_FormType")
        While Not oFilterCod.EoF
            If Not sParentType.Contains(CType(oFilterCod.Fields.Item(0).Value, String)) Then
                filter.AddEx(CType(oFilterCod.Fields.Item(0).Value, String))
            End If
            oFilterCod.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Item-pressed events are needed only for the grid form, whose OK button SBOapp_ItemEvent
    ''' handles.
    ''' </summary>
    Private Sub DefineItemPressedFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim sParentType As New Hashtable
        For i As Integer = 0 To filter.Count - 1
            sParentType.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        ' The grid form's type is set by its SRF definition; it is the only type SBOapp_ItemEvent
        ' reacts to.
        If Not sParentType.Contains("SYMETIX_frmupdl") Then filter.AddEx("SYMETIX_frmupdl")
    End Sub
    ''' <summary>
    ''' Close events are filtered to the grid form for the same reason, so unsaved edits can be
    ''' caught before it closes.
    ''' </summary>
    Private Sub DefineFormCloseFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim sParentType As New Hashtable
        For i As Integer = 0 To filter.Count - 1
            sParentType.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        If Not sParentType.Contains("SYMETIX_frmupdl") Then filter.AddEx("SYMETIX_frmupdl")
    End Sub


    ''' <summary>
    ''' Acts only before the action, on the grid form, for closing and for item "1"; all other
    ''' events pass through unchanged.
    ''' </summary>
    Public Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.FormTypeEx <> "SYMETIX_frmupdl" Then Exit Sub
            If pEvent.BeforeAction Then
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    ' Outside edit mode, or when the user answers Non (button 2), layout settings
                    ' are saved and the close goes ahead without saving data. Otherwise SaveDatas
                    ' runs with pForceUpdate so no second confirmation appears, and a failed save
                    ' cancels the close.
                    If sboforms.Item(pEvent.FormUID).Mode <> SAPbouiCOM.BoFormMode.fm_EDIT_MODE OrElse sboapp.MessageBox("Souhaitez-vous sauvegarder les modifications?",, "Oui", "Non") = 2 Then
                        IXVINOR_SBOClass.SBOTools.FormSaveSettings(My.Application.Info.ProductName, pFormUID, True, False, "")
                    ElseIf Not SaveDatas(pFormUID, True) Then
                        pBubbleEvent = False
                        Exit Sub
                    End If
                    sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                End If
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                    ' In edit mode the click saves through SaveDatas and is always swallowed, so a
                    ' failed save leaves the form open in edit mode. Outside edit mode the click
                    ' is left to default handling.
                    If pEvent.ItemUID = "1" Then
                        If sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE Then
                            If SaveDatas(pFormUID, False) Then
                                sboforms.Item(pEvent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                            End If
                            pBubbleEvent = False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SBOapp_ItemEvent : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' The menu entry is enabled only when all three hold: the form type has a configured field
    ''' that exists on INV1, the form is in OK or print mode, and the user has full authorisation on
    ''' SYMETIX_EXTUDL plus the form type. In every other case, and after the click, the entry is
    ''' disabled.
    ''' </summary>
    Public Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Try
            ' Context menus can come from forms without a menu object; those are ignored.
            If sboforms.Item(pevent.FormUID) Is Nothing Then Exit Sub
            If sboforms.Item(pevent.FormUID).Menu Is Nothing Then Exit Sub
            ' Before the menu opens, the entry is enabled or disabled; after it closes, the entry
            ' is always disabled again.
            If pevent.BeforeAction Then
                Dim Data_BaseUpd_Line As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                Dim Data_BaseTest As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

                Dim bFind As Boolean = False
                ' First pass over user-field rows only: a row counts when its alias exists as an
                ' INV1 user field in CUFD. INV1 serves as the reference line table for every form
                ' type.
                Data_BaseUpd_Line.DoQuery("Select ""U_SQL_FieldName"" from ""@SYMETIX_DIMAJ_DOCL"" where ""U_FormType""='" & sboforms.Item(pevent.FormUID).TypeEx & "' and COALESCE(""U_DI_PropName"",'')=''")
                While Not Data_BaseUpd_Line.EoF
                    ' CUFD stores the alias without the U_ prefix, which matches how SQL_FieldName
                    ' is stored for these rows.
                    Data_BaseTest.DoQuery("Select 1 from CUFD where ""TableID""='INV1' and ""AliasID"" like ('" & IXVINOR_ClassLib.Objets.StrClean(CType(Data_BaseUpd_Line.Fields.Item(0).Value, String), False) & "')")
                    If Not Data_BaseTest.EoF Then
                        bFind = True
                        Exit While
                    End If
                    Data_BaseUpd_Line.MoveNext()
                End While
                ' The DI rows are tested only when no user-field row qualified, since one match is
                ' enough.
                If Not bFind Then
                    ' Second pass over DI rows: here SQL_FieldName names a real INV1 column, so
                    ' ColumnExists checks the table schema instead of CUFD.
                    Data_BaseUpd_Line.DoQuery("Select ""U_SQL_FieldName"" from ""@SYMETIX_DIMAJ_DOCL"" where ""U_FormType""='" & sboforms.Item(pevent.FormUID).TypeEx & "' and COALESCE(""U_DI_PropName"",'')<>''")
                    While Not Data_BaseUpd_Line.EoF
                        If IXVINOR_ClassLib.ADOTools.ColumnExists(adocnSBO, sbocomp.CompanyDB, "INV1", CType(Data_BaseUpd_Line.Fields.Item(0).Value, String), sbocomp.DbServerType) Then
                            bFind = True
                            Exit While
                        End If
                        Data_BaseUpd_Line.MoveNext()
                    End While
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Data_BaseUpd_Line)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Data_BaseTest)
                ' Any other mode, such as a new document being added, leaves the entry disabled
                ' through the call after this block.
                If bFind Then
                    If sboforms.Item(pevent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse sboforms.Item(pevent.FormUID).Mode = SAPbouiCOM.BoFormMode.fm_PRINT_MODE Then
                        ' Any level other than full leaves the method without touching the entry,
                        ' which is still disabled from the last data load or right-click.
                        If SBOTools.HasAuth("SYMETIX_EXTUDL" & sboforms.Item(pevent.FormUID).TypeEx) <> "F" Then Exit Sub
                        IXVINOR_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES" & "-" & pevent.FormUID, True, False)
                        Exit Sub
                    End If
                End If
                IXVINOR_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES" & "-" & pevent.FormUID, False, False)
            Else
                ' Resetting after every right-click keeps the entry enabled only while a
                ' qualifying context menu is open.
                If sboforms.Item(pevent.FormUID) IsNot Nothing Then IXVINOR_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES" & "-" & pevent.FormUID, False, False)
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.RightClickEvent : " + ex.Message + ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' After each data load, the entry is added to the form's own menu under a name that includes
    ''' the form UID, so each open document gets its own entry.
    ''' </summary>
    Public Sub SBOapp_FormDataEvent(ByRef pevent As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean)
        Try
            If Not pevent.BeforeAction Then
                If pevent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then

                    ' Position 0 with logoPath as icon; the image file written in the constructor
                    ' must exist for the icon to show.
                    IXVINOR_SBOClass.SBOTools.UI.Menus.Add(sboforms.Item(pevent.FormUID).Menu, ("SYMETIX_UPD_LINES" & "-" & pevent.FormUID),
                                                                "Outil de mise à jour des lignes", SAPbouiCOM.BoMenuType.mt_STRING, 0,
                                                                True, False, logoPath)

                    ' Starts disabled; only the right-click handler enables it once the form type,
                    ' mode and authorisation all qualify.
                    IXVINOR_SBOClass.SBOTools.UI.Menus.Enable(sboforms.Item(pevent.FormUID).Menu, "SYMETIX_UPD_LINES" & "-" & pevent.FormUID, False, False)
                End If
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SBOapp_FormDataEvent : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the default handling so the entry only opens the grid.
    ''' </summary>
    Public Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef bubbleEvent As Boolean)
        Try
            ' Any entry starting with SYMETIX_UPD_LINES opens the grid for the active form, not
            ' for the UID in the menu ID.
            If pEvent.BeforeAction AndAlso pEvent.MenuUID.StartsWith("SYMETIX_UPD_LINES") Then
                ' The document form is the active form when its own context menu entry is chosen,
                ' so its UID is the parent handed to LoadDatas.
                LoadDatas(SBOTools.SboActiveForm.UniqueID)
                bubbleEvent = False
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.RightClickEvent : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and opens one grid form for the parent document. It reads the configured fields for
    ''' the form type and queries the header and line tables. Only configured columns are made
    ''' editable, and the context SaveDatas needs is stored in user data sources on the new form.
    ''' </summary>
    Private Sub LoadDatas(pParentFormUID As String)
        Dim frm1 As SAPbouiCOM.Form = Nothing
        Try
            Dim frm As SAPbouiCOM.Form = sboforms.Item(pParentFormUID)
            Dim binding_Doc As SAPbouiCOM.DBDataSource = Nothing, typeo As String = String.Empty

            ' Maps the form type to its header data source and label; prepayment invoices share
            ' OINV or OPCH, and down-payment requests and invoices share ODPI or ODPO.
            Select Case frm.TypeEx
                Case "149"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OQUT") : typeo = "Devis client"
                Case "139"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ORDR") : typeo = "Commande client"
                Case "140"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ODLN") : typeo = "BL client"
                Case "180"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ORDN") : typeo = "Retour client"
                Case "133"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OINV") : typeo = "Facture client"
                Case "179"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ORIN") : typeo = "Avoir client"
                Case "60091"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OINV") : typeo = "Facture de prépaiement client"
                Case "65308"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ODPI") : typeo = "Demande d'acompte client"
                Case "65300"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ODPI") : typeo = "Facture d'acompte client"
                Case "540000988"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OPQT") : typeo = "Appel d'offre"
                Case "142"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OPOR") : typeo = "Commande fournisseur"
                Case "143"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OPDN") : typeo = "BL fournisseur"
                Case "182"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ORPD") : typeo = "Retour fournisseur"
                Case "141"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OPCH") : typeo = "Facture fournisseur"
                Case "181"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ORPC") : typeo = "Avoir fournisseur"
                Case "60092"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OPCH") : typeo = "Facture de prépaiement four."
                Case "65309"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ODPO") : typeo = "Demande d'acompte fournisseur"
                Case "65301"
                    binding_Doc = frm.DataSources.DBDataSources.Item("ODPO") : typeo = "Facture d'acompte fournisseur"
                Case "940"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OWTR") : typeo = "Transfert de stock"
                Case "721"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OIGN") : typeo = "Entrée de Stock"
                Case "720"
                    binding_Doc = frm.DataSources.DBDataSources.Item("OIGE") : typeo = "Sortie de Stock"
            End Select
            ' A form type missing from the Select leaves binding_Doc as Nothing, and the method
            ' ends without any message.
            If binding_Doc Is Nothing Then Exit Sub
            ' Offset 0 is the record currently shown in the parent form.
            Dim Docentry As String = binding_Doc.GetValue("DocEntry", 0)
            ' The last three letters give the table code, for example ORDR gives RDR. The header
            ' is then "O" plus code, and the lines are code plus "1", giving RDR1.
            Dim TableName As String = Right(binding_Doc.TableName, 3)
            Dim si_Data_Base As SAPbobsCOM.Recordset = DirectCast(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The join drops rows whose alias is not an INV1 user field, compares names
            ' case-insensitively, and takes the CUFD spelling of the alias. GROUP BY removes
            ' duplicate rows.
            si_Data_Base.DoQuery("Select T2.""AliasID"", COALESCE(T1.""U_FieldDescr"",T2.""Descr""), T1.""Code""  " &
                "from ""@SYMETIX_DIMAJ_DOCL"" T1 inner join CUFD T2 on UPPER(T1.""U_SQL_FieldName"") = UPPER(T2.""AliasID"") and ""TableID""='INV1' " &
                "where T1.""U_FormType""='" & frm.TypeEx & "' and COALESCE(T1.""U_DI_PropName"",'')='' " &
                "group by T2.""AliasID"", COALESCE(T1.""U_FieldDescr"",T2.""Descr""), T1.""Code""")
            Dim Tabledescriptions As New Hashtable, FieldDescr As New Hashtable
            While Not si_Data_Base.EoF
                ' Tabledescriptions maps the setting row Code, later the grid column name, to the
                ' line column. For example Code "A1" with alias "Zone" gives "U_Zone". FieldDescr
                ' maps that column to its caption.
                Tabledescriptions.Add(CType(si_Data_Base.Fields.Item(2).Value, String), "U_" & CType(si_Data_Base.Fields.Item(0).Value, String))
                FieldDescr.Add("U_" & CType(si_Data_Base.Fields.Item(0).Value, String), CType(si_Data_Base.Fields.Item(1).Value, String))
                si_Data_Base.MoveNext()
            End While
            ' Stored on the grid form so that SaveDatas knows whether to go through the DI
            ' Documents object.
            Dim UseDIAPI As Boolean = False
            si_Data_Base.DoQuery("Select T1.""U_SQL_FieldName"", T1.""U_FieldDescr"", T1.""Code""  " &
                "from ""@SYMETIX_DIMAJ_DOCL"" T1 " &
                "where T1.""U_FormType""='" & frm.TypeEx & "' and COALESCE(T1.""U_DI_PropName"",'')<>'' " &
                "group by T1.""U_SQL_FieldName"", T1.""U_FieldDescr"", T1.""Code"" ")
            ' DI rows skip the CUFD join, and their SQL_FieldName is used as given, with no U_
            ' prefix added.
            While Not si_Data_Base.EoF
                UseDIAPI = True
                Tabledescriptions.Add(CType(si_Data_Base.Fields.Item(2).Value, String), CType(si_Data_Base.Fields.Item(0).Value, String))
                FieldDescr.Add(CType(si_Data_Base.Fields.Item(0).Value, String), CType(si_Data_Base.Fields.Item(1).Value, String))
                si_Data_Base.MoveNext()
            End While

            ' When the form type has no usable row, no grid is opened and nothing is shown.
            If Tabledescriptions.Count > 0 Then
                Dim xmlDoc As Xml.XmlDocument
                ' The Shared counter gives every grid form its own UID across instances:
                ' SYMETIX_Updzu0, then SYMETIX_Updzu1, and so on.
                Dim NewUID As String = "SYMETIX_Updzu" & IXVINOR_UpdateZU.ToString
                IXVINOR_UpdateZU += 1
                ' The SRF is cleaned of settings before the unique UID is assigned, so several
                ' grids can be open at once.
                xmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(FilePath("QualeLia_frmUpdateZU.srf"))
                Dim fcp As SAPbouiCOM.FormCreationParams = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
                fcp.XmlData = IXVINOR_ClassLib.Objets.StrCleanInnerXML(xmlDoc.InnerXml, False)
                fcp.UniqueID = NewUID
                sboapp.Forms.AddEx(fcp)
                ' Restores the saved layout; the close branch of SBOapp_ItemEvent saves it again
                ' under the same product name.
                IXVINOR_SBOClass.SBOTools.FormLoadSettings(My.Application.Info.ProductName, NewUID, True, False, "")
                ' The grid form stays frozen until the end, and the Catch block unfreezes it if
                ' any step fails.
                frm1 = sboforms.Item(NewUID)
                frm1.AutoManaged = True
                frm1.Freeze(True)
                ' These four user data sources carry the context that SaveDatas reads: table code,
                ' parent form type, parent UID and DI flag.
                frm1.DataSources.UserDataSources.Item("TableName").ValueEx = TableName
                frm1.DataSources.UserDataSources.Item("ParentTyp").ValueEx = frm.TypeEx
                frm1.DataSources.UserDataSources.Item("ParentUID").ValueEx = frm.UniqueID
                frm1.DataSources.UserDataSources.Item("UseDIAPI").ValueEx = IIf(UseDIAPI, "Y", "N")

                ' Checkbox states are read per product and table code with N as default; SaveDatas
                ' writes them back on each save.
                frm1.DataSources.UserDataSources.Item("chTarget").ValueEx = IXVINOR_ClassLib.Objets.LocalGetSetting(My.Application.Info.ProductName & "-UpdDocLines", TableName, "UpdateTarget", "N")
                frm1.DataSources.UserDataSources.Item("chBases").ValueEx = IXVINOR_ClassLib.Objets.LocalGetSetting(My.Application.Info.ProductName & "-UpdDocLines", TableName, "UpdateBase", "N")

                ' The label gets the document type name followed by "n°", for example "Commande
                ' client n°".
                frm1.Items.Item("lTypeDoc").Specific.Caption = typeo & " n°"

                ' Shown to the user and reused by SaveDatas to search the parent form again after
                ' a successful save.
                frm1.Items.Item("tDocNum").Specific.String = binding_Doc.GetValue("DocNum", 0).ToString
                Dim oGrid As SAPbouiCOM.Grid = frm1.Items.Item("5").Specific
                ' Fixed columns: keys, VisOrder+1 as displayed line number, item code or G/L
                ' account by DocType, description, quantity, total and a status. The status is C
                ' when the line is closed or part of its quantity is no longer open, for example
                ' Quantity 10 with OpenQty 4, and O otherwise.
                Dim sSQL As String = "Select T1.""DocEntry"", T1.""LineNum"",  T1.""VisOrder""+1 as ""No Ligne"", case when T0.""DocType""='I' then  ""ItemCode"" else T1.""AcctCode"" end ""Article/Cpt Général"", T1.""Dscription"" ""Description"", T1.""Quantity"" ""Quantité"", T1.""LineTotal"" ""Total Ligne"", case when (""LineStatus""='C' or ""OpenQty""<>""Quantity"") then 'C' else 'O' end as ""LineStatus"" "
                Dim sCol As String
                For Each sCol In Tabledescriptions.Keys
                    ' Each configured column is aliased by its cleaned setting Code, so the grid
                    ' column UniqueID is the key used in Tabledescriptions and in SaveDatas.
                    sSQL += ", T1.""" & Tabledescriptions(sCol) & """ as """ & IXVINOR_ClassLib.Objets.StrClean(sCol, False) & """"
                Next
                ' Filters to the single parent document; ORDER BY 3 sorts on VisOrder+1, so rows
                ' follow the order shown in the document.
                sSQL += " from """ & "O" & TableName & """ T0 inner join """ & TableName & "1"" T1 on T0.""DocEntry""=T1.""DocEntry"" where T0.""DocEntry""=" & Docentry & " ORDER BY 3 ASC"
                oGrid.DataTable.ExecuteQuery(sSQL)
                ' Lets the user rearrange grid "5" through form settings, which FormLoadSettings
                ' and FormSaveSettings keep.
                frm1.Settings.MatrixUID = "5"
                frm1.Settings.Enabled = True
                ' DocEntry and LineNum must stay in the DataTable because SaveDatas reads them.
                ' Non-configured columns are read-only.
                For Each oCol As SAPbouiCOM.GridColumn In oGrid.Columns
                    If oCol.UniqueID = "LineNum" OrElse
                        oCol.UniqueID = "DocEntry" Then
                        oCol.Visible = False
                    ElseIf Not Tabledescriptions.ContainsKey(oCol.UniqueID) Then
                        If oCol.UniqueID = "LineStatus" Then
                            oCol.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                            CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                            CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("C", "Cloturée")
                            CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("O", "Ouverte")
                            oCol.TitleObject.Caption = "Statut Ligne"
                        End If
                        oCol.Editable = False
                    Else
                        ' Configured columns take their caption from FieldDescr and become
                        ' editable.
                        oCol.TitleObject.Caption = FieldDescr(Tabledescriptions(oCol.UniqueID))
                        oCol.Editable = True
                        ' Only user-field columns get lists: a linked user table fills the combo
                        ' from its Code and Name plus a blank entry, and otherwise UFD1 valid
                        ' values fill it. Substring(2) strips the U_ prefix to match the CUFD
                        ' alias.
                        If Tabledescriptions(oCol.UniqueID).ToString.StartsWith("U_") Then
                            si_Data_Base.DoQuery("select ""FieldID"", ""RTable""  from CUFD where ""TableID"" = 'INV1' and ""AliasID"" ='" & Tabledescriptions(oCol.UniqueID).ToString.Substring(2) & "'")
                            If Not si_Data_Base.EoF Then
                                If si_Data_Base.Fields.Item(1).Value <> "" Then
                                    oCol.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    SBOTools.UI.Grid.LoadValidValuesByInLine(oGrid.Columns.Item(oCol.UniqueID), "SELECT ""Code"",""Name"" from ""@" & CType(si_Data_Base.Fields.Item(1).Value, String) & """", False)
                                    CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("", "")
                                ElseIf SBOTools.GetSelect("SELECT 1 FROM UFD1 WHERE ""TableID"" = 'INV1' and ""FieldID""= " & CType(si_Data_Base.Fields.Item(0).Value, String)) = "1" Then
                                    oCol.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(oGrid.Columns.Item(oCol.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    SBOTools.UI.Grid.LoadUDFValidValuesByInLine(oGrid.Columns.Item(oCol.UniqueID), "INV1", Tabledescriptions(oCol.UniqueID).ToString.Substring(2), False)
                                End If
                            End If
                        End If
                    End If
                Next

                ' The closed-line lock is applied only when the form type has DI rows, so
                ' UPDZU_CLOSEDLINE has no effect for form types with user-field rows only.
                If UseDIAPI Then
                    Dim AbordCellEditable As Collection = Nothing
                    Dim iRow As Integer
                    For iRow = 0 To oGrid.Rows.Count - 1
                        ' GetDataTableRowIndex converts the displayed row to its DataTable row, so
                        ' a user sort does not read the wrong status.
                        Dim index As Integer = oGrid.GetDataTableRowIndex(iRow)
                        If CType(oGrid.DataTable.GetValue("LineStatus", index), String) = "C" Then
                            Dim iCol As Integer
                            ' The list of locked column indexes is built once, on the first closed
                            ' row, and reused for later closed rows.
                            If AbordCellEditable Is Nothing Then
                                AbordCellEditable = New Collection
                                For iCol = 0 To oGrid.Columns.Count - 1
                                    Dim sIDCol As String = oGrid.Columns.Item(iCol).UniqueID
                                    ' A column is locked on closed lines when its row is DI-based
                                    ' or has UPDZU_CLOSEDLINE set to N.
                                    If Tabledescriptions.ContainsKey(sIDCol) AndAlso SBOTools.GetSelect("SELECT 1 FROM  ""@SYMETIX_DIMAJ_DOCL"" where ""Code""='" & IXVINOR_ClassLib.Objets.StrClean(sIDCol, False) & "' and (COALESCE(""U_DI_PropName"",'')<>'' " &
                                                                                                        " OR ""U_UPDZU_CLOSEDLINE""='N') ") = "1" Then
                                        AbordCellEditable.Add(iCol)
                                    End If
                                Next
                            End If
                            For Each iCol In AbordCellEditable
                                ' The +1 shifts the zero-based loop indexes to the positions
                                ' SetCellEditable takes; for example row 0 and column 8 become 1
                                ' and 9.
                                oGrid.CommonSetting.SetCellEditable(iRow + 1, iCol + 1, False)
                            Next
                        End If
                    Next
                End If
                ' Format searches are enabled only after the grid is complete and unfrozen.
                frm1.Freeze(False)
                frm1.EnableFormatSearch()
            End If
        Catch ex As Exception
            ' Unfreezing here keeps a failed load from leaving a frozen, unresponsive form on
            ' screen.
            If frm1 IsNot Nothing Then frm1.Freeze(False)
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.LoadDatas : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the grid form pformUID. It returns True when the save succeeded or nothing changed,
    ''' and False when the user cancels, a check refuses or an error occurs. pForceUpdate skips the
    ''' confirmation box.
    ''' </summary>
    Private Function SaveDatas(pformUID As String, Optional pForceUpdate As Boolean = False) As Boolean
        Try
            ' TableName holds the three-letter code (RDR for ORDR). ParentTyp holds the parent
            ' form type, which is what U_FormType is matched against.
            Dim BaseTableName As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("TableName").ValueEx
            ' U_FormType rows are matched against the parent form type, so SaveDatas reads the
            ' same rows LoadDatas used.
            Dim ParentFormType As String = sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentTyp").ValueEx
            Dim bUseDI As Boolean = (sboforms.Item(pformUID).DataSources.UserDataSources.Item("UseDIAPI").ValueEx = "Y")
            Dim oGrid As SAPbouiCOM.Grid = sboforms.Item(pformUID).Items.Item("5").Specific
            ' Lazy one-time fill of the Shared tables; both are cleared first so that purchase
            ' entries are never added twice.
            If ColTableVente.Count = 0 Then
                ColTableVente.Clear()
                ColTableAchat.Clear()
                ColTableVente.Add("QUT", "Devis client")
                ColTableVente.Add("RDR", "Commande client")
                ColTableVente.Add("DLN", "BL client")
                ColTableVente.Add("RDN", "Retour client")
                ColTableVente.Add("INV", "Facture client")
                ColTableVente.Add("RIN", "Avoir client")
                ' Appel d'offre joins the purchase set only when sbocomp.Version is above the
                ' tested threshold.
                If sbocomp.Version > 881000 Then ColTableAchat.Add("PQT", "Appel d'offre")
                ColTableAchat.Add("POR", "Commande fournisseur")
                ColTableAchat.Add("PDN", "BL fournisseur")
                ColTableAchat.Add("RPD", "Retour fournisseur")
                ColTableAchat.Add("PCH", "Facture fournisseur")
                ColTableAchat.Add("RPC", "Avoir fournisseur")
            End If

            ' Both stay False for tables outside the two sets, such as stock transfers or down
            ' payments, so those never propagate.
            Dim bModifTarget As Boolean = False
            Dim bModifBase As Boolean = False

            ' The checkbox states are saved before the confirmation, so they persist even when the
            ' user then answers Non.
            IXVINOR_ClassLib.Objets.LocalSaveSetting(My.Application.Info.ProductName & "-UpdDocLines", BaseTableName, "UpdateTarget", sboforms.Item(pformUID).DataSources.UserDataSources.Item("chTarget").ValueEx)
            IXVINOR_ClassLib.Objets.LocalSaveSetting(My.Application.Info.ProductName & "-UpdDocLines", BaseTableName, "UpdateBase", sboforms.Item(pformUID).DataSources.UserDataSources.Item("chBases").ValueEx)
            ' Propagation to base or target documents applies only to sales and purchase tables.
            If ColTableVente.ContainsKey(BaseTableName) OrElse ColTableAchat.ContainsKey(BaseTableName) Then
                bModifTarget = (sboforms.Item(pformUID).DataSources.UserDataSources.Item("chTarget").ValueEx = "Y")
                bModifBase = (sboforms.Item(pformUID).DataSources.UserDataSources.Item("chBases").ValueEx = "Y")
            End If

            ' For example with both boxes ticked, the text becomes the question plus "…documents
            ' de base et les documents cibles."
            Dim smessage As String = "Confirmez vous la mise à jour ?"
            If bModifBase OrElse bModifTarget Then
                smessage += vbCrLf & "Les ZU seront également modifiées dans les documents"
                If bModifBase Then
                    smessage += " de base "
                    If bModifTarget Then smessage += "et les documents cibles."
                Else
                    smessage += " cibles."
                End If
            End If
            ' Button 2 is Non; a forced save from the close handler skips this question.
            If Not pForceUpdate AndAlso
               sboapp.MessageBox(smessage,, "Oui", "Non") = 2 Then Return False

            ' Filled by UpdateBases with keys 0, 1, 2 and so on, so the message loop below can
            ' read it by index.
            Dim Aborded As New Hashtable
            Dim oRecSet As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            sboapp.SendKeys("{TAB}")
            ' User-field rows for this form type, joined to CUFD to get the alias, the field type
            ' and the description.
            oRecSet.DoQuery("Select  T2.""AliasID"", T2.""TypeID"",T1.""U_SQL_CHECK"", T2.""Descr"", T1.""Code""  from ""@SYMETIX_DIMAJ_DOCL"" T1 inner join CUFD T2 on UPPER(T1.""U_SQL_FieldName"") = UPPER(T2.""AliasID"") and ""TableID""='INV1' " &
                                     "where T1.""U_FormType""='" & ParentFormType & "' and COALESCE(T1.""U_DI_PropName"",'')='' ")
            Dim DescrField As New Hashtable
            Dim Aliasfield As New Hashtable
            Dim SQL_CHECK As New Hashtable
            While Not oRecSet.EoF
                ' DescrField maps the grid column (setting Code) to the line column, and
                ' Aliasfield maps the line column to its CUFD type code. SQL_CHECK is keyed by
                ' "description (U_alias)".
                DescrField.Add(CType(oRecSet.Fields.Item(4).Value, String), "U_" & CType(oRecSet.Fields.Item(0).Value, String))
                Aliasfield.Add("U_" & CType(oRecSet.Fields.Item(0).Value, String), CType(oRecSet.Fields.Item(1).Value, String))
                If CType(oRecSet.Fields.Item(2).Value, String) <> "" Then SQL_CHECK.Add(CType(oRecSet.Fields.Item(3).Value, String) & " (U_" & CType(oRecSet.Fields.Item(0).Value, String) & ")", CType(oRecSet.Fields.Item(2).Value, String))
                oRecSet.MoveNext()
            End While

            ' This local flag is filled but never read; the method branches on bUseDI, taken from
            ' the grid form.
            Dim UseDIAPI As Boolean = False
            Dim DIPropNames As New Hashtable
            oRecSet.DoQuery("Select T1.""U_SQL_FieldName"" , T1.""U_DI_PropName"", T1.""U_SQL_CHECK"", T1.""Code""  from ""@SYMETIX_DIMAJ_DOCL"" T1 " &
                            "where T1.""U_FormType""='" & ParentFormType & "' and COALESCE(T1.""U_DI_PropName"",'')<>'' ")

            ' DI rows: the type is marked AUTO because it is decided later from the runtime value
            ' type. DIPropNames keeps the property name, and SQL_CHECK keys take the form
            ' "property (column)".
            While Not oRecSet.EoF
                UseDIAPI = True
                DescrField.Add(CType(oRecSet.Fields.Item(3).Value, String), CType(oRecSet.Fields.Item(0).Value, String))
                Aliasfield.Add(CType(oRecSet.Fields.Item(0).Value, String), "AUTO")
                DIPropNames.Add(CType(oRecSet.Fields.Item(0).Value, String), CType(oRecSet.Fields.Item(1).Value, String))
                If CType(oRecSet.Fields.Item(2).Value, String) <> "" Then SQL_CHECK.Add(CType(oRecSet.Fields.Item(1).Value, String) & " (" & CType(oRecSet.Fields.Item(0).Value, String) & ")", CType(oRecSet.Fields.Item(2).Value, String))
                oRecSet.MoveNext()
            End While
            ' DocEntry comes from the grid's hidden DocEntry column, since a DocNum can repeat
            ' across numbering series.
            oRecSet.DoQuery("Select ""ObjType"", ""DocEntry"" from ""O" & BaseTableName & """ where ""DocEntry""=" & CLng(oGrid.DataTable.GetValue("DocEntry", 0)).ToString)
            ' Without a header row there is nothing to update, and the method stops before any
            ' change.
            If oRecSet.EoF Then
                sboapp.MessageBox("Document introuvable",, "Ok")
                Return False
            End If
            ' ObjType serves as the DI business object type and as the first key part for the
            ' notification procedure.
            Dim ObjType As Integer = oRecSet.Fields.Item(0).Value
            Dim DocEntry As Integer = oRecSet.Fields.Item(1).Value


            Dim oDoc As SAPbobsCOM.Documents = Nothing
            Dim Mapping As New Dictionary(Of Integer, Integer)
            Dim DIProperties As New Dictionary(Of String, System.Reflection.PropertyInfo)
            ' The DI path loads the full document so that changes go through Documents.Update with
            ' the usual business rules.
            If bUseDI Then
                oDoc = sbocomp.GetBusinessObject(ObjType)
                ' When the document cannot be loaded, the user sees the DI error and nothing is
                ' changed.
                If Not oDoc.GetByKey(DocEntry) Then
                    sboapp.MessageBox("Impossible d'ouvrir le document : " & sbocomp.GetLastErrorDescription,, "Ok")
                    Return False
                End If
                ' SetCurrentLine takes a position while grid rows carry LineNum, so this maps each
                ' LineNum to its position, for example LineNum 3 at position 2.
                For i As Integer = 0 To oDoc.Lines.Count - 1
                    oDoc.Lines.SetCurrentLine(i)
                    Mapping.Add(oDoc.Lines.LineNum, i)
                Next
                ' Every configured property is resolved before any value is set, so a wrong name
                ' stops the save without a partial change.
                For Each cky As String In DIPropNames.Keys
                    Dim VProperty As System.Reflection.PropertyInfo
                    Try
                        VProperty = oDoc.Lines.GetType().GetProperty(DIPropNames(cky))
                        If VProperty Is Nothing Then Throw New MissingMemberException(DIPropNames(cky))
                        DIProperties.Add(cky, VProperty)
                    Catch ex As Exception
                        sboapp.MessageBox("Impossible de retrouver la propriété nommée " & DIPropNames(cky) & " dans Document_Lines. Veuillez vérifier les paramètres.",, "Ok")
                        Return False
                    End Try
                Next
            End If
            ' Both are keyed by LineNum: UpdateCmdGroup keeps column and SQL literal pairs for
            ' propagation, and UpdateDirectCmdGroup keeps ready UPDATE statements for the SQL
            ' path.
            Dim UpdateCmdGroup As New Dictionary(Of Integer, Dictionary(Of String, String))
            Dim UpdateDirectCmdGroup As New Dictionary(Of Integer, Dictionary(Of String, String))
            Dim bModifOK As Boolean = False
            Dim iRow As Integer
            Dim UpdateCmd As New Hashtable, CheckCmd As String, CheckCmdVal As Object, FieldUpd As String, ID_Check As String
            ' Reads the DataTable directly, so rows are taken in query order regardless of how the
            ' grid is sorted.
            For iRow = 0 To oGrid.DataTable.Rows.Count - 1
                UpdateCmd.Clear()
                ' UpdateCmd is rebuilt per row, keyed by line column, with the grid value of that
                ' row.
                For Each cky As String In DescrField.Keys
                    UpdateCmd.Add(DescrField(cky), oGrid.DataTable.GetValue(cky, iRow))
                Next
                Dim LineNum As Integer = CType(oGrid.DataTable.GetValue("LineNum", iRow), Integer)
                ' Positions the DI line cursor so that the property or user field writes below
                ' land on this grid row's line.
                If bUseDI Then oDoc.Lines.SetCurrentLine(Mapping(LineNum))
                UpdateCmdGroup.Add(LineNum, New Dictionary(Of String, String))
                UpdateDirectCmdGroup.Add(LineNum, New Dictionary(Of String, String))
                For Each cky As String In UpdateCmd.Keys
                    ' The comparison reads the stored line through the header DocEntry and the
                    ' row's LineNum.
                    CheckCmd = "Select 1 from """ & BaseTableName & "1"" where ""DocEntry""='" & DocEntry.ToString & "' and ""LineNum""=" & LineNum.ToString & " and "
                    CheckCmdVal = UpdateCmd(cky)
                    FieldUpd = ""
                    ' ID_Check is the left side of the comparison; the type cases below may wrap
                    ' it in CAST or COALESCE.
                    ID_Check = """" & cky & """"
                    ' Builds a SQL literal for both the comparison and the UPDATE. CheckCmdVal
                    ' keeps the typed value for DI assignment.
                    Select Case Aliasfield(cky)
                        ' Dates use SBOTools.Date2Str, and CheckCmdVal becomes a Date so the DI
                        ' user field receives a date.
                        Case "D"
                            FieldUpd = IIf(CheckCmdVal Is Nothing, "NULL", "'" & SBOTools.Date2Str(CheckCmdVal) & "'")
                            CheckCmdVal = CDate(CheckCmdVal)
                        ' ValClean produces the numeric text placed between quotes, for example a
                        ' grid value 12.5 becomes '12.5'.
                        Case "B"
                            FieldUpd = "'" & IXVINOR_ClassLib.Objets.ValClean(CheckCmdVal, False, True) & "'"
                        ' DI rows pick the literal from the runtime type: numbers and dates as
                        ' above, any other value compared as NVARCHAR text, and Nothing as NULL.
                        Case "AUTO"
                            If (CheckCmdVal IsNot Nothing) AndAlso (CheckCmdVal.GetType().ToString = "System.Double" OrElse CheckCmdVal.GetType().ToString = "System.Decimal") Then
                                FieldUpd = "'" & IXVINOR_ClassLib.Objets.ValClean(CheckCmdVal, False, True) & "'"
                            ElseIf (CheckCmdVal IsNot Nothing) AndAlso (CheckCmdVal.GetType().ToString = "System.Date" OrElse CheckCmdVal.GetType().ToString = "System.DateTime") Then
                                FieldUpd = "'" & SBOTools.Date2Str(CDate(CheckCmdVal)) & "'"
                            ElseIf (CheckCmdVal IsNot Nothing) Then
                                ID_Check = "CAST(""" & cky & """ AS NVARCHAR(4000))"
                                FieldUpd = "'" & IXVINOR_ClassLib.Objets.StrClean(CheckCmdVal.ToString, False) & "'"
                            Else
                                FieldUpd = "NULL"
                            End If
                        ' Other user field types compare COALESCE of the cast, so a stored NULL
                        ' equals an empty grid value and is not seen as a change.
                        Case Else
                            ID_Check = "COALESCE(CAST(""" & cky & """ AS NVARCHAR(4000)),'')"
                            FieldUpd = "'" & IXVINOR_ClassLib.Objets.StrClean(CheckCmdVal.ToString, False) & "'"
                    End Select

                    ' A row comes back only when the stored value already equals the grid value,
                    ' or both are empty (NULL), so EoF means the field changed and must be written.
                    oRecSet.DoQuery(CheckCmd & ID_Check & IIf(FieldUpd = "NULL", " IS NULL", " = " & FieldUpd))
                    ' Only changed fields reach this point, so bModifOK decides whether a
                    ' transaction is opened at all.
                    If oRecSet.EoF Then
                        bModifOK = True
                        ' The same literal is reused later by UpdateTargets and UpdateBases, which
                        ' copy it to linked lines.
                        UpdateCmdGroup(LineNum).Add(cky, FieldUpd)
                        ' On the DI path, properties are set by reflection and user fields through
                        ' UserFields; on the SQL path, one UPDATE is stored per field.
                        If bUseDI Then
                            If DIPropNames.ContainsKey(cky) Then
                                DIProperties(cky).SetValue(oDoc.Lines, CheckCmdVal, Nothing)
                            Else
                                oDoc.Lines.UserFields.Fields.Item(cky).Value = CheckCmdVal
                            End If
                        Else
                            UpdateDirectCmdGroup(LineNum).Add(cky, "Update """ & BaseTableName & "1"" set """ & cky & """=" & FieldUpd & " where  ""DocEntry""='" & DocEntry.ToString & "' and ""LineNum""=" & LineNum.ToString)
                        End If
                    End If
                Next
            Next
            ' Everything below runs in one transaction, so the edited document, linked documents
            ' and checks all commit or roll back together.
            If bModifOK Then
                SBOTools.StartTransaction()
                ' Clears the key list of the previous save, so only documents touched now are
                ' passed to the notification procedure.
                InitDocUpdated()
                If bUseDI Then
                    ' A DI refusal shows its error and code, then rolls back before any linked
                    ' document is touched.
                    If oDoc.Update <> 0 Then
                        sboapp.MessageBox("Echec lors de la mise à jour du document : " & sbocomp.GetLastErrorDescription & "(#" & sbocomp.GetLastErrorCode & ")",, "Ok")
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Return False
                    End If
                Else
                    ' Direct updates run one statement per changed field and line, inside the open
                    ' transaction.
                    For Each LineNum As Integer In UpdateDirectCmdGroup.Keys
                        For Each FkeyL As String In UpdateDirectCmdGroup(LineNum).Keys
                            oRecSet.DoQuery(UpdateDirectCmdGroup(LineNum)(FkeyL))
                        Next
                    Next
                End If
                ' The edited document is recorded before its linked documents; AddUpdatedDoc skips
                ' duplicates.
                AddUpdatedDoc(ObjType, DocEntry)
                ' For each line, the changes are propagated first and the check queries run
                ' afterwards, so the checks see the propagated values.
                For Each LineNum As Integer In UpdateCmdGroup.Keys
                    For Each FkeyL As String In UpdateCmdGroup(LineNum).Keys
                        ' Fields set through DI properties are never propagated; user fields on
                        ' the DI path still are.
                        If DIPropNames.ContainsKey(FkeyL) Then Continue For
                        If bModifTarget Then UpdateTargets(BaseTableName, FkeyL, UpdateCmdGroup(LineNum)(FkeyL), DocEntry.ToString, LineNum.ToString)
                        ' Lines skipped for a quantity mismatch are collected in Aborded instead
                        ' of failing the save.
                        If bModifBase Then UpdateBases(BaseTableName, FkeyL, UpdateCmdGroup(LineNum)(FkeyL), DocEntry.ToString, LineNum.ToString, Aborded)
                    Next
                    ' The error text starts with the visible line marker and gains one line per
                    ' refusing check.
                    Dim sErrorInfo As String = "Erreur lors de la mise à jour (Ligne " & LineNum.ToString & ")"
                    Dim boolErr As Boolean = False
                    ' Every check query runs for each changed line, including queries for fields
                    ' that did not change on that line.
                    For Each FkeyL As String In SQL_CHECK.Keys
                        CheckCmdVal = SQL_CHECK(FkeyL)
                        ' For example with DocEntry 7 and LineNum 3, "$[LineNum]" becomes "3";
                        ' $[User] becomes the current user signature.
                        CheckCmdVal = CheckCmdVal.Replace("$[DocEntry]", DocEntry.ToString).Replace("$[LineNum]", LineNum.ToString).Replace("$[User]", sbocomp.UserSignature.ToString)
                        oRecSet.DoQuery(CheckCmdVal)
                        ' Any returned row is a refusal, and its first column is appended as the
                        ' reason.
                        If Not oRecSet.EoF Then
                            sErrorInfo &= vbCrLf & "Zone """ & FkeyL & """ : " & CType(oRecSet.Fields.Item(0).Value, String)
                            boolErr = True
                        End If
                    Next
                    ' One refusing check on any line rolls back every change of this save.
                    If boolErr Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        sboapp.MessageBox(sErrorInfo,, "Ok")
                        Return False
                    End If
                Next
                ' The notification procedure runs for all touched documents before commit, and a
                ' refusal still rolls everything back.
                If CommitUpdatedDoc() Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Return False
                End If
                ' Skipped base lines are reported after the commit, since the other changes are
                ' already saved.
                If bModifBase AndAlso Aborded.Count > 0 Then
                    Dim sAborded As String = "Les lignes de documents suivantes n'ont pas été mise à jour en raison d'un écart de quantité entre le document de base et le document cible. Pour mettre a jour ces documents, vous devrez le faire manuellement sur ces derniers : "
                    Dim iMsg As Integer
                    ' Reads Aborded by its integer keys 0 to Count-1, which UpdateBases assigns in
                    ' order.
                    For iMsg = 0 To Aborded.Count - 1
                        sAborded += vbCrLf & Aborded(iMsg).ToString
                    Next
                    sboapp.MessageBox(sAborded,, "Ok")
                Else
                    sboapp.StatusBar.SetText("Mise à jour des lignes effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                End If
                ' The parent is refreshed only if its form is still open and in OK or print mode,
                ' so unsaved edits there are never overwritten.
                If SBOTools.FormExists(sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentUID").ValueEx) Then
                    Dim Parentform As SAPbouiCOM.Form = sboforms.Item(sboforms.Item(pformUID).DataSources.UserDataSources.Item("ParentUID").ValueEx)
                    ' Errors during the refresh are ignored; the data are already committed, and
                    ' the grid form is selected again either way.
                    If Parentform.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse Parentform.Mode = SAPbouiCOM.BoFormMode.fm_PRINT_MODE Then
                        Parentform.Freeze(True)
                        Try
                            Parentform.Select()
                            ' Replays a search on the parent: menu 1281 is activated, the grid's
                            ' DocNum goes into item 8, and item 1 is clicked.
                            sboapp.ActivateMenuItem("1281")
                            Parentform.Items.Item("8").Specific.Value = sboforms.Item(pformUID).Items.Item("tDocNum").Specific.String
                            Parentform.Items.Item("1").Click()
                        Catch ex As Exception
                        End Try
                        sboforms.Item(pformUID).Select()
                        Parentform.Freeze(False)
                    End If
                End If
            Else
                ' When no cell changed, nothing is written and no transaction is opened, yet the
                ' method still returns True.
                sboapp.StatusBar.SetText("Mise à jour des lignes abandonnée : Aucune modifications.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End If
            ' True lets the close handler proceed and the OK button set OK mode.
            Return True
        Catch ex As Exception
            ' An exception after StartTransaction rolls back every change of this save.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            sboapp.SetStatusBarMessage("clsUpdateLinesDocs.SaveDatas : " + ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Called at the start of each committed save so that keys from a previous save are not
    ''' notified again.
    ''' </summary>
    Private Sub InitDocUpdated()
        DocUpdated.Clear()
    End Sub
    ''' <summary>
    ''' Builds a key such as "20-7" for ObjType 20 and DocEntry 7; a repeated key is ignored, so
    ''' each document is notified once.
    ''' </summary>
    Private Sub AddUpdatedDoc(ObjType As Integer, DocEntry As Integer)
        Dim DocId As String = ObjType.ToString & "-" & DocEntry.ToString
        If Not DocUpdated.Contains(DocId) Then DocUpdated.Add(DocId)
    End Sub
    ''' <summary>
    ''' Calls SYMETIX_DIMAJ_spTransactionNotification once per updated document with action 'U'. A
    ''' non-zero first column is a refusal, and the second column is its text.
    ''' </summary>
    Private Function CommitUpdatedDoc() As Boolean
        ' The business object manager releases the recordset when the Using block ends, including
        ' on an early return.
        Using BOM As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager
            Dim oRecSet As SAPbobsCOM.Recordset = BOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim DocId As String
            ' Stops at the first document the procedure refuses; later documents are not notified.
            For Each DocId In DocUpdated
                ' Arguments are object type, action 'U', 1, 'DocEntry' and the DocEntry; HANA uses
                ' CALL and SQL Server uses EXEC.
                If SBOTools.IsB1HVersion Then
                    oRecSet.DoQuery("CALL ""SYMETIX_DIMAJ_spTransactionNotification"" ('" & DocId.Split("-")(0) & "','U',1,'DocEntry','" & DocId.Split("-")(1) & "')")
                Else
                    oRecSet.DoQuery("EXEC ""SYMETIX_DIMAJ_spTransactionNotification"" '" & DocId.Split("-")(0) & "','U',1,'DocEntry','" & DocId.Split("-")(1) & "'")
                End If

                ' On HANA, a refusal whose text starts with "@CALL" carries a follow-up call: the
                ' text after the "@" is executed, and its result replaces the one checked below.
                If SBOTools.IsB1HVersion AndAlso Not oRecSet.EoF AndAlso oRecSet.Fields.Item(0).Value <> 0 Then
                    If (oRecSet.Fields.Item(1).Value).ToString.StartsWith("@CALL") Then
                        oRecSet.DoQuery((oRecSet.Fields.Item(1).Value).ToString.Substring(1))
                    End If
                End If

                ' An empty result or a zero first column means acceptance; otherwise the caller
                ' rolls back.
                If Not oRecSet.EoF AndAlso oRecSet.Fields.Item(0).Value <> 0 Then
                    sboapp.StatusBar.SetText("Echec lors de la mise à jour des lignes : (" & (oRecSet.Fields.Item(0).Value).ToString & ") " & (oRecSet.Fields.Item(1).Value).ToString, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Return False
                End If
            Next
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Walks forward from one line to every line copied from it, in the same sales or purchase set,
    ''' and writes the field there. It then recurses from each such line, for example from an order
    ''' line to a delivery line to an invoice line. Quantities are not compared on this path.
    ''' </summary>
    Private Sub UpdateTargets(BaseTableName As String, FieldName As String, fieldValue As String, BaseKey As String, BaseLine As String)
        Dim oRecSet As SAPbobsCOM.Recordset
        Dim oUpdate As SAPbobsCOM.Recordset
        Dim ColTable As Hashtable
        ' The set is chosen by the source table, so links into a table of the other set are never
        ' followed.
        If ColTableVente.ContainsKey(BaseTableName) Then
            ColTable = ColTableVente
        ElseIf ColTableAchat.ContainsKey(BaseTableName) Then
            ColTable = ColTableAchat
        Else
            Exit Sub
        End If
        oRecSet = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        oUpdate = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim sSql As String
        Dim TargetTableName As String, TargetKey As String, TargetLine As String, TargetObjType As String

        ' Reads the line's ObjType, which later lines store as BaseType when they are copied from
        ' it.
        oRecSet.DoQuery("Select ""ObjType"", ""DocEntry"", ""LineNum"" from """ & BaseTableName & "1"" where ""DocEntry""='" & BaseKey & "' and ""LineNum""=" & BaseLine)

        If Not oRecSet.EoF Then
            sSql = ""
            For Each Table As String In ColTable.Keys
                If sSql <> "" Then sSql &= " Union "
                ' One SELECT per table of the set, joined with UNION, finds lines whose BaseType,
                ' BaseEntry and BaseLine point at this line.
                sSql &= " select '" & Table & "', ""DocEntry"", ""LineNum"" , ""ObjType"" from " & Table & "1 where ""BaseType""=" & (oRecSet.Fields.Item(0).Value).ToString & " and ""BaseEntry""=" & (oRecSet.Fields.Item(1).Value).ToString & " and ""BaseLine""=" & (oRecSet.Fields.Item(2).Value).ToString
            Next
            oRecSet.DoQuery(sSql)
            While Not oRecSet.EoF
                TargetTableName = (oRecSet.Fields.Item(0).Value).ToString
                TargetKey = (oRecSet.Fields.Item(1).Value).ToString
                TargetLine = (oRecSet.Fields.Item(2).Value).ToString
                TargetObjType = (oRecSet.Fields.Item(3).Value).ToString

                ' The literal built in SaveDatas is reused unchanged, so the target column must
                ' have the same name and type as the source.
                oUpdate.DoQuery("Update """ & TargetTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & TargetKey & "' and ""LineNum""=" & TargetLine)

                ' Each target document is recorded for the notification procedure before the walk
                ' continues from it.
                AddUpdatedDoc(CType(TargetObjType, Integer), CType(TargetKey, Integer))
                ' Recursion ends when a line has no copies in the set.
                UpdateTargets(TargetTableName, FieldName, fieldValue, TargetKey, TargetLine)
                oRecSet.MoveNext()
            End While
        End If
    End Sub
    ''' <summary>
    ''' Walks backward from a line to the line it was copied from and updates it only when both
    ''' quantities are equal. A mismatch is added to Aborded, and the walk stops on that branch. For
    ''' example, a delivery line of 5 copied from an order line of 10 leaves the order unchanged.
    ''' </summary>
    Private Sub UpdateBases(TargetTableName As String, FieldName As String, fieldValue As String, TargetKey As String, TargetLine As String, ByRef Aborded As Hashtable)
        ' Same lazy fill as in SaveDatas, kept here so the lookup tables exist whenever this
        ' method runs.
        If ColTableVente.Count = 0 Then
            ColTableVente.Clear()
            ColTableAchat.Clear()
            ColTableVente.Add("QUT", "Devis client")
            ColTableVente.Add("RDR", "Commande client")
            ColTableVente.Add("DLN", "BL client")
            ColTableVente.Add("RDN", "Retour client")
            ColTableVente.Add("INV", "Facture client")
            ColTableVente.Add("RIN", "Avoir client")
            If sbocomp.Version > 881000 Then ColTableAchat.Add("PQT", "Appel d'offre")
            ColTableAchat.Add("POR", "Commande fournisseur")
            ColTableAchat.Add("PDN", "BL fournisseur")
            ColTableAchat.Add("RPD", "Retour fournisseur")
            ColTableAchat.Add("PCH", "Facture fournisseur")
            ColTableAchat.Add("RPC", "Avoir fournisseur")
        End If

        Dim oRecSet As SAPbobsCOM.Recordset
        Dim oUpdate As SAPbobsCOM.Recordset
        ' The set is chosen by the current table, so the walk never crosses from sales into
        ' purchase documents.
        Dim ColTable As Hashtable
        If ColTableVente.ContainsKey(TargetTableName) Then
            ColTable = ColTableVente
        ElseIf ColTableAchat.ContainsKey(TargetTableName) Then
            ColTable = ColTableAchat
        Else
            Exit Sub
        End If
        oRecSet = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        oUpdate = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Dim sSql As String
        Dim BaseTableName As String, BaseKey As String, BaseLine As String, BaseObjType As String
        Dim QTY As Double
        Dim Target_Qty As Double

        ' The current line's base reference and quantity are read together, since the quantity
        ' decides whether the base line is updated.
        oRecSet.DoQuery("Select ""BaseType"", ""BaseEntry"", ""BaseLine"", ""Quantity"" from " & TargetTableName & "1 where ""DocEntry""='" & TargetKey & "' and ""LineNum""=" & TargetLine)

        If Not oRecSet.EoF Then
            sSql = ""
            ' Kept for the whole loop, because the recordset is reused for the base query below.
            Target_Qty = CType(oRecSet.Fields.Item(3).Value, Double)
            For Each Table As String In ColTable.Keys
                If sSql <> "" Then sSql &= " Union "
                ' Matches on ObjType equal to the BaseType, so only the table holding that object
                ' type returns a row; VisOrder+1 is the line number shown in messages.
                sSql &= " select '" & Table & "', ""DocEntry"", ""LineNum"", ""Quantity"", ""VisOrder""+1 as ""VisualLine"", ""ObjType"" from """ & Table & "1"" where ""ObjType""=" & (oRecSet.Fields.Item(0).Value).ToString & " and ""DocEntry""=" & (oRecSet.Fields.Item(1).Value).ToString & " and ""LineNum""=" & (oRecSet.Fields.Item(2).Value).ToString
            Next

            oRecSet.DoQuery(sSql)
            While Not oRecSet.EoF
                BaseTableName = (oRecSet.Fields.Item(0).Value).ToString
                BaseKey = (oRecSet.Fields.Item(1).Value).ToString
                BaseLine = (oRecSet.Fields.Item(2).Value).ToString
                QTY = CType(oRecSet.Fields.Item(3).Value, Double)
                Dim VisualLine As String = (oRecSet.Fields.Item(4).Value).ToString
                BaseObjType = (oRecSet.Fields.Item(5).Value).ToString
                ' Quantities must be exactly equal; any difference, even a partial copy, skips the
                ' base line.
                If (QTY = Target_Qty) Then
                    ' The base document is recorded for the notification procedure before its line
                    ' is written.
                    AddUpdatedDoc(CType(BaseObjType, Integer), CType(BaseKey, Integer))
                    oUpdate.DoQuery("Update """ & BaseTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & BaseKey & "' and ""LineNum""=" & BaseLine)
                    ' Continues upward from the updated base line with the same field and literal.
                    UpdateBases(BaseTableName, FieldName, fieldValue, BaseKey, BaseLine, Aborded)
                Else
                    ' The DocNum is fetched only to build the message text for a skipped line.
                    oUpdate.DoQuery("Select ""DocNum"" from O" & BaseTableName & " where ""DocEntry""='" & BaseKey & "'")
                    If Not oRecSet.EoF Then
                        Dim AbordErrorInfo As String = ColTable(BaseTableName) & " n° " & (oUpdate.Fields.Item(0).Value).ToString & "(Ligne " & VisualLine & ")"
                        ' Each text is stored once, keyed by the current count so that keys stay
                        ' 0, 1, 2 and so on for the message loop in SaveDatas.
                        If Not Aborded.ContainsValue(AbordErrorInfo) Then Aborded.Add(Aborded.Count, AbordErrorInfo)
                    End If
                End If
                oRecSet.MoveNext()
            End While
        End If
    End Sub
End Class
