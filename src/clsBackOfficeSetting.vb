Namespace BackOfficeSettingSQL

    ''' <summary>
    ''' Turns uploaded cost files into checked lists and writes those lists into a cost group.
    ''' Messages hold no apostrophe, as the page shows them in a JavaScript alert.
    ''' </summary>
    Public Class clsBackOfficeSetting

        ''' <summary>
        ''' Reads a CSV of MaterialCode,Cost after its header line into materialCostList, one row a
        ''' line, with the name and unit of each material. Returns False with errorMessage when the
        ''' file has no data line or a line without both columns.
        ''' </summary>
        Public Shared Function Import_MateiralCost_FromCSVToList(dbUtil As POSMySQL.POSControl.CDBUtil, objCnn As MySql.Data.MySqlClient.MySqlConnection, csvPath As String, materialCostList As List(Of ImportMaterialCostTable_Data), ByRef errorMessage As String) As Boolean
            Dim csvLines As List(Of String()) = Nothing
            If ReadCSVLines(csvPath, csvLines, errorMessage) = False Then
                Return False
            End If

            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT MaterialName, UnitName FROM materials WHERE MaterialCode = @code", objCnn)
            cmd.Parameters.AddWithValue("@code", "")
            For Each csvFields As String() In csvLines
                Dim materialData As New ImportMaterialCostTable_Data
                materialData.MaterialCode = csvFields(0).Trim
                cmd.Parameters("@code").Value = materialData.MaterialCode
                Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader
                    If reader.Read Then
                        materialData.MaterialName = reader.GetString(0)
                        materialData.UnitName = reader.GetString(1)
                    Else
                        AddError(materialData.ErrorText, "Material code not found")
                    End If
                End Using
                materialData.Cost = CheckCost(csvFields(1), materialData.ErrorText)
                materialData.CanInsertData = (materialData.ErrorText = "")
                materialCostList.Add(materialData)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Reads a CSV of ProductCode,Cost[,CostMonth,CostYear] after its header line into
        ''' productCostList. A line with a month or a year is a monthly cost of the normal group
        ''' (ImportProductCostGroupID -1); a line without them gets 0.
        ''' </summary>
        Public Shared Function Import_ProductCost_FromCSVToList(dbUtil As POSMySQL.POSControl.CDBUtil, objCnn As MySql.Data.MySqlClient.MySqlConnection, csvPath As String, productCostList As List(Of ImportProductCostTable_Data), ByRef errorMessage As String) As Boolean
            Dim csvLines As List(Of String()) = Nothing
            If ReadCSVLines(csvPath, csvLines, errorMessage) = False Then
                Return False
            End If

            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand("SELECT ProductName FROM products WHERE ProductCode = @code", objCnn)
            cmd.Parameters.AddWithValue("@code", "")
            For Each csvFields As String() In csvLines
                Dim productData As New ImportProductCostTable_Data
                productData.ProductCode = csvFields(0).Trim
                cmd.Parameters("@code").Value = productData.ProductCode
                Dim productName As Object = cmd.ExecuteScalar
                If productName Is Nothing Then
                    AddError(productData.ErrorText, "Product code not found")
                Else
                    productData.ProductName = productName.ToString
                End If
                productData.Cost = CheckCost(csvFields(1), productData.ErrorText)

                Dim strMonth As String = If(csvFields.Length > 2, csvFields(2).Trim, "")
                Dim strYear As String = If(csvFields.Length > 3, csvFields(3).Trim, "")
                If strMonth <> "" Or strYear <> "" Then
                    productData.ImportProductCostGroupID = -1
                    If Not Integer.TryParse(strMonth, productData.CostMonth) OrElse productData.CostMonth < 1 OrElse productData.CostMonth > 12 Then
                        AddError(productData.ErrorText, "Invalid cost month")
                    End If
                    If Not Integer.TryParse(strYear, productData.CostYear) OrElse productData.CostYear < 1900 OrElse productData.CostYear > 9999 Then
                        AddError(productData.ErrorText, "Invalid cost year")
                    End If
                End If
                productData.CanInsertData = (productData.ErrorText = "")
                productCostList.Add(productData)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Writes materialCostList into the material cost table of costGroupID in one
        ''' transaction; a material already in the group gets the new cost.
        ''' </summary>
        Public Shared Function Import_MateiralCost_AddMaterialCostList(dbUtil As POSMySQL.POSControl.CDBUtil, objCnn As MySql.Data.MySqlClient.MySqlConnection, costGroupID As Integer, materialCostList As List(Of ImportMaterialCostTable_Data), staffID As Integer, ByRef errorMessage As String) As Boolean
            Return WriteCostList(objCnn, materialCostList.TrueForAll(Function(materialData) materialData.CanInsertData),
                                 materialCostList.ConvertAll(Function(materialData) New Object() {materialData.MaterialCode, materialData.Cost, 0, 0}),
                                 "INSERT INTO materialcost (MaterialCostGroupID, MaterialID, Cost, UpdateStaffID, UpdateDate) " &
                                 "SELECT @group, MaterialID, @cost, @staff, NOW() FROM materials WHERE MaterialCode = @code " &
                                 "ON DUPLICATE KEY UPDATE Cost = VALUES(Cost), UpdateStaffID = VALUES(UpdateStaffID), UpdateDate = VALUES(UpdateDate)",
                                 costGroupID, staffID, errorMessage)
        End Function

        ''' <summary>
        ''' Writes productCostList into the product cost table of costGroupID in one transaction;
        ''' a product already there for the same month and year gets the new cost.
        ''' </summary>
        Public Shared Function Import_ProductCost_AddProductCostList(dbUtil As POSMySQL.POSControl.CDBUtil, objCnn As MySql.Data.MySqlClient.MySqlConnection, costGroupID As Integer, productCostList As List(Of ImportProductCostTable_Data), staffID As Integer, ByRef errorMessage As String) As Boolean
            Return WriteCostList(objCnn, productCostList.TrueForAll(Function(productData) productData.CanInsertData),
                                 productCostList.ConvertAll(Function(productData) New Object() {productData.ProductCode, productData.Cost, productData.CostMonth, productData.CostYear}),
                                 "INSERT INTO productcost (ProductCostGroupID, ProductID, CostMonth, CostYear, Cost, UpdateStaffID, UpdateDate) " &
                                 "SELECT @group, ProductID, @month, @year, @cost, @staff, NOW() FROM products WHERE ProductCode = @code " &
                                 "ON DUPLICATE KEY UPDATE Cost = VALUES(Cost), UpdateStaffID = VALUES(UpdateStaffID), UpdateDate = VALUES(UpdateDate)",
                                 costGroupID, staffID, errorMessage)
        End Function

        ''' <summary>
        ''' Runs strSQL once for each of costRows (code, cost, month, year) in one transaction, or
        ''' refuses the list where canInsertList is False. On a database error it rolls back and
        ''' returns False with the error's message.
        ''' </summary>
        Private Shared Function WriteCostList(objCnn As MySql.Data.MySqlClient.MySqlConnection, canInsertList As Boolean, costRows As List(Of Object()), strSQL As String, costGroupID As Integer, staffID As Integer, ByRef errorMessage As String) As Boolean
            If canInsertList = False Then
                errorMessage = "The list holds rows that cannot be imported"
                Return False
            End If

            Dim trans As MySql.Data.MySqlClient.MySqlTransaction = objCnn.BeginTransaction
            Try
                Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(strSQL, objCnn, trans)
                cmd.Parameters.AddWithValue("@group", costGroupID)
                cmd.Parameters.AddWithValue("@staff", staffID)
                Dim paramNames() As String = {"@code", "@cost", "@month", "@year"}
                For Each paramName As String In paramNames
                    cmd.Parameters.AddWithValue(paramName, Nothing)
                Next
                For Each costRow As Object() In costRows
                    For intCtrlP As Integer = 0 To paramNames.Length - 1
                        cmd.Parameters(paramNames(intCtrlP)).Value = costRow(intCtrlP)
                    Next
                    cmd.ExecuteNonQuery()
                Next
                trans.Commit()
                Return True
            Catch ex As Exception
                trans.Rollback()
                errorMessage = ex.Message.Replace("'", "")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads the lines after the header of a CSV file. Returns False with errorMessage when
        ''' there is no data line or a line lacks one of its first two columns.
        ''' </summary>
        Private Shared Function ReadCSVLines(csvPath As String, ByRef csvLines As List(Of String()), ByRef errorMessage As String) As Boolean
            csvLines = New List(Of String())
            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvPath, System.Text.Encoding.UTF8)
                parser.SetDelimiters(",")
                If Not parser.EndOfData Then
                    parser.ReadFields()
                End If
                While Not parser.EndOfData
                    Dim csvFields As String() = parser.ReadFields()
                    If csvFields.Length < 2 OrElse csvFields(0).Trim = "" OrElse csvFields(1).Trim = "" Then
                        errorMessage = "Line " & (csvLines.Count + 2) & " needs a code and a cost"
                        Return False
                    End If
                    csvLines.Add(csvFields)
                End While
            End Using
            If csvLines.Count = 0 Then
                errorMessage = "The file has no data line"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The cost in strCost, or 0 with an error added to errorText when it is not a number of
        ''' 0 or more.
        ''' </summary>
        Private Shared Function CheckCost(strCost As String, ByRef errorText As String) As Decimal
            Dim cost As Decimal
            If Decimal.TryParse(strCost.Trim, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, cost) AndAlso cost >= 0 Then
                Return cost
            End If
            AddError(errorText, "Invalid cost")
            Return 0
        End Function

        Private Shared Sub AddError(ByRef errorText As String, newError As String)
            errorText = If(errorText = "", newError, errorText & ", " & newError)
        End Sub

    End Class

End Namespace
