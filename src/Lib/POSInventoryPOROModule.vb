Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSInventoryPOROModule

    ''' <summary>
    ''' One material line of a document, built by LoadDocumentDetail from docdetail joined to
    ''' materials and unitlarge.
    ''' </summary>
    Public Class DocDetail_Data
        Public Property DocDetailID As Integer
        Public Property MaterialCode As String
        Public Property MaterialName As String
        Public Property Amount As Decimal
        Public Property UnitID As Integer
        Public Property UnitName As String
    End Class

    Public Class Document_Data
        Public Property DocumentID As Integer
        Public Property DocumentShopID As Integer
        Public Property DocumentTypeName As String = ""
        Public Property DocumentNumber As String = ""
        '-1 no document, 0 new, 1 working, 2 approved, 99 cancelled
        Public Property DocumentStatus As Integer = -1
        Public Property DocumentDate As Date
        Public Property DueDate As Date
        Public Property DocumentToInventoryID As Integer
        Public Property DocumentNote As String = ""
        Public Property InvoiceRef As String = ""
        Public Property InsertStaffID As Integer
        Public Property UpdateStaffID As Integer
        Public Property ApproveDocStaffID As Integer
        Public Property CancelStaffID As Integer
        ''' <summary>
        ''' Starts empty, and LoadDocumentDetail adds lines only when onlyHeader is False.
        ''' </summary>
        Public Property DocDetailList As New List(Of DocDetail_Data)
    End Class

    ''' <summary>
    ''' Both values come from documenttype. GetDocumentTypePropertyData leaves them at 0 when the
    ''' type is missing.
    ''' </summary>
    Public Class DocumentTypeProperty_Data
        Public NewDocumentOnlyFromTemplate As Integer
        Public CanEditDocDetailOnlyAmount As Integer
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String
    End Class

    ''' <summary>
    ''' One match found by Material_GetMaterialByCode.
    ''' </summary>
    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
        Public MaterialName As String
        Public AddAmount As Decimal
    End Class

    ''' <summary>
    ''' One unit a material may be counted in. IsDefault is True only where the materialunit row
    ''' holds 1.
    ''' </summary>
    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String
        Public IsDefault As Boolean
        Public DefaultPrice As Decimal
    End Class

    ''' <summary>
    ''' Works on document and docdetail rows for one staff member. Each change to an existing
    ''' document first checks the status held in docData, then writes, then reloads the whole
    ''' document into docData, so callers see the stored state after each step.
    ''' </summary>
    Public Class POSInventoryPOROModule

        Private objDB As CDBUtil
        Private objCnn As MySqlConnection
        ''' <summary>
        ''' Written into the insert, update, approve and cancel staff columns, and used to look up
        ''' role rights.
        ''' </summary>
        Private staffID As Integer

        ''' <summary>
        ''' All methods run their SQL on this one connection through objDB.
        ''' </summary>
        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
        End Sub

