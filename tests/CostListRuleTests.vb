''' <summary>
''' The rules of clsBackOfficeSetting, called as the page calls them, against the test database.
''' </summary>
Public Class CostListRuleTests

    ''' <summary>
    ''' Opens a fresh connection for each count and closes it on return, so the count sees only rows
    ''' committed to the test database; CInt narrows the 64-bit COUNT(*) result.
    ''' </summary>
    Friend Shared Function Count(strSQL As String) As Integer
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = New CDBUtil().EstablishConnection
            Return CInt(New MySql.Data.MySqlClient.MySqlCommand(strSQL, objCnn).ExecuteScalar)
        End Using
    End Function

    ''' <summary>
    ''' Writes text to a new temporary file and returns its path; the import functions take any
    ''' path, so the .tmp name does not matter.
    ''' </summary>
    Private Shared Function CsvFile(text As String) As String
        Dim csvPath As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(csvPath, text)
        Return csvPath
    End Function

    ''' <summary>
    ''' Builds a material row already marked importable, so it passes WriteCostList's list check
    ''' without a file; only code and cost reach the insert, so name and unit stay empty.
    ''' </summary>
    Private Shared Function Material(code As String, cost As Decimal) As ImportMaterialCostTable_Data
        Return New ImportMaterialCostTable_Data With {.MaterialCode = code, .Cost = cost, .CanInsertData = True}
    End Function

    <Fact>
    Public Sub MaterialFileRowsAndFileErrors()
        Dim dbUtil As New CDBUtil
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = dbUtil.EstablishConnection
            Dim list As New List(Of ImportMaterialCostTable_Data)
            Dim errorMessage As String = ""
            ' The header line is skipped. M003 exists, so its only error is the cost: -1 parses
            ' but fails the zero-or-more check, giving 0 and Invalid cost. The quoted "1,250.5"
            ' stays one field, and the invariant Number style accepts its thousands separator,
            ' giving 1250.5.
            Assert.True(clsBackOfficeSetting.Import_MateiralCost_FromCSVToList(dbUtil, objCnn, CsvFile("Code,Cost" & vbLf & "M003,-1" & vbLf & """M004"",""1,250.5""" & vbLf), list, errorMessage))
            Assert.Equal("Invalid cost", list(0).ErrorText)
            Assert.False(list(0).CanInsertData)
            Assert.Equal({"Paper cup", "piece"}, {list(1).MaterialName, list(1).UnitName})
            Assert.Equal(1250.5D, list(1).Cost)
            Assert.True(list(1).CanInsertData)

            Assert.False(clsBackOfficeSetting.Import_MateiralCost_FromCSVToList(dbUtil, objCnn, CsvFile("Code,Cost" & vbLf & "M001,1" & vbLf & "M002" & vbLf), New List(Of ImportMaterialCostTable_Data), errorMessage))
            Assert.Equal("Line 3 needs a code and a cost", errorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ProductLineWithMonthButNoYearFails()
        Dim dbUtil As New CDBUtil
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = dbUtil.EstablishConnection
            Dim list As New List(Of ImportProductCostTable_Data)
            ' The trailing comma gives four fields with an empty year. Month 3 alone makes the row
            ' monthly (-1), and the empty year fails TryParse, which is the row's only error.
            Assert.True(clsBackOfficeSetting.Import_ProductCost_FromCSVToList(dbUtil, objCnn, CsvFile("Code,Cost,Month,Year" & vbLf & "P003,4,3," & vbLf), list, ""))
            Assert.Equal(-1, list(0).ImportProductCostGroupID)
            Assert.Equal("Invalid cost year", list(0).ErrorText)
            Assert.False(list(0).CanInsertData)
        End Using
    End Sub

    <Fact>
    Public Sub MaterialListUpdatesExistingCostsRefusesFailingRowsAndRollsBack()
        Dim dbUtil As New CDBUtil
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = dbUtil.EstablishConnection
            Dim errorMessage As String = ""
            ' Both calls write M001 into group 31; a count of 1 shows that the second insert met
            ' the existing key and took the ON DUPLICATE KEY branch, which replaced the cost and
            ' the staff.
            Assert.True(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, objCnn, 31, New List(Of ImportMaterialCostTable_Data) From {Material("M001", 1)}, 5, errorMessage))
            Assert.True(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, objCnn, 31, New List(Of ImportMaterialCostTable_Data) From {Material("M001", 2.5D)}, 9, errorMessage))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM materialcost WHERE MaterialCostGroupID = 31 AND Cost = 2.5 AND UpdateStaffID = 9"))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM materialcost WHERE MaterialCostGroupID = 31"))

            ' A list with any row that is not importable is refused before a transaction starts,
            ' so group 32 stays untouched.
            Dim failing As ImportMaterialCostTable_Data = Material("M002", 1)
            failing.CanInsertData = False
            Assert.False(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, objCnn, 32, New List(Of ImportMaterialCostTable_Data) From {Material("M001", 1), failing}, 5, errorMessage))
            Assert.Equal("The list holds rows that cannot be imported", errorMessage)

            errorMessage = ""
            ' Both rows pass the list check and M001 is inserted first, but the database rejects
            ' the second cost as out of range; the rollback also undoes M001, so group 32 stays
            ' empty.
            Assert.False(clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, objCnn, 32, New List(Of ImportMaterialCostTable_Data) From {Material("M001", 1), Material("M002", 1000000000000000D)}, 5, errorMessage))
            Assert.Contains("Out of range", errorMessage)
            Assert.Equal(0, Count("SELECT COUNT(*) FROM materialcost WHERE MaterialCostGroupID = 32"))
        End Using
    End Sub

    <Fact>
    Public Sub ProductListKeepsOneCostAMonth()
        Dim dbUtil As New CDBUtil
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = dbUtil.EstablishConnection
            ' The two P002 rows differ only in month and year; the plain row carries 0 and 0 into
            ' the insert, so they become two rows. The second call repeats month 5 of 2026 and
            ' only updates that cost to 3, so the count stays 2.
            Dim monthly As New ImportProductCostTable_Data With {.ProductCode = "P002", .Cost = 1, .CostMonth = 5, .CostYear = 2026, .ImportProductCostGroupID = -1, .CanInsertData = True}
            Dim plain As New ImportProductCostTable_Data With {.ProductCode = "P002", .Cost = 2, .CanInsertData = True}
            Assert.True(clsBackOfficeSetting.Import_ProductCost_AddProductCostList(dbUtil, objCnn, 33, New List(Of ImportProductCostTable_Data) From {monthly, plain}, 5, ""))
            monthly.Cost = 3
            Assert.True(clsBackOfficeSetting.Import_ProductCost_AddProductCostList(dbUtil, objCnn, 33, New List(Of ImportProductCostTable_Data) From {monthly}, 5, ""))
            Assert.Equal(2, Count("SELECT COUNT(*) FROM productcost WHERE ProductCostGroupID = 33"))
            Assert.Equal(1, Count("SELECT COUNT(*) FROM productcost WHERE ProductCostGroupID = 33 AND CostMonth = 5 AND Cost = 3"))
        End Using
    End Sub
End Class
