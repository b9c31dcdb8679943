Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL

Public Class CostClass
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime

    ''' <summary>
    ''' Lists the product levels a staff role may see, excluding IDs 1 and below. ProductLevelID
    ''' only chooses the branch and never filters by itself. -99 selects levels with IsInv=1, and
    ''' any other value selects levels with IsShop=1. Role 1 gets every matching level. Other roles
    ''' are narrowed by a join: StaffRoleAccessInventory for the IsInv branch and StaffAccess for
    ''' the IsShop branch.
    ''' </summary>
    Function GetProductLevelAccess(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlstr As String
        If StaffRoleID = 1 Then
            If ProductLevelID = -99 Then
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        Else
            If ProductLevelID = -99 Then
                sqlstr = "SELECT * FROM ProductLevel a, StaffRoleAccessInventory b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsInv=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" + StaffRoleID.ToString + " ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                sqlstr = "SELECT * FROM ProductLevel a, StaffAccess b WHERE a.ProductLevelID=b.ProductLevelID AND a.Deleted=0 AND a.IsShop=1 AND a.ProductLevelID > 1 AND b.StaffRoleID=" + StaffRoleID.ToString + " ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        End If
        GetProductLevelAccess = objDB.List(sqlstr, objCnn)
    End Function

    ''' <summary>
    ''' Rebuilds TableName as a per-material cost sheet for the selected month, with the previous
    ''' month's cost as the beginning value. The return value is not a status: it is the SQL that
    ''' was run, joined with "&lt;br&gt;".
    ''' </summary>
    Function MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim TestResult As String = ""
        Dim rsThisMonth As DataTable
        Dim CurMonthCostGroupID As Integer
        Dim CurDate As String
        Dim LastMonth As Integer
        Dim LastMonthYear As Integer
        Dim LastDate As String
        Dim rsLastMonth As DataTable
        Dim LastMonthCostGroupID As Integer
        Dim sqlstr As String
        '========Step 1:Setup the Cost Group
        CurDate = "{ d '" + SelYear.ToString + "-" + SelMonth.ToString + "-1' }"
        ' January rolls back to December of the prior year. For example, SelMonth 1 with SelYear Y
        ' gives LastMonth 12 and LastMonthYear Y-1, while SelMonth 5 gives 4 in the same year.
        If SelMonth = 1 Then
            LastMonth = 12
            LastMonthYear = SelYear - 1
        Else
            LastMonth = SelMonth - 1
            LastMonthYear = SelYear
        End If

        LastDate = "{ d '" + LastMonthYear.ToString + "-" + LastMonth.ToString + "-1' }"
        ' A group covers a month when StartDate <= day 1 < EndDate, so EndDate is exclusive. If
        ' several groups overlap, the one with the earliest StartDate wins at row 0.
        sqlstr = "select * from MaterialCostGroup where StartDate <= " + CurDate + " AND EndDate > " + CurDate + " order by StartDate"
        TestResult = TestResult + "<br>" + sqlstr
        rsThisMonth = objDB.List(sqlstr, objCnn)

        sqlstr = "select * from MaterialCostGroup where StartDate <= " + LastDate + " AND EndDate > " + LastDate + " order by StartDate"
        TestResult = TestResult + "<br>" + sqlstr
        rsLastMonth = objDB.List(sqlstr, objCnn)

        ' ID 0 remains when no group covers the month. The joins below then match no cost rows,
        ' and every material falls back to price 0 and amount 1.
        CurMonthCostGroupID = 0
        LastMonthCostGroupID = 0
        If rsThisMonth.Rows.Count > 0 Then
            CurMonthCostGroupID = rsThisMonth.Rows(0)("MaterialCostGroupID")
        End If
        If rsLastMonth.Rows.Count > 0 Then
            LastMonthCostGroupID = rsLastMonth.Rows(0)("MaterialCostGroupID")
        End If
        '=======Step 3:Create the result
        objDB.sqlExecute("Drop Table If Exists " + TableName, objCnn)
        objDB.sqlExecute("create table if not exists " + TableName + " (MaterialID int, TotalPrice decimal(18,4), TotalAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), BeginningAmount decimal(18,4), PricePerUnit decimal(18,4), RecTotalPrice decimal(18,4), RecTotalAmount decimal(18,4), PRIMARY KEY (MaterialID))", objCnn)
        ' The insert has no column list, so the select order must match the CREATE order exactly.
        ' The literal 1 fills PricePerUnit. The current group's price and ratio fill both Total*
        ' and RecTotal*, and the last month's values fill Beginning*.
        sqlstr = " select a.MaterialID,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS TotalPrice ,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS TotalAmount,IF(c.MaterialPrice is NULL,0,c.MaterialPrice) AS BeginningPricePerUnit,IF(c.UnitSmallRatio is NULL,1,c.UnitSmallRatio) As BeginningAmount,1,IF(b.MaterialPrice is NULL,0,b.MaterialPrice) AS RecTotalPrice,IF(b.UnitSmallRatio is NULL,1,b.UnitSmallRatio) AS RecTotalAmount from Materials a left outer join MaterialCostTable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" + CurMonthCostGroupID.ToString + " left outer join MaterialCostTable c ON a.MaterialID=c.MaterialID AND c.MaterialCostGroupID=" + LastMonthCostGroupID.ToString
        objDB.sqlExecute("insert into " + TableName + sqlstr, objCnn)
        TestResult = TestResult + "<br>" + sqlstr
        MaterialStdCost = TestResult
    End Function

    Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim sqlstr As String
        ' A value of 0 lists all non-deleted levels above ID 1.
        If ProductLevelID = 0 Or IsNumeric(ProductLevelID) = False Then
            sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
        Else
            ' The negative codes each pick a fixed filter. -1 lists all non-deleted levels, -99
            ' lists IsInv levels, -999 lists IsShop levels above ID 1, and -9999 lists all IsShop
            ' levels. Any other value is treated as a single ProductLevelID.
            If ProductLevelID = -1 Then
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -99 Then
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsInv=1 ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -999 Then
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 AND ProductLevelID > 1 ORDER BY ProductLevelOrder,ProductLevelName"
            ElseIf ProductLevelID = -9999 Then
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND IsShop=1 ORDER BY ProductLevelOrder,ProductLevelName"
            Else
                sqlstr = "SELECT * FROM ProductLevel WHERE Deleted=0 AND ProductLevelID=" + ProductLevelID.ToString + " ORDER BY ProductLevelOrder,ProductLevelName"
            End If
        End If
        GetProductLevel = objDB.List(sqlstr, objCnn)
    End Function

    Function MaterialCostGroup(ByVal MaterialCostGroupID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim whereStr As String
        ' Any ID of 0 or less leaves whereStr empty, so every group is listed. The constant "0=0"
        ' lets the optional condition be appended with AND.
        If MaterialCostGroupID > 0 And IsNumeric(MaterialCostGroupID) = True Then
            whereStr = whereStr + " AND MaterialCostGroupID=" + MaterialCostGroupID.ToString
        End If
        ' EndDate is exclusive, so end month and year are taken from the day before it. For
        ' example, a group starting on day 1 of month 1 and ending on day 1 of month 4 of year Y
        ' yields DateRangeString " 1/Y - 3/Y", with a leading space.
        Dim sqlstr As String = "select MaterialCostGroupID,StartDate,EndDate,MONTH(StartDate) AS StartMonth, YEAR(StartDate) AS StartYear, MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndMonth, YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY)) AS EndYear, CAST(CONCAT(' ',MONTH(StartDate),'/',YEAR(StartDate),' - ',MONTH(DATE_SUB(EndDate,INTERVAL 1 DAY)),'/',YEAR(DATE_SUB(EndDate,INTERVAL 1 DAY))) AS CHAR) AS DateRangeString from MaterialCostGroup where 0=0 " + whereStr + " order by StartDate,EndDate"
        MaterialCostGroup = objDB.List(sqlstr, objCnn)
    End Function

    ''' <summary>
    ''' Returns materials with their group and department, plus any cost row from the given cost
    ''' group. Materials without a cost row still appear, with null MaterialPrice, SelectUnitLargeID
    ''' and UnitLargeName. Each filter at or below 0, or blank, is skipped.
    ''' </summary>
    Function SetMaterialCost(ByVal MaterialCostGroupID As Integer, ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As DataTable
        ' OrderParam is placed after ORDER BY as given, so callers pass column expressions such as
        ' "a.MaterialName DESC".
        If Trim(OrderParam) = "" Then OrderParam = " a.MaterialCode"
        Dim whereStr As String
        If MaterialID > 0 And IsNumeric(MaterialID) = True Then
            whereStr = whereStr + " AND a.MaterialID=" + MaterialID.ToString
        End If
        If Trim(Keywords) <> "" Then
            ' Backslashes and single quotes are doubled so the keyword stays inside the quoted
            ' LIKE pattern.
            Dim SafeKeywords As String = Replace(Replace(Keywords, "\", "\\"), "'", "''")
            whereStr = whereStr + " AND (a.MaterialCode LIKE '%" + SafeKeywords + "%' OR a.MaterialName LIKE '%" + SafeKeywords + "%')"
        End If
        If MaterialGroupID > 0 Then
            whereStr = whereStr + " AND mg.MaterialGroupID=" + MaterialGroupID.ToString
        End If
        If MaterialDeptID > 0 Then
            whereStr = whereStr + " AND md.MaterialDeptID=" + MaterialDeptID.ToString
        End If
        Dim sqlstr As String = "select mg.*,md.*,a.*,b.SelectUnitLargeID,b.MaterialPrice,ul.UnitLargeName from materialgroup mg, materialdept md, materials a left outer join materialcosttable b ON a.MaterialID=b.MaterialID AND b.MaterialCostGroupID=" + MaterialCostGroupID.ToString + " left outer join UnitLarge ul ON b.SelectUnitLargeID=ul.UnitLargeID where mg.materialgroupid=md.materialgroupid and md.materialdeptid=a.materialdeptid and mg.deleted=0 and md.deleted=0 and a.deleted=0 " + whereStr + " order by " + OrderParam
        SetMaterialCost = objDB.List(sqlstr, objCnn)
    End Function

    ''' <summary>
    ''' Reads posted form fields named "MaterialID:&lt;id&gt;", holding a price, and
    ''' "MaterialUnit:&lt;id&gt;", holding a UnitLarge ID, together with
    ''' "MaterialCostGroupIDUpdate". It then upserts one MaterialCostTable row per material into
    ''' that group. It returns the executed SQL joined with "&lt;br&gt;".
    ''' </summary>
    Function UpdateMaterialCost(ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim requestSet As System.Collections.Specialized.NameValueCollection = Request.Form
        Dim strEach As String
        Dim FieldName As String
        Dim arrCtrAndId As String()
        Dim TestResult As String = "Test Result<br>"
        For Each FieldName In requestSet.AllKeys
            ' Only keys containing exactly one colon split into two parts. All other form fields
            ' are ignored.
            arrCtrAndId = FieldName.Split(":")
            If arrCtrAndId.Length = 2 Then
                ' A material is skipped unless its ID, its price and the group ID are all numeric.
                ' It is also skipped if its MaterialUnit field is missing or non-numeric.
                If arrCtrAndId(0) = "MaterialID" And IsNumeric(arrCtrAndId(1)) And IsNumeric(Request.Form(FieldName)) And IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
                    Dim rsAlreadyHave As DataTable
                    rsAlreadyHave = objDB.List("select MaterialID from MaterialCostTable where MaterialID=" + arrCtrAndId(1) + " AND MaterialCostGroupID=" + Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
                    Dim UnitIDName As String
                    UnitIDName = "MaterialUnit:" + arrCtrAndId(1)
                    If IsNumeric(Request.Form(UnitIDName)) Then
                        Dim rsUnitRatio As DataTable
                        ' Rows(0) below requires at least one UnitRatio row for the chosen large
                        ' unit. Its UnitSmallID and UnitSmallRatio are copied into the cost row,
                        ' and MaterialStdCost later reads that ratio as the amount.
                        rsUnitRatio = objDB.List("SELECT * FROM UnitRatio WHERE UnitLargeID=" + Request.Form(UnitIDName), objCnn)
                        ' Whether an existing (MaterialID, MaterialCostGroupID) row was found
                        ' decides between insert and update, so repeated posts do not add
                        ' duplicates through this path.
                        If rsAlreadyHave.Rows.Count = 0 Then
                            ' Thousands separators are stripped from the price, so "1,250.50" is
                            ' stored as 1250.50.
                            strEach = "insert into MaterialCostTable (MaterialCostGroupID,MaterialID,SelectUnitLargeID,MaterialPrice,UnitSmallID,UnitSmallRatio) values (" + Request.Form("MaterialCostGroupIDUpdate").ToString + "," + arrCtrAndId(1) + "," + Request.Form(UnitIDName) + "," + Replace(Request.Form(FieldName), ",", "") + "," + rsUnitRatio.Rows(0)("UnitSmallID").ToString + "," + rsUnitRatio.Rows(0)("UnitSmallRatio").ToString + ")"
                            objDB.sqlExecute(strEach, objCnn)
                        Else
                            strEach = "update MaterialCostTable set MaterialPrice=" + Replace(Request.Form(FieldName), ",", "") + ",SelectUnitLargeID=" + Request.Form(UnitIDName) + ",UnitSmallID=" + rsUnitRatio.Rows(0)("UnitSmallID").ToString + ",UnitSmallRatio=" + rsUnitRatio.Rows(0)("UnitSmallRatio").ToString + " where MaterialID=" + arrCtrAndId(1) + " AND MaterialCostGroupID=" + Request.Form("MaterialCostGroupIDUpdate").ToString
                            objDB.sqlExecute(strEach, objCnn)
                        End If
                        TestResult = TestResult + "<br>" + strEach
                    End If
                End If
            End If
        Next
        ' The group's UpdateDate is stamped whenever the group ID is numeric, even if no material
        ' row changed. The CurrentDateTime string goes into the SQL unquoted.
        If IsNumeric(Request.Form("MaterialCostGroupIDUpdate")) Then
            Dim UpdateDate As String = DateTimeUtil.CurrentDateTime
            objDB.sqlExecute("update MaterialCostGroup set UpdateDate=" + UpdateDate + " where MaterialCostGroupID=" + Request.Form("MaterialCostGroupIDUpdate").ToString, objCnn)
        End If
        UpdateMaterialCost = TestResult
    End Function

    ''' <summary>
    ''' Creates a cost group when MaterialCostGroupID is -1 and otherwise updates that group.
    ''' StartDate and EndDate are placed in the SQL verbatim, so they must already be SQL date
    ''' expressions. If either is blank, nothing is written, yet "Success" is still returned.
    ''' </summary>
    Function AddUpdateCostGroup(ByVal MaterialCostGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal StaffID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim NewCostGroupID As Integer
        Dim CurrentDateTime As String = DateTimeUtil.CurrentDateTime
        If Trim(StartDate) <> "" And Trim(EndDate) <> "" Then
            If MaterialCostGroupID = -1 Then
                ' The new ID is the current maximum plus 1. On an empty table, MAX gives a null
                ' that is not numeric, so the first group gets ID 1.
                Dim rsResult As DataTable = objDB.List("select Max(MaterialCostGroupID) AS MaxID from MaterialCostGroup", objCnn)
                If IsNumeric(rsResult.Rows(0)("MaxID")) Then
                    NewCostGroupID = rsResult.Rows(0)("MaxID") + 1
                Else
                    NewCostGroupID = 1
                End If
                objDB.sqlExecute("insert into MaterialCostGroup (MaterialCostGroupID,StartDate,EndDate,InsertStaffID,UpdateStaffID,InsertDate,UpdateDate) values (" + NewCostGroupID.ToString + "," + StartDate + "," + EndDate + "," + StaffID.ToString + "," + StaffID.ToString + "," + CurrentDateTime + "," + CurrentDateTime + ")", objCnn)
            Else
                objDB.sqlExecute("update MaterialCostGroup set StartDate=" + StartDate + ",EndDate=" + EndDate + ",UpdateStaffID=" + StaffID.ToString + ",UpdateDate=" + CurrentDateTime + " where MaterialCostGroupID=" + MaterialCostGroupID.ToString, objCnn)
            End If
        End If
        AddUpdateCostGroup = "Success"
    End Function

End Class
