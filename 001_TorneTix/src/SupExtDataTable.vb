Imports System.Globalization
Imports MiniExcelLibs

''' <summary>
'''     Helpers for data tables: field descriptions, field type analysis, CSV and Excel workbooks.
''' </summary>
Public Module SupExtDataTable

    ''' <summary>
    '''     A field as a dBase table describes it: name, type letter (C, N, F, ...), length and decimals.
    ''' </summary>
    Public Class DataField
        Public FldNam As String = ""
        Public FldTyp As String = "C"
        Public FldLen As Integer = 0
        Public FldDec As Integer = 0
    End Class

    ''' <summary>
    '''     Returns a copy of the table in which each text column whose values are all whole numbers
    '''     becomes Integer, all numbers becomes Double; other columns keep their type.
    '''     Empty cells do not count and stay empty.
    ''' </summary>
    ''' <param name="SrcTbl">Table with text columns</param>
    Public Function FieldAnalyze(ByVal SrcTbl As DataTable) As DataTable
        Dim OutTbl As New DataTable(SrcTbl.TableName)
        For Each SrcCol As DataColumn In SrcTbl.Columns
            Dim ColTyp As Type = SrcCol.DataType
            If ColTyp Is GetType(String) Then
                Dim AllInt As Boolean = True
                Dim AllDbl As Boolean = True
                Dim AnyVal As Boolean = False
                For Each SrcRow As DataRow In SrcTbl.Rows
                    Dim CelStr As String = If(IsDBNull(SrcRow(SrcCol)), "", CStr(SrcRow(SrcCol)).Trim)
                    If CelStr <> "" Then
                        AnyVal = True
                        If AllInt Then AllInt = Integer.TryParse(CelStr, NumberStyles.Integer, CultureInfo.InvariantCulture, Nothing)
                        If AllDbl Then AllDbl = Double.TryParse(CelStr, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing)
                    End If
                Next
                If AnyVal AndAlso AllInt Then
                    ColTyp = GetType(Integer)
                ElseIf AnyVal AndAlso AllDbl Then
                    ColTyp = GetType(Double)
                End If
            End If
            OutTbl.Columns.Add(SrcCol.ColumnName, ColTyp)
        Next
        For Each SrcRow As DataRow In SrcTbl.Rows
            Dim OutRow As DataRow = OutTbl.NewRow
            For Each SrcCol As DataColumn In SrcTbl.Columns
                Dim CelVal As Object = SrcRow(SrcCol)
                Dim OutTyp As Type = OutTbl.Columns(SrcCol.ColumnName).DataType
                If OutTyp IsNot SrcCol.DataType Then
                    If IsDBNull(CelVal) OrElse CStr(CelVal).Trim = "" Then
                        CelVal = DBNull.Value
                    Else
                        CelVal = Convert.ChangeType(CStr(CelVal).Trim, OutTyp, CultureInfo.InvariantCulture)
                    End If
                End If
                OutRow(SrcCol.ColumnName) = CelVal
            Next
            OutTbl.Rows.Add(OutRow)
        Next
        Return OutTbl
    End Function

    ''' <summary>
    '''     Fills a table from a CSV file: the first line names the (text) columns, each further line is a row.
    '''     Quoted values may hold commas.
    ''' </summary>
    ''' <param name="DatTbl">Table to fill</param>
    ''' <param name="FilNam">CSV file</param>
    Public Sub LoadCSV(ByVal DatTbl As DataTable, ByVal FilNam As String)
        Using CsvRdr As New FileIO.TextFieldParser(FilNam)
            CsvRdr.TextFieldType = FileIO.FieldType.Delimited
            CsvRdr.SetDelimiters(",")
            CsvRdr.HasFieldsEnclosedInQuotes = True
            If CsvRdr.EndOfData Then Exit Sub
            For Each ColNam As String In CsvRdr.ReadFields
                DatTbl.Columns.Add(ColNam.Trim, GetType(String))
            Next
            While Not CsvRdr.EndOfData
                Dim CsvVal() As String = CsvRdr.ReadFields
                Dim NewRow As DataRow = DatTbl.NewRow
                For ColIdx As Integer = 0 To Math.Min(CsvVal.Length, DatTbl.Columns.Count) - 1
                    NewRow(ColIdx) = CsvVal(ColIdx)
                Next
                DatTbl.Rows.Add(NewRow)
            End While
        End Using
    End Sub

    ''' <summary>
    '''     Adds one table per worksheet of an Excel workbook (first row = column names) to the data set.
    ''' </summary>
    ''' <param name="DatSet">Data set to fill</param>
    ''' <param name="FilNam">Workbook (*.xlsx)</param>
    Public Sub LoadXLSx(ByVal DatSet As DataSet, ByVal FilNam As String)
        For Each ShtNam As String In MiniExcel.GetSheetNames(FilNam)
            Dim ShtTbl As DataTable = MiniExcel.QueryAsDataTable(FilNam, True, ShtNam)
            ShtTbl.TableName = ShtNam
            DatSet.Tables.Add(ShtTbl)
        Next
    End Sub

    ''' <summary>
    '''     Writes each table of the data set to a worksheet of an Excel workbook (column names in the first row).
    ''' </summary>
    ''' <param name="DatSet">Data set</param>
    ''' <param name="FilNam">Workbook (*.xlsx)</param>
    ''' <param name="OvrWrt">Replace an existing file</param>
    ''' <returns>True when written</returns>
    Public Function SaveXLSx(ByVal DatSet As DataSet, ByVal FilNam As String, ByVal OvrWrt As Boolean) As Boolean
        Try
            MiniExcel.SaveAs(FilNam, DatSet, True, "Sheet1", ExcelType.XLSX, Nothing, OvrWrt)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Export")
            Return False
        End Try
    End Function

End Module