#Region "Settings"

        Public ReadOnly Property CanEditMultipleDocDetail As Boolean
            Get
                ' ProgramProperty turns a missing or non-numeric setting into 0, so only a stored
                ' 1 makes this True. A value such as 2 gives False.
                Return ProgramProperty("CanEditMultipleDocDetail") = 1
            End Get
        End Property

        Public ReadOnly Property AuthorizeWindowWhenApproveDocument As Boolean
            Get
                Return ProgramProperty("AuthorizeWindowWhenApproveDocument") = 1
            End Get
        End Property

        Public ReadOnly Property StaffCanPODocument As Boolean
            Get
                ' Read from the staff member's role each time the property is read, never cached.
                Return StaffRoleRight("CanPODocument")
            End Get
        End Property

        Public ReadOnly Property StaffCanCancelDocument As Boolean
            Get
                Return StaffRoleRight("CanCancelDocument")
            End Get
        End Property

        Private Function ProgramProperty(ByVal name As String) As Integer
            Dim value As Object = objDB.ProgramProperty(objCnn, name)
            ' IsNumeric rejects Nothing and DBNull, so missing settings read as 0.
            If IsNumeric(value) Then Return CInt(value)
            Return 0
        End Function

        Private Function StaffRoleRight(ByVal column As String) As Boolean
            ' column is placed into the SQL text itself, so it must be a column name of staffrole.
            ' Only the staff ID goes in as a parameter.
            Dim value As Object = objDB.GetValue(objCnn, "SELECT r." & column & " FROM staffs s INNER JOIN staffrole r ON r.StaffRoleID = s.StaffRoleID WHERE s.StaffID = @p0", staffID)
            ' A staff ID with no row, a null value or any value other than 1 gives False.
            Return IsNumeric(value) AndAlso CInt(value) = 1
        End Function

        Public Function HasTemplateForThisDocumentType(ByVal documentTypeID As Integer) As Boolean
            ' COUNT(*) always returns one row, so CInt never receives Nothing here.
            Return CInt(objDB.GetValue(objCnn, "SELECT COUNT(*) FROM documenttemplate WHERE DocumentTypeID = @p0", documentTypeID)) > 0
        End Function

        Public Function GetDocumentTypePropertyData(ByVal documentTypeID As Integer) As DocumentTypeProperty_Data
            Dim data As New DocumentTypeProperty_Data
            Dim table As DataTable = objDB.List(objCnn, "SELECT NewDocumentOnlyFromTemplate, CanEditDocDetailOnlyAmount FROM documenttype WHERE DocumentTypeID = @p0", documentTypeID)
            ' An unknown type returns both fields at 0.
            If table.Rows.Count > 0 Then
                data.NewDocumentOnlyFromTemplate = table.Rows(0)("NewDocumentOnlyFromTemplate")
                data.CanEditDocDetailOnlyAmount = table.Rows(0)("CanEditDocDetailOnlyAmount")
            End If
            Return data
        End Function

#End Region

#Region "Inventories"

        'The inventories of the staff role that this document type may be raised from
        Public Function ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByRef listInv As List(Of ListInventory_Data), ByVal filter As String) As Boolean
            ' DISTINCT is used because one source inventory can be paired with several targets for
            ' the same type. With an empty filter the LIKE becomes '%%', which matches every
            ' non-null name.
            listInv = ToInventoryList(objDB.List(objCnn, "SELECT DISTINCT i.InventoryID, i.InventoryName FROM documenttypeinventory d INNER JOIN staffroleinventory r ON r.InventoryID = d.FromInventoryID INNER JOIN inventory i ON i.InventoryID = d.FromInventoryID WHERE r.StaffRoleID = @p0 AND d.DocumentTypeID = @p1 AND i.InventoryName LIKE CONCAT('%', @p2, '%') ORDER BY i.InventoryID", staffRoleID, documentTypeID, filter))
            ' listInv is always replaced, and it is empty when nothing matches. The return value
            ' says whether anything matched.
            Return listInv.Count > 0
        End Function

        'The inventories that this document type goes to from the chosen inventory
        Public Function ListInventoryViewForSelectInventory(ByVal fromInvID As Integer, ByVal documentTypeID As Integer, ByRef listInv As List(Of ListInventory_Data), ByVal filter As String) As Boolean
            ' Filtered on FromInventoryID, so the list holds the targets paired with fromInvID for
            ' this type, ordered by ID.
            listInv = ToInventoryList(objDB.List(objCnn, "SELECT i.InventoryID, i.InventoryName FROM documenttypeinventory d INNER JOIN inventory i ON i.InventoryID = d.ToInventoryID WHERE d.FromInventoryID = @p0 AND d.DocumentTypeID = @p1 AND i.InventoryName LIKE CONCAT('%', @p2, '%') ORDER BY i.InventoryID", fromInvID, documentTypeID, filter))
            Return listInv.Count > 0
        End Function

        Private Function ToInventoryList(ByVal table As DataTable) As List(Of ListInventory_Data)
            Dim result As New List(Of ListInventory_Data)
            For Each row As DataRow In table.Rows
                result.Add(New ListInventory_Data With {.InventoryID = row("InventoryID"), .InventoryName = row("InventoryName")})
            Next
            Return result
        End Function

