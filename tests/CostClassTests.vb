Imports System.Collections.Specialized
Imports System.Data
Imports MySql.Data.MySqlClient
Imports CostClassTelralix.pRoMiSeCosting
Imports Xunit

' All tests share one database: none may run beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts on a freshly loaded schema in the database that COSTCLASS_DB names.
Public MustInherit Class DbTest
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own connection.
    ''' </summary>
    Protected objCnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("COSTCLASS_DB"), "Server=127.0.0.1;Port=3307;Database=costclass;Uid=costclass;Pwd=costclass;SslMode=Disabled"))
    Protected objCost As New CostClass

    Sub New()
        objCnn.Open()
        ' The whole file goes through one ExecuteNonQuery, so it may hold several statements. The
        ' base constructor runs before the subclass constructors, so the schema is loaded before
        ' their fixture rows go in.
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        objCnn.Close()
    End Sub

    Protected Sub Exec(ByVal sqlstr As String, ByVal ParamArray Values As Object())
        Dim objCmd As New MySqlCommand(sqlstr, objCnn)
        For i As Integer = 0 To Values.Length - 1
            ' Values bind in order as @p0, @p1, ..., which is the naming the SQL passed in must
            ' use.
            objCmd.Parameters.AddWithValue("@p" + i.ToString, Values(i))
        Next
        objCmd.ExecuteNonQuery()
    End Sub

    ' Inserts one row with a value for each column of the table, in the schema's order.
    Protected Sub Add(ByVal TableName As String, ByVal ParamArray Values As Object())
        ' Add("StaffAccess", 2, 5) runs "insert into StaffAccess values (@p0,@p1)". The table name
        ' is spliced into the SQL, and only the values are bound as parameters.
        Exec("insert into " + TableName + " values (" + String.Join(",", Values.Select(Function(v, i) "@p" + i.ToString)) + ")", Values)
    End Sub

    Protected Function Rows(ByVal sqlstr As String) As DataTable
        Rows = New POSMySQL.POSControl.CDBUtil().List(sqlstr, objCnn)
    End Function

    Protected Shared Function Ids(ByVal rsResult As DataTable, ByVal ColumnName As String) As String
        ' Joins values in row order, so an assertion checks both which rows came back and their
        ' order. An empty table gives "".
        Ids = String.Join(",", rsResult.Rows.Cast(Of DataRow).Select(Function(r) r(ColumnName).ToString))
    End Function
End Class

Public Class ProductLevelTests
    Inherits DbTest

    Sub New()
        ' ID, name, order, IsInv, IsShop, Deleted
        Add("ProductLevel", 1, "Head", 0, 1, 1, 0)
        Add("ProductLevel", 2, "Shop B", 2, 0, 1, 0)
        Add("ProductLevel", 3, "Shop A", 2, 0, 1, 0)
        Add("ProductLevel", 4, "Store", 1, 1, 0, 0)
        Add("ProductLevel", 5, "Gone", 0, 1, 1, 1)
        Add("ProductLevel", 6, "Store 2", 3, 1, 0, 0)
        ' StaffAccess and StaffRoleAccessInventory rows pair a role with a level. Role 2 is
        ' granted level 2 and the deleted level 5.
        Add("StaffAccess", 2, 2)
        Add("StaffAccess", 2, 5)
        Add("StaffAccess", 3, 3)
        Add("StaffRoleAccessInventory", 2, 1)
        Add("StaffRoleAccessInventory", 2, 6)
        Add("StaffRoleAccessInventory", 3, 4)
    End Sub

    ''' <summary>
    ''' Ordering is by the order column, then by name: 4 (order 1), then 3 "Shop A" before 2 "Shop
    ''' B" (both order 2), then 6 (order 3). -99 picks the inventory levels 1, 4 and 6, and -9999
    ''' picks the shop levels 1, 3 and 2. A positive ID picks that level, and the deleted level 5
    ''' gives nothing.
    ''' </summary>
    <Theory>
    <InlineData(0, "4,3,2,6")>
    <InlineData(-1, "1,4,3,2,6")>
    <InlineData(-99, "1,4,6")>
    <InlineData(-999, "3,2")>
    <InlineData(-9999, "1,3,2")>
    <InlineData(3, "3")>
    <InlineData(5, "")>
    Sub GetProductLevelFiltersByCodeAndLeavesOutDeleted(ByVal ProductLevelID As Integer, ByVal Expected As String)
        Assert.Equal(Expected, Ids(objCost.GetProductLevel(ProductLevelID, objCnn), "ProductLevelID"))
    End Sub

    ''' <summary>
    ''' Role 1 has no grants yet sees every shop (3,2) or inventory (4,6) level. Role 2's grants of
    ''' 2 and 5 reduce to 2 because 5 is deleted. Its inventory grants of 1 and 6 reduce to 6,
    ''' matching role 1's list, which also leaves out level 1.
    ''' </summary>
    <Theory>
    <InlineData(0, 1, "3,2")>
    <InlineData(-99, 1, "4,6")>
    <InlineData(0, 2, "2")>
    <InlineData(-99, 2, "6")>
    Sub GetProductLevelAccessGivesRoleOneAllAndOthersTheirGrants(ByVal ProductLevelID As Integer, ByVal StaffRoleID As Integer, ByVal Expected As String)
        Assert.Equal(Expected, Ids(objCost.GetProductLevelAccess(ProductLevelID, StaffRoleID, objCnn), "ProductLevelID"))
    End Sub
