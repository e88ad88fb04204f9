Imports System.Data
Imports System.Globalization
Imports System.Net.NetworkInformation
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeLanguage

Namespace ClsWebInventory

    ''' <summary>
    ''' Filled by GetPropertyValue. The field keeps 0 when the program setting is missing or not
    ''' numeric.
    ''' </summary>
    Public Class PropertyValue_Data
        Public PrintDefaultCystalOrPrintOtherCystal As Integer
    End Class

    ''' <summary>
    ''' Status builds these by pairing each Value with its Text by position.
    ''' </summary>
    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    ''' <summary>
    ''' ToShopList fills ProductLevelID from an InventoryID column and ProductLevelName from an
    ''' InventoryName column, so every Shop_Data built here holds an inventory.
    ''' </summary>
    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String
    End Class

    ''' <summary>
    ''' One row of the ipconnection table, as GetIPConnection reads it.
    ''' </summary>
    Public Class IPConnection_Data
        Public IPConnection As String
        Public DatabaseName As String
    End Class

    ''' <summary>
    ''' Value -1 marks the "--" item that starts every list from DropDownListDate.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Value As Integer
        Public Text As String
    End Class

    Public Class Staff_Data
        Public StaffFirstName As String
        Public StaffLastName As String
    End Class

    Public Class Documents

        'The button sends one post only: it is disabled once pressed
        Public Shared Sub ClickOnceButton(ByVal page As Page, ByVal button As HtmlButton)
            ' Setting the attribute replaces any onclick handler the button already had.
            button.Attributes("onclick") = "this.disabled=true;"
        End Sub

        '1: a branch reaches HQ through the stored IP connection
        Public Shared Function CheckRequestOnlineMode(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal documentTypeID As Integer) As Integer
            ' ExecuteScalar gives Nothing when no documenttype row matches and DBNull when the
            ' column is null. Both come back as 0, so an unknown type counts as not online.
            Dim value As Object = objDB.GetValue(objCnn, "SELECT RequestOnlineMode FROM documenttype WHERE DocumentTypeID = @p0", documentTypeID)
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            Return CInt(value)
        End Function

        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            Dim names As String()
            ' Any langID other than 2 gets the English names.
            If langID = 2 Then
                names = {"ใหม่", "กำลังทำงาน", "อนุมัติแล้ว", "ยกเลิก"}
            Else
                names = {"New", "Working", "Approved", "Cancelled"}
            End If
            ' These codes are the DocumentStatus values the document module writes, so a filter
            ' built from this list matches stored rows. Names and values are paired by index, so
            ' both arrays must keep four entries in the same order.
            Dim values As Integer() = {0, 1, 2, 99}
            Dim result As New List(Of ListItem_Data)
            For i As Integer = 0 To values.Length - 1
                result.Add(New ListItem_Data With {.Value = values(i), .Text = names(i)})
            Next
            Return result
        End Function

    End Class

    Public Class Shops

        Public Shared Function InventoryDefault(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef shopData As List(Of Shop_Data), ByRef resultText As String) As Boolean
            ' Only rows flagged IsDefault = 1 count. A role with several defaults returns all of
            ' them.
            shopData = ToShopList(objDB.List(objCnn, "SELECT i.InventoryID, i.InventoryName FROM staffroleinventory r INNER JOIN inventory i ON i.InventoryID = r.InventoryID WHERE r.StaffRoleID = @p0 AND r.IsDefault = 1", staffRoleID))
            ' resultText is set only on failure. On success the caller's text stays as it was.
            If shopData.Count = 0 Then resultText = "No default inventory for this staff role"
            Return shopData.Count > 0
        End Function

        Public Shared Function GetPropertyValue(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As PropertyValue_Data
            Dim data As New PropertyValue_Data
            Dim value As Object = objDB.ProgramProperty(objCnn, "PrintDefaultCystalOrPrintOtherCystal")
            ' IsNumeric rejects Nothing and DBNull, so a missing setting leaves the field at 0.
            If IsNumeric(value) Then data.PrintDefaultCystalOrPrintOtherCystal = CInt(value)
            Return data
        End Function

        Public Shared Function GetIPConnection(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal connectionID As Integer, ByRef resultText As String) As List(Of IPConnection_Data)
            Dim result As New List(Of IPConnection_Data)
            ' Rows keep whatever order the server returns, since the query has no ORDER BY.
            For Each row As DataRow In objDB.List(objCnn, "SELECT IPConnection, DatabaseName FROM ipconnection WHERE ConnectionID = @p0", connectionID).Rows
                result.Add(New IPConnection_Data With {.IPConnection = row("IPConnection"), .DatabaseName = row("DatabaseName")})
            Next
            ' The empty list is still returned, so callers can test either its count or
            ' resultText.
            If result.Count = 0 Then resultText = "No HQ connection"
            Return result
        End Function

        'A real ICMP ping: False where the host does not answer
        Public Shared Function PingHost(ByVal host As String) As Boolean
            Try
                Using objPing As New Ping
                    ' Send waits at most 2000 ms. A timeout gives a status other than Success and
                    ' so returns False.
                    Return objPing.Send(host, 2000).Status = IPStatus.Success
                End Using
            Catch ex As Exception
                ' Send throws on a host name that cannot be resolved or a null host, and those
                ' also come back as unreachable.
                Return False
            End Try
        End Function

        'The inventories the staff role works in; the inventory itself where the role has none
        Public Shared Function GetInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Ordered by InventoryID, so the first entry has the lowest ID.
            Dim result As List(Of Shop_Data) = ToShopList(objDB.List(objCnn, "SELECT i.InventoryID, i.InventoryName FROM staffroleinventory r INNER JOIN inventory i ON i.InventoryID = r.InventoryID WHERE r.StaffRoleID = @p0 ORDER BY i.InventoryID", staffRoleID))
            ' Example: a role with no staffroleinventory rows and invID 7 gets only inventory 7.
            ' If inventory 7 does not exist either, the list is empty.
            If result.Count = 0 Then result = ToShopList(objDB.List(objCnn, "SELECT InventoryID, InventoryName FROM inventory WHERE InventoryID = @p0", invID))
            Return result
        End Function

        'Every other inventory
        Public Shared Function GetToInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromInvID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Only the source inventory is left out, and rows come ordered by InventoryID.
            Return ToShopList(objDB.List(objCnn, "SELECT InventoryID, InventoryName FROM inventory WHERE InventoryID <> @p0 ORDER BY InventoryID", fromInvID))
        End Function

        Private Shared Function ToShopList(ByVal table As DataTable) As List(Of Shop_Data)
            Dim result As New List(Of Shop_Data)
            For Each row As DataRow In table.Rows
                ' The query passed in must return columns named InventoryID and InventoryName.
                result.Add(New Shop_Data With {.ProductLevelID = row("InventoryID"), .ProductLevelName = row("InventoryName")})
            Next
            Return result
        End Function

        'Each list starts with the item -1 for "no date"
        Public Class DropDownListDate

            ''' <summary>
            ''' Value holds the calendar year and Text the shown one. Example: with yearsBack 1,
            ''' yearsAhead 1 and the current year Y, the items are --, Y-1, Y, Y+1. Under langID 2
            ''' each Text is 543 higher while the Values stay the same.
            ''' </summary>
            Public Shared Function Year(ByVal langID As Integer, ByVal yearsBack As Integer, ByVal yearsAhead As Integer) As List(Of DropDownListDate_Data)
                Dim result As List(Of DropDownListDate_Data) = NoDate()
                ' Both bounds are inclusive, so yearsBack + yearsAhead + 1 years follow the "--"
                ' item. If that sum is negative, the loop never runs and only "--" is returned.
                For y As Integer = Now.Year - yearsBack To Now.Year + yearsAhead
                    result.Add(New DropDownListDate_Data With {.Value = y, .Text = If(langID = 2, y + 543, y).ToString()})
                Next
                Return result
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                ' The invariant MonthNames array has 13 entries, the last one empty, and only the
                ' first 12 are read below.
                Dim names As String() = CultureInfo.InvariantCulture.DateTimeFormat.MonthNames
                If langID = 2 Then names = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"}
                Dim result As List(Of DropDownListDate_Data) = NoDate()
                ' Value m runs from 1 to 12 while the name array is 0-based, hence m - 1.
                For m As Integer = 1 To 12
                    result.Add(New DropDownListDate_Data With {.Value = m, .Text = names(m - 1)})
                Next
                Return result
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim result As List(Of DropDownListDate_Data) = NoDate()
                ' The list does not depend on any month, so it always offers 31 days.
                For d As Integer = 1 To 31
                    result.Add(New DropDownListDate_Data With {.Value = d, .Text = d.ToString()})
                Next
                Return result
            End Function

            Private Shared Function NoDate() As List(Of DropDownListDate_Data)
                ' A new list and a new item are made on each call, so lists handed out never share
                ' items.
                Return New List(Of DropDownListDate_Data) From {New DropDownListDate_Data With {.Value = -1, .Text = "--"}}
            End Function

        End Class

    End Class

    Public Class Staffs

        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staffData As Staff_Data, ByRef resultText As String) As Boolean
            Dim table As DataTable = objDB.List(objCnn, "SELECT StaffFirstName, StaffLastName FROM staffs WHERE StaffID = @p0", staffID)
            ' With no staff row, resultText names the ID (for example "No staff 42") and staffData
            ' is left untouched.
            If table.Rows.Count = 0 Then
                resultText = "No staff " & staffID
                Return False
            End If
            ' staffData must already hold an object. Its fields are set here, but no new
            ' Staff_Data is created.
            staffData.StaffFirstName = table.Rows(0)("StaffFirstName")
            staffData.StaffLastName = table.Rows(0)("StaffLastName")
            Return True
        End Function

    End Class

    Public Class InventoryUtil

        Public Shared Function GetLangText(ByVal listLang As List(Of Language_Data), ByVal index As Integer, ByVal defaultText As String) As String
            ' index must not be negative. An index at or past Count gives defaultText, for example
            ' index 5 on a list of 3 texts. Lists from ListLangInfo are sorted by ItemID, so index
            ' is a position, not an ItemID.
            If index < listLang.Count Then Return listLang(index).Lang
            Return defaultText
        End Function

    End Class

End Namespace