#End Region

#Region "Document"

        Public Function NewRequestDocument(ByVal documentTypeID As Integer, ByVal shopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Date.Now.Date drops the time, so both the number's yyMM and the stored date follow
            ' today.
            Dim documentID As Integer = InsertDocument(documentTypeID, shopID, Date.Now.Date, resultText)
            ' 0 is InsertDocument's failure value, and it always arrives with resultText already
            ' set.
            If documentID = 0 Then Return False
            ' Reloading fills docData with the stored header, including the generated number and
            ' status 0. A new document has no lines yet.
            Return LoadDocumentDetail(documentID, shopID, False, 0, 0, docData, resultText)
        End Function

        'A new document with the lines of the template; copyAmount 0 leaves their amounts at zero
        Public Function NewRequestDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal shopID As Integer, ByVal copyAmount As Integer, ByVal documentDate As Date, ByVal templateID As Integer, ByVal templateShopID As Integer, ByVal onlyHeader As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' The template must belong to templateShopID and to this document type. The check
            ' comes first, so no document is stored for a wrong template.
            If CInt(objDB.GetValue(objCnn, "SELECT COUNT(*) FROM documenttemplate WHERE TemplateID = @p0 AND ShopID = @p1 AND DocumentTypeID = @p2", templateID, templateShopID, documentTypeID)) = 0 Then
                resultText = "No template of this document type"
                Return False
            End If
            Dim documentID As Integer = InsertDocument(documentTypeID, shopID, documentDate, resultText)
            If documentID = 0 Then Return False
            If Not onlyHeader Then
                ' IF(@p2 = 1, ...) copies amounts only when copyAmount is 1; 0, 2 or any other
                ' value stores zero. The lines take the new document's shopID, not the template's.
                objDB.Execute(objCnn, "INSERT INTO docdetail (DocumentID, ShopID, MaterialID, Amount, UnitID) SELECT @p0, @p1, MaterialID, IF(@p2 = 1, Amount, 0), UnitID FROM documenttemplatedetail WHERE TemplateID = @p3 AND ShopID = @p4", documentID, shopID, copyAmount, templateID, templateShopID)
            End If
            Return LoadDocumentDetail(documentID, shopID, False, 0, 0, docData, resultText)
        End Function

        'Stores a new document (status 0) with the next number of its type and inventory that month
        Private Function InsertDocument(ByVal documentTypeID As Integer, ByVal shopID As Integer, ByVal documentDate As Date, ByRef resultText As String) As Integer
            ' The type's header starts every number, so an unknown type stops here before anything
            ' is written.
            Dim header As Object = objDB.GetValue(objCnn, "SELECT DocumentTypeHeader FROM documenttype WHERE DocumentTypeID = @p0", documentTypeID)
            If header Is Nothing OrElse IsDBNull(header) Then
                resultText = "No document type " & documentTypeID
                Return 0
            End If
            ' Example: header "RQ", shopID 5 and a yyMM of 2403 give the prefix "RQ5-2403-". The
            ' trailing dash keeps shop 51's "RQ51-2403-" numbers out of the count below.
            Dim prefix As String = header & shopID & "-" & documentDate.ToString("yyMM") & "-"
            ' The count of documents with this prefix is the number already used for this type,
            ' shop and month, so the next number is that count plus one.
            Dim count As Integer = CInt(objDB.GetValue(objCnn, "SELECT COUNT(*) FROM document WHERE DocumentNumber LIKE CONCAT(@p0, '%')", prefix))
            ' With 3 earlier documents the new number is "RQ5-2403-0004". The "0000" format only
            ' pads, so a count of 9999 gives "10000". The status starts at 0, and InsertDate comes
            ' from the server clock.
            objDB.Execute(objCnn, "INSERT INTO document (ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, DocumentDate, InsertStaffID, InsertDate) VALUES (@p0, @p1, @p2, 0, @p3, @p4, NOW())", shopID, documentTypeID, prefix & (count + 1).ToString("0000"), documentDate, staffID)
            ' LAST_INSERT_ID is kept per connection, so it must run on the same objCnn as the
            ' INSERT.
            Return CInt(objDB.GetValue(objCnn, "SELECT LAST_INSERT_ID()"))
        End Function

        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal onlyHeader As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Matching on both DocumentID and ShopID means a document whose ShopID has changed
            ' must be reloaded with the new shop.
            Dim table As DataTable = objDB.List(objCnn, "SELECT d.*, t.DocumentTypeName FROM document d INNER JOIN documenttype t ON t.DocumentTypeID = d.DocumentTypeID WHERE d.DocumentID = @p0 AND d.ShopID = @p1", documentID, shopID)
            If table.Rows.Count = 0 Then
                resultText = "Document not found"
                Return False
            End If
            Dim row As DataRow = table.Rows(0)
            ' A fresh object replaces the caller's docData, so lines from an earlier load never
            ' carry over.
            docData = New Document_Data
            docData.DocumentID = row("DocumentID")
            docData.DocumentShopID = row("ShopID")
            docData.DocumentTypeName = row("DocumentTypeName")
            docData.DocumentNumber = row("DocumentNumber")
            docData.DocumentStatus = row("DocumentStatus")
            docData.DocumentDate = row("DocumentDate")
            ' A null DueDate leaves the Date default, Nothing.
            ' SaveTransferOrRequestDocumentDataIntoDB turns that same default back into NULL.
            If Not IsDBNull(row("DueDate")) Then docData.DueDate = row("DueDate")
            docData.DocumentToInventoryID = row("DocumentToInventoryID")
            docData.DocumentNote = row("DocumentNote")
            docData.InvoiceRef = row("InvoiceRef")
            docData.InsertStaffID = row("InsertStaffID")
            docData.UpdateStaffID = row("UpdateStaffID")
            docData.ApproveDocStaffID = row("ApproveStaffID")
            docData.CancelStaffID = row("CancelStaffID")
            If Not onlyHeader Then
                ' Lines come in DocDetailID order, and UpdateDocDetailForTransferRequest relies on
                ' positions in this order. The inner joins leave out any line whose material or
                ' unit row is missing.
                For Each line As DataRow In objDB.List(objCnn, "SELECT dd.DocDetailID, m.MaterialCode, m.MaterialName, dd.Amount, dd.UnitID, u.UnitLargeName FROM docdetail dd INNER JOIN materials m ON m.MaterialID = dd.MaterialID INNER JOIN unitlarge u ON u.UnitLargeID = dd.UnitID WHERE dd.DocumentID = @p0 ORDER BY dd.DocDetailID", documentID).Rows
                    docData.DocDetailList.Add(New DocDetail_Data With {.DocDetailID = line("DocDetailID"), .MaterialCode = line("MaterialCode"), .MaterialName = line("MaterialName"), .Amount = line("Amount"), .UnitID = line("UnitID"), .UnitName = line("UnitLargeName")})
                Next
            End If
            Return True
        End Function

        'This staff member's latest new or working document of the type
        Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef foundWorkingDoc As Boolean, ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' The highest DocumentID counts as the latest, and only statuses 0 and 1 are searched.
            ' The staffID argument is used here, not the field.
            Dim table As DataTable = objDB.List(objCnn, "SELECT DocumentID, ShopID FROM document WHERE InsertStaffID = @p0 AND DocumentTypeID = @p1 AND DocumentStatus IN (0, 1) ORDER BY DocumentID DESC LIMIT 1", staffID, documentTypeID)
            ' AndAlso skips the load when no row was found. foundWorkingDoc is then False, and
            ' resultText stays as it was.
            foundWorkingDoc = table.Rows.Count > 0 AndAlso LoadDocumentDetail(table.Rows(0)("DocumentID"), table.Rows(0)("ShopID"), False, 0, 0, docData, resultText)
            Return foundWorkingDoc
        End Function

        Public Function SaveTransferOrRequestDocumentDataIntoDB(ByRef docData As Document_Data, ByVal fromInvID As Integer, ByVal toInvID As Integer, ByVal documentDate As Date, ByVal note As String, ByVal dueDate As Date, ByVal invoiceRef As String, ByRef resultText As String) As Boolean
            ' The check uses the status in docData as last loaded, not a fresh read.
            If Not CanChange(docData, resultText) Then Return False
            Dim due As Object = DBNull.Value
            ' A dueDate of Nothing (Date.MinValue) is stored as NULL.
            If dueDate <> Nothing Then due = dueDate
            ' Saving always sets status 1, so a new document becomes working here. Status 1 is the
            ' only status ApproveRequestDocumentData accepts.
            objDB.Execute(objCnn, "UPDATE document SET ShopID = @p0, DocumentToInventoryID = @p1, DocumentDate = @p2, DocumentNote = @p3, DueDate = @p4, InvoiceRef = @p5, UpdateStaffID = @p6, UpdateDate = NOW(), DocumentStatus = 1 WHERE DocumentID = @p7", fromInvID, toInvID, documentDate, note, due, invoiceRef, staffID, docData.DocumentID)
            ' The lines follow the header to fromInvID, so header and lines keep the same ShopID.
            objDB.Execute(objCnn, "UPDATE docdetail SET ShopID = @p0 WHERE DocumentID = @p1", fromInvID, docData.DocumentID)
            ' Reloaded with fromInvID because the header's ShopID was just changed; the old shop
            ' would no longer find the row.
            Return LoadDocumentDetail(docData.DocumentID, fromInvID, False, 0, 0, docData, resultText)
        End Function

        Public Function ApproveRequestDocumentData(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' A new document (status 0) must be saved once before it can be approved.
            If docData.DocumentStatus <> 1 Then
                resultText = "Only a working document can be approved"
                Return False
            End If
            objDB.Execute(objCnn, "UPDATE document SET DocumentStatus = 2, ApproveStaffID = @p0, ApproveDate = NOW() WHERE DocumentID = @p1", staffID, docData.DocumentID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Public Function CancelDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            ' Any other status, an approved document included, can be cancelled.
            If docData.DocumentStatus = 99 Then
                resultText = "The document is already cancelled"
                Return False
            End If
            objDB.Execute(objCnn, "UPDATE document SET DocumentStatus = 99, CancelStaffID = @p0, CancelDate = NOW() WHERE DocumentID = @p1", staffID, docData.DocumentID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        'Only a new or working document is changed
        Private Function CanChange(ByVal docData As Document_Data, ByRef resultText As String) As Boolean
            ' Status -1, 2 and 99 all fall through to the message below.
            If docData.DocumentStatus = 0 Or docData.DocumentStatus = 1 Then Return True
            resultText = "The document can no longer be changed"
            Return False
        End Function

#End Region

#Region "Material lines"

        Public Function Material_GetMaterialByCode(ByVal materialCode As String, ByVal docData As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String) As Boolean
            ' Rows are appended to the caller's materialList, which must already exist, and items
            ' already in it count toward the result.
            For Each row As DataRow In objDB.List(objCnn, "SELECT MaterialID, MaterialName, AddAmount FROM materials WHERE MaterialCode = @p0", materialCode).Rows
                materialList.Add(New ListMaterialDetail_Data With {.MaterialID = row("MaterialID"), .MaterialName = row("MaterialName"), .AddAmount = row("AddAmount")})
            Next
            If materialList.Count = 0 Then resultText = "No material of code " & materialCode
            Return materialList.Count > 0
        End Function

        'The units of the material, the default one marked; onlyDefaultUnit leaves out the others
        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal docData As Document_Data, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal onlyDefaultUnit As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim result As New List(Of MaterialUnitForDocDetail_Data)
            ' onlyDefaultUnit is bound as @p1, so False (0) lists every unit and True keeps only
            ' the default one. Units are ordered by ID.
            For Each row As DataRow In objDB.List(objCnn, "SELECT u.UnitLargeID, u.UnitLargeName, mu.IsDefault, mu.DefaultPrice FROM materialunit mu INNER JOIN unitlarge u ON u.UnitLargeID = mu.UnitLargeID WHERE mu.MaterialID = @p0 AND (@p1 = 0 OR mu.IsDefault = 1) ORDER BY u.UnitLargeID", materialID, onlyDefaultUnit).Rows
                ' IsDefault is compared as an integer, so only a stored 1 marks the default unit.
                result.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitLargeID"), .UnitLargeName = row("UnitLargeName"), .IsDefault = CInt(row("IsDefault")) = 1, .DefaultPrice = row("DefaultPrice")})
            Next
            Return result
        End Function

        Public Function AddDocDetailForTransferRequest(ByRef docData As Document_Data, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
            ' Or runs both checks, so when both fail resultText holds the unit message. The unit
            ' must be listed for the material in materialunit.
            If Not CanChange(docData, resultText) Or Not IsMaterialUnit(materialID, unitID, resultText) Then Return False
            ' The new line takes the document's current ShopID.
            objDB.Execute(objCnn, "INSERT INTO docdetail (DocumentID, ShopID, MaterialID, Amount, UnitID) VALUES (@p0, @p1, @p2, @p3, @p4)", docData.DocumentID, docData.DocumentShopID, materialID, amount, unitID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Public Function UpdateDocDetailForTransferRequest(ByRef docData As Document_Data, ByVal indexInList As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
            If Not CanChange(docData, resultText) Or Not IsMaterialUnit(materialID, unitID, resultText) Then Return False
            ' indexInList is a position in DocDetailList as last loaded, so docData must be
            ' current. For example, index 0 is the line with the lowest DocDetailID.
            If indexInList < 0 Or indexInList >= docData.DocDetailList.Count Then
                resultText = "No such material line"
                Return False
            End If
            ' The line keeps its DocDetailID and ShopID; only material, amount and unit change.
            objDB.Execute(objCnn, "UPDATE docdetail SET MaterialID = @p0, Amount = @p1, UnitID = @p2 WHERE DocDetailID = @p3", materialID, amount, unitID, docData.DocDetailList(indexInList).DocDetailID)
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Public Function DeleteDocDetail(ByVal docDetailIDs As Integer(), ByRef docData As Document_Data, ByRef resultText As String) As Boolean
            If Not CanChange(docData, resultText) Then Return False
            For Each docDetailID As Integer In docDetailIDs
                ' The DocumentID condition keeps each delete within this document. IDs from other
                ' documents or unknown IDs delete nothing, and an empty array only reloads.
                objDB.Execute(objCnn, "DELETE FROM docdetail WHERE DocDetailID = @p0 AND DocumentID = @p1", docDetailID, docData.DocumentID)
            Next
            Return LoadDocumentDetail(docData.DocumentID, docData.DocumentShopID, False, 0, 0, docData, resultText)
        End Function

        Private Function IsMaterialUnit(ByVal materialID As Integer, ByVal unitID As Integer, ByRef resultText As String) As Boolean
            ' Passing means materialunit has a row for this material and unit.
            If CInt(objDB.GetValue(objCnn, "SELECT COUNT(*) FROM materialunit WHERE MaterialID = @p0 AND UnitLargeID = @p1", materialID, unitID)) > 0 Then Return True
            resultText = "The material has no such unit"
            Return False
        End Function

#End Region

    End Class

End Namespace
