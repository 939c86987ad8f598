Imports System.Data.OleDb

' The plug-in's reading of Access databases (gINT projects) through OLE DB.
Partial Public Module AppSupport

    Private Function DbOpen(ByVal DbsFil As String) As OleDbConnection
        Dim DbsCon As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & DbsFil & ";Mode=Read")
        DbsCon.Open()
        Return DbsCon
    End Function

    ''' <summary>The names of the user tables of the database.</summary>
    Public Function DbGetTableList(ByVal DbsFil As String) As List(Of String)
        Using DbsCon As OleDbConnection = DbOpen(DbsFil)
            Return DbsCon.GetSchema("Tables").Rows.Cast(Of DataRow).Where(Function(r) CStr(r("TABLE_TYPE")) = "TABLE").Select(Function(r) CStr(r("TABLE_NAME"))).ToList
        End Using
    End Function

    ''' <summary>The field names of one table, in table order.</summary>
    Public Function DbGetFieldList(ByVal DbsFil As String, ByVal TblNam As String) As List(Of String)
        Return DbGetData(DbsFil, TblNam, " WHERE 1=0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList
    End Function

    ''' <summary>All rows of one table.</summary>
    Public Function DbGetDataTable(ByVal DbsFil As String, ByVal TblNam As String) As DataTable
        Return DbGetData(DbsFil, TblNam, "")
    End Function

    Private Function DbGetData(ByVal DbsFil As String, ByVal TblNam As String, ByVal WhrStr As String) As DataTable
        Dim DatTbl As New DataTable(TblNam)
        Using DbsCon As OleDbConnection = DbOpen(DbsFil), DbsAdp As New OleDbDataAdapter("SELECT * FROM [" & TblNam.Replace("]", "]]") & "]" & WhrStr, DbsCon)
            DbsAdp.Fill(DatTbl)
        End Using
        Return DatTbl
    End Function

End Module
