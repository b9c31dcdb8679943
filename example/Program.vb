' Does a back-office page's part for each CostClass job, on the database that COSTCLASS_DB names.
' Arguments: StaffRoleID Month Year [MaterialID:<id>=price MaterialUnit:<id>=UnitLargeID ...]
Imports System.Collections.Specialized
Imports System.Data
Imports MySql.Data.MySqlClient
Imports CostClassTelralix.pRoMiSeCosting

' The part of an ASP.NET request that UpdateMaterialCost reads: the posted form.
Public Class FormRequest
    Public Form As New NameValueCollection
End Class

Module Program
    Sub Main(ByVal args As String())
        ' Falls back to a local default when COSTCLASS_DB is unset. The one open connection is
        ' passed to every CostClass call below and is closed only at the end.
        Dim objCnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("COSTCLASS_DB"), "Server=127.0.0.1;Port=3307;Database=costclass;Uid=costclass;Pwd=costclass;SslMode=Disabled"))
        objCnn.Open()
        Dim objCost As New CostClass
        Dim StaffRoleID As Integer = CInt(args(0))
        ' Arguments come as role, month, year in that order, and StartDate is the first of that
        ' month: "2 3 2026" gives 1 March 2026. Too few or non-numeric arguments throw here.
        Dim StartDate As New Date(CInt(args(2)), CInt(args(1)), 1)
        Show("GetProductLevel(-1)", objCost.GetProductLevel(-1, objCnn), "ProductLevelID", "ProductLevelName")
        Show("GetProductLevelAccess(0, " + StaffRoleID.ToString + ")", objCost.GetProductLevelAccess(0, StaffRoleID, objCnn), "ProductLevelID", "ProductLevelName")
        Show("GetProductLevelAccess(-99, " + StaffRoleID.ToString + ")", objCost.GetProductLevelAccess(-99, StaffRoleID, objCnn), "ProductLevelID", "ProductLevelName")

        ' Passes -1 to add a group, as the tests show -1 adding with the next ID. The end is the
        ' first of the following month, so a December start rolls into January of the next year.
        objCost.AddUpdateCostGroup(-1, SqlDate(StartDate), SqlDate(StartDate.AddMonths(1)), 1, objCnn)
        Dim rsGroups As DataTable = objCost.MaterialCostGroup(0, objCnn)
        Show("MaterialCostGroup(0)", rsGroups, "MaterialCostGroupID", "DateRangeString")
        ' The add takes the largest ID plus one, so the largest ID here is the group just made.
        Dim NewCostGroupID As Integer = rsGroups.Compute("Max(MaterialCostGroupID)", "")

        Dim objRequest As New FormRequest
        objRequest.Form("MaterialCostGroupIDUpdate") = NewCostGroupID.ToString
        For i As Integer = 3 To args.Length - 1
            ' Splits at the first "=" only, so "MaterialID:100=1,250.50" gives field
            ' "MaterialID:100" and value "1,250.50". An argument with no "=" has no second element
            ' and throws on the next line.
            Dim arrField As String() = args(i).Split("=", 2)
            objRequest.Form(arrField(0)) = arrField(1)
        Next
        objCost.UpdateMaterialCost(objRequest, objCnn)
        Show("SetMaterialCost(" + NewCostGroupID.ToString + ")", objCost.SetMaterialCost(NewCostGroupID, 0, 0, 0, "", "", objCnn), "MaterialCode", "MaterialName", "MaterialPrice", "UnitLargeName")

        objCost.MaterialStdCost("MaterialStdCostExample", StartDate.Month, StartDate.Year, 0, objCnn)
        Show("MaterialStdCost", New POSMySQL.POSControl.CDBUtil().List("select * from MaterialStdCostExample", objCnn), "MaterialID", "TotalPrice", "TotalAmount", "BeginningPricePerUnit", "BeginningAmount")
        objCnn.Close()
    End Sub

    Function SqlDate(ByVal Value As Date) As String
        ' Always day 1 with an unpadded month, as an ODBC date escape: March 2026 becomes { d
        ' '2026-3-1' }.
        SqlDate = "{ d '" + Value.Year.ToString + "-" + Value.Month.ToString + "-1' }"
    End Function

    Sub Show(ByVal Title As String, ByVal rsResult As DataTable, ByVal ParamArray Columns As String())
        Console.WriteLine(Title)
        For Each rsRow As DataRow In rsResult.Rows
            ' A column that is not in the table throws, and DBNull prints as empty text.
            Console.WriteLine("  " + String.Join(" | ", Columns.Select(Function(c) rsRow(c).ToString)))
        Next
    End Sub
End Module
