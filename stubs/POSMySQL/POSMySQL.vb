' Stand-in for the maker's POSMySQL library, which can't be had: only the members CostClass calls.
Imports System.Data
Imports MySql.Data.MySqlClient

Namespace POSControl
    Public Class CDBUtil
        Function List(ByVal sqlstr As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim rsResult As New DataTable
            Dim objAdapter As New MySqlDataAdapter(sqlstr, objCnn)
            objAdapter.Fill(rsResult)
            List = rsResult
        End Function

        Sub sqlExecute(ByVal sqlstr As String, ByVal objCnn As MySqlConnection)
            Dim objCmd As New MySqlCommand(sqlstr, objCnn)
            objCmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace

Namespace GlobalFunctions
    Public Class MyDateTime
        ' Now, as a SQL date-time literal to splice into SQL, in the style of CostClass's "{ d '...' }".
        ReadOnly Property CurrentDateTime() As String
            Get
                CurrentDateTime = "{ ts '" + Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) + "' }"
            End Get
        End Property
    End Class
End Namespace