End Class

Public Class CostGroupTests
    Inherits DbTest

    <Fact>
    Sub AddUpdateCostGroupAddsWithNextIdAndChangesInPlace()
        ' An add into the empty table is expected to return "Success" and take ID 1.
        Assert.Equal("Success", objCost.AddUpdateCostGroup(-1, "{ d '2026-12-1' }", "{ d '2027-1-1' }", 7, objCnn))
        ' A direct insert of ID 5 makes the next add expect 6. This shows the new ID is the
        ' largest plus one, not the row count plus one, which would be 3.
        Add("MaterialCostGroup", 5, "2026-1-1", "2026-2-1", 1, 1, Nothing, Nothing)
        objCost.AddUpdateCostGroup(-1, "{ d '2027-1-1' }", "{ d '2027-2-1' }", 8, objCnn)
        ' The update of ID 1 keeps InsertStaffID 7 from the add, sets UpdateStaffID 9, and stamps
        ' UpdateDate.
        objCost.AddUpdateCostGroup(1, "{ d '2026-11-1' }", "{ d '2027-1-1' }", 9, objCnn)
        Dim rsResult As DataTable = Rows("select * from MaterialCostGroup order by MaterialCostGroupID")
        Assert.Equal("1,5,6", Ids(rsResult, "MaterialCostGroupID"))
        Assert.Equal(New Date(2026, 11, 1), rsResult.Rows(0)("StartDate"))
        Assert.Equal(New Date(2027, 1, 1), rsResult.Rows(0)("EndDate"))
        Assert.Equal("7 9", rsResult.Rows(0)("InsertStaffID").ToString + " " + rsResult.Rows(0)("UpdateStaffID").ToString)
        ' Relies on the database clock and the test machine's clock agreeing to within a minute.
        Assert.InRange(CDate(rsResult.Rows(0)("UpdateDate")), Now.AddMinutes(-1), Now)
        Assert.Equal(New Date(2027, 2, 1), rsResult.Rows(2)("EndDate"))
    End Sub

    <Fact>
    Sub AddUpdateCostGroupWritesNothingForBlankDates()
        ' A start of " " is meant to write no row, and the empty end in the update below leaves
        ' row 1 as inserted.
        objCost.AddUpdateCostGroup(-1, " ", "{ d '2027-1-1' }", 7, objCnn)
        Add("MaterialCostGroup", 1, "2026-1-1", "2026-2-1", 1, 1, Nothing, Nothing)
        objCost.AddUpdateCostGroup(1, "{ d '2026-11-1' }", "", 7, objCnn)
        Dim rsResult As DataTable = Rows("select * from MaterialCostGroup")
        Assert.Equal("1", Ids(rsResult, "MaterialCostGroupID"))
        Assert.Equal(New Date(2026, 1, 1), rsResult.Rows(0)("StartDate"))
    End Sub

    <Fact>
    Sub MaterialCostGroupListsAllOrOneWithExclusiveEnd()
        ' Inserted out of order, so the listing below must sort them to 1,2.
        Add("MaterialCostGroup", 2, "2026-12-1", "2027-1-1", 1, 1, Nothing, Nothing)
        Add("MaterialCostGroup", 1, "2026-9-1", "2026-12-1", 1, 1, Nothing, Nothing)
        Dim rsResult As DataTable = objCost.MaterialCostGroup(0, objCnn)
        Assert.Equal("1,2", Ids(rsResult, "MaterialCostGroupID"))
        ' The end is exclusive, so an end of 2026-12-1 shows as 11/2026. The string has a leading
        ' space and an unpadded month.
        Assert.Equal(" 9/2026 - 11/2026", rsResult.Rows(0)("DateRangeString").ToString)
        Dim rsOne As DataRow = objCost.MaterialCostGroup(2, objCnn).Rows.Cast(Of DataRow).Single
        ' Group 2, running 2026-12-1 to 2027-1-1, gives end month 12 of 2026 in the separate
        ' fields too. The doubled space comes from the range string's leading space.
        Assert.Equal("12 2026 12 2026  12/2026 - 12/2026", String.Join(" ", {rsOne("StartMonth"), rsOne("StartYear"), rsOne("EndMonth"), rsOne("EndYear"), rsOne("DateRangeString")}))
    End Sub
End Class

' The shape of an ASP.NET request that UpdateMaterialCost reads: a Form of posted fields.
Public Class FormRequest
    ''' <summary>
    ''' UpdateMaterialCost reads only Form, so this copy has the same shape as the one in
    ''' Program.vb.
    ''' </summary>
    Public Form As New NameValueCollection
End Class

Public Class MaterialCostTests
    Inherits DbTest

    Sub New()
        ' Groups 1 and 3 live, 2 deleted; depts 10 and 13 in group 1, 11 deleted, 12 in group 2, 14 in group 3.
        Add("MaterialGroup", 1, 0)
        Add("MaterialGroup", 2, 1)
        Add("MaterialGroup", 3, 0)
        Add("MaterialDept", 10, 1, 0)
        Add("MaterialDept", 11, 1, 1)
        Add("MaterialDept", 12, 2, 0)
        Add("MaterialDept", 13, 1, 0)
        Add("MaterialDept", 14, 3, 0)
        ' With group 2 and dept 11 deleted and material 103 deleted, only materials 100, 101, 102
        ' and 106 should be listed.
        Add("Materials", 100, 10, "M100", "Flour", 0)
        Add("Materials", 101, 13, "M101", "Sugar", 0)
        Add("Materials", 102, 10, "M102", "Chef's salt", 0)
        Add("Materials", 103, 10, "M103", "Old", 1)
        Add("Materials", 104, 11, "M104", "In deleted dept", 0)
        Add("Materials", 105, 12, "M105", "In deleted group", 0)
        Add("Materials", 106, 14, "M106", "Oil", 0)
        Add("UnitLarge", 1, "Bag")
        Add("UnitLarge", 2, "Box")
        ' Each posted unit ID selects one of these rows, and the tests expect its second and third
        ' values to be copied into the cost row.
        Add("UnitRatio", 1, 50, 1000)
        Add("UnitRatio", 2, 51, 12)
    End Sub

    Private Sub Post(ByVal ParamArray Fields As String())
        Dim objRequest As New FormRequest
        ' Fields are taken as name/value pairs, so an odd count makes Fields(i + 1) throw.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            objRequest.Form(Fields(i)) = Fields(i + 1)
        Next
        objCost.UpdateMaterialCost(objRequest, objCnn)
    End Sub

    <Fact>
    Sub SetMaterialCostGivesPriceAndUnitOfThePeriod()
        Add("MaterialCostTable", 1, 100, 1, 25.5, 50, 1000)
        ' Group 2's price of 99 must not appear in the listing for group 1.
        Add("MaterialCostTable", 2, 100, 2, 99, 51, 12)
        Dim rsResult As DataTable = objCost.SetMaterialCost(1, 0, 0, 0, "", "", objCnn)
        Assert.Equal("100,101,102,106", Ids(rsResult, "MaterialID"))
        Assert.Equal("25.5000 Bag", rsResult.Rows(0)("MaterialPrice").ToString + " " + rsResult.Rows(0)("UnitLargeName").ToString)
        ' Material 101 has no price in group 1 yet is still listed, with a DBNull price.
        Assert.Equal(DBNull.Value, rsResult.Rows(1)("MaterialPrice"))
    End Sub

    ''' <summary>
    ''' Group 1 holds depts 10 and 13, hence 100,101,102. The keyword case "chef's" must match
    ''' "Chef's salt" despite the apostrophe and the lower case. Ordering by a.MaterialName gives
    ''' Chef's salt, Flour, Oil, Sugar, that is 102,100,106,101.
    ''' </summary>
    <Theory>
    <InlineData(1, 0, 0, "", "", "100,101,102")>
    <InlineData(3, 0, 0, "", "", "106")>
    <InlineData(0, 13, 0, "", "", "101")>
    <InlineData(0, 0, 102, "", "", "102")>
    <InlineData(0, 0, 0, "M101", "", "101")>
    <InlineData(0, 0, 0, "chef's", "", "102")>
    <InlineData(0, 0, 0, "", "a.MaterialName", "102,100,106,101")>
    Sub SetMaterialCostFiltersAndOrders(ByVal MaterialGroupID As Integer, ByVal MaterialDeptID As Integer, ByVal MaterialID As Integer, ByVal Keywords As String, ByVal OrderParam As String, ByVal Expected As String)
        Assert.Equal(Expected, Ids(objCost.SetMaterialCost(1, MaterialGroupID, MaterialDeptID, MaterialID, Keywords, OrderParam, objCnn), "MaterialID"))
    End Sub

    <Fact>
    Sub UpdateMaterialCostSavesPriceWithUnitRatioAndStampsPeriod()
        Add("MaterialCostGroup", 1, "2026-12-1", "2027-1-1", 1, 1, Nothing, Nothing)
        ' "1,250.50" with a thousands separator is expected to be saved as 1250.5, and unit 1's
        ' ratio values 50 and 1000 are copied in. The group's UpdateDate is expected to be
        ' stamped.
        Post("MaterialCostGroupIDUpdate", "1", "MaterialID:100", "1,250.50", "MaterialUnit:100", "1")
        Assert.Equal("1 100 1 1250.5000 50 1000.0000", String.Join(" ", Rows("select * from MaterialCostTable").Rows(0).ItemArray))
        Assert.NotEqual(DBNull.Value, Rows("select UpdateDate from MaterialCostGroup").Rows(0)(0))
    End Sub

    <Fact>
    Sub UpdateMaterialCostUpdatesExistingRowAndSkipsNonNumeric()
        Post("MaterialCostGroupIDUpdate", "1", "MaterialID:100", "5", "MaterialUnit:100", "1")
        ' The second post overwrites material 100's row with price 7 and unit 2's values 51 and
        ' 12. Material 101 (price "abc") and material 102 (unit "x") write nothing, so one row
        ' remains.
        Post("MaterialCostGroupIDUpdate", "1", "MaterialID:100", "7", "MaterialUnit:100", "2", "MaterialID:101", "abc", "MaterialUnit:101", "1", "MaterialID:102", "3", "MaterialUnit:102", "x")
        Assert.Equal("1 100 2 7.0000 51 12.0000", String.Join(" ", Rows("select * from MaterialCostTable").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
    End Sub

    <Fact>
    Sub MaterialStdCostTakesThisAndLastMonthsPeriods()
        StdCostPeriods()
        objCost.MaterialStdCost("StdCostTest", 2, 2026, 0, objCnn)
        ' February 2026 takes group 3 (30, 300) as the totals and January's group 2 (20, 200) as
        ' the beginning values. Material 101 has no price rows and gets prices of 0 and amounts of
        ' 1.
        Assert.Equal({"100 30.0000 300.0000 20.0000 200.0000", "101 0.0000 1.0000 0.0000 1.0000"}, StdCostRows())
    End Sub

    <Fact>
    Sub MaterialStdCostInJanuaryReadsDecemberAndRebuildsTable()
        StdCostPeriods()
        objCost.MaterialStdCost("StdCostTest", 2, 2026, 0, objCnn)
        ' Reusing the table name must rebuild the table rather than append. January reads group 2
        ' (20, 200) and December 2025's group 1 (10, 100) across the year boundary.
        objCost.MaterialStdCost("StdCostTest", 1, 2026, 0, objCnn)
        Assert.Equal("100 20.0000 200.0000 10.0000 100.0000", StdCostRows()(0))
    End Sub

    ' Periods for 12/2025, 1/2026 and 2/2026, each with a price for material 100 only.
    Private Sub StdCostPeriods()
        ' Leaves only materials 100 and 101, so the result has exactly two rows.
        Exec("delete from Materials where MaterialID > 101")
        For i As Integer = 1 To 3
            ' Period i starts at December 2025 plus i-1 months and ends a month later: i=1 runs
            ' from 2025-12-1 to 2026-1-1, and i=3 from 2026-2-1 to 2026-3-1.
            Add("MaterialCostGroup", i, New Date(2025, 12, 1).AddMonths(i - 1), New Date(2025, 12, 1).AddMonths(i), 1, 1, Nothing, Nothing)
            ' Material 100 gets price i*10 and a last value of i*100, giving 10/100, 20/200 and
            ' 30/300.
            Add("MaterialCostTable", i, 100, 1, i * 10, 50, i * 100)
        Next
    End Sub

    Private Function StdCostRows() As String()
        ' Ordered by MaterialID so that rows compare by position in the expected array.
        StdCostRows = Rows("select MaterialID,TotalPrice,TotalAmount,BeginningPricePerUnit,BeginningAmount from StdCostTest order by MaterialID").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray
    End Function
End Class
