''' <summary>
''' The page's jobs, through the running site as a browser uses it. LangID is not set, so the
''' page shows the lang1 (Thai) texts of Language09.xml.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' Two lines whose codes exist in the test database and whose costs are valid, so every row can
    ''' be imported.
    ''' </summary>
    Private Const MaterialCsv As String = "MaterialCode,Cost" & vbLf & "M001,12.5" & vbLf & "M002,3" & vbLf

    <Fact>
    Public Sub OpensWithTheTextsOfItsType()
        ' Without ImportType the page works on materials, and ImportType=1 switches to products.
        ' The confirm text sits in an HTML attribute, so its quotes appear as &#39;. The import
        ' button stays disabled until an upload succeeds.
        Dim material As New PageSession("?CostGroupID=1")
        Assert.Contains("<span id=""lblHeader"">นำเข้าไฟล์ต้นทุนวัตถุดิบ</span>", material.Html)
        Assert.Contains("value=""อัปโหลดไฟล์""", material.Html)
        Assert.Contains("confirm(&#39;คุณต้องการ Import File Material Cost นี้ใช่หรือไม่&#39;)", material.Html)
        Assert.False(material.ImportEnabled)

        Dim product As New PageSession("?CostGroupID=1&ImportType=1")
        Assert.Contains("<span id=""lblHeader"">นำเข้าไฟล์ต้นทุนสินค้า</span>", product.Html)
        Assert.Contains("confirm(&#39;คุณต้องการ Import File Product Cost นี้ใช่หรือไม่&#39;)", product.Html)
        Assert.False(product.ImportEnabled)
    End Sub

    <Fact>
    Public Sub PreviewsMaterialFileRowByRow()
        Dim page As New PageSession("?CostGroupID=1")
        ' The upper-case name still passes the .csv check. The cells are row number, code, name,
        ' cost with four decimals, unit and error. M002 fails its cost, so it shows 0.0000, its
        ' number turns red, import is disabled, and the alert and filter checkbox appear.
        page.Post("MATERIALS.CSV", "MaterialCode,Cost" & vbLf & "M001,12.5" & vbLf & "M002,abc" & vbLf, "cmdUploadFile", "Upload")
        Assert.Equal({"1", "M001", "Sugar", "12.5000", "kg", ""}, page.Rows(0))
        Assert.Equal({"2", "M002", "Milk", "0.0000", "litre", "Invalid cost"}, page.Rows(1))
        Assert.Contains("<td style=""text-align:center;color: Red;"">2</td>", page.Html)
        Assert.False(page.ImportEnabled)
        Assert.Equal("เกิดข้อผิดพลาดในการ Import File ตรวจสอบ file ที่ใช้ในการ Import อีกครั้ง", page.Alert)
        Assert.Contains("name=""chkDisplayOnlyCanNotImport""", page.Html)

        ' A second upload replaces the previewed list; with every row valid, import is enabled and
        ' neither the alert nor the checkbox appears.
        page.Post("materials.csv", MaterialCsv, "cmdUploadFile", "Upload")
        Assert.True(page.ImportEnabled)
        Assert.Null(page.Alert)
        Assert.DoesNotContain("name=""chkDisplayOnlyCanNotImport""", page.Html)
    End Sub

    <Fact>
    Public Sub PreviewsProductFileWithMonthAndYearOfMonthlyRows()
        Dim page As New PageSession("?CostGroupID=1&ImportType=1")
        ' The product table adds month and year columns, with a dash for a row that has no month.
        ' P404 gets two errors joined by a comma, the code lookup first because it runs before the
        ' month check.
        page.Post("products.csv", "ProductCode,Cost,CostMonth,CostYear" & vbLf & "P001,30,5,2026" & vbLf & "P002,45" & vbLf & "P404,1,13,2026" & vbLf, "cmdUploadFile", "Upload")
        Assert.Contains(">Cost Month</th>", page.Html)
        Assert.Equal({"1", "P001", "Espresso", "30.0000", "5", "2026", ""}, page.Rows(0))
        Assert.Equal({"2", "P002", "Latte", "45.0000", "-", "-", ""}, page.Rows(1))
        Assert.Equal("Product code not found, Invalid cost month", page.Rows(2)(6))
        Assert.False(page.ImportEnabled)
        Assert.NotNull(page.Alert)
    End Sub

    <Fact>
    Public Sub UploadRefusesMissingWrongOrUnreadableFile()
        Dim page As New PageSession("?CostGroupID=1")
        ' With no file the page shows an alert; with a .txt file the response starts with a plain
        ' text message; with a header-only CSV the reading message follows the upload error text.
        page.Post(Nothing, Nothing, "cmdUploadFile", "Upload")
        Assert.Equal("กรุณาเลือก file ที่ต้องการจะ import ก่อน", page.Alert)

        page.Post("costs.txt", MaterialCsv, "cmdUploadFile", "Upload")
        Assert.StartsWith("Invalid file type.", page.Html)

        page.Post("costs.csv", "MaterialCode,Cost" & vbLf, "cmdUploadFile", "Upload")
        Assert.Equal("เกิดข้อผิดพลาดในการ Upload File : The file has no data line", page.Alert)
    End Sub

    <Fact>
    Public Sub ProductUploadWithoutFileDrawsEmptyProductTable()
        Dim page As New PageSession("?CostGroupID=1&ImportType=1")
        ' Without a file the product page still draws an empty table with the product columns.
        page.Post(Nothing, Nothing, "cmdUploadFile", "Upload")
        Assert.Contains(">ProductCode</th>", page.Html)
        Assert.DoesNotContain(">MaterialCode</th>", page.Html)
    End Sub

    <Theory>
    <InlineData("?CostGroupID=1", "M001")>
    <InlineData("?CostGroupID=1&ImportType=1", "P001")>
    Public Sub PreviewPagesAndFiltersFailingRows(query As String, code As String)
        ' 2005 rows, of which rows 3 and 4 fail, both on page 1.
        Dim csv As New Text.StringBuilder("Code,Cost" & vbLf)
        ' Rows 3 and 4 cost -1 and fail. The header is skipped whatever it says, so the same file
        ' serves both types.
        For intRow As Integer = 1 To 2005
            csv.Append(code & "," & If(intRow = 3 Or intRow = 4, "-1", "2") & vbLf)
        Next
        Dim page As New PageSession(query)
        page.Post("long.csv", csv.ToString, "cmdUploadFile", "Upload")
        ' A preview page holds 2000 rows, so page 2 holds the last five. Import stays disabled
        ' there because failing rows on page 1 count for the whole list.
        Assert.Equal(2000, page.Rows.Count)

        page.Post(Nothing, Nothing, "ddlDisplay", "2")
        Assert.Equal({"2001", "2002", "2003", "2004", "2005"}, page.Rows.Select(Function(row) row(0)))
        Assert.False(page.ImportEnabled)

        ' Setting __EVENTTARGET posts back as the page's postback script would, and the table then
        ' shows only the rows that cannot be imported.
        page.Post(Nothing, Nothing, "chkDisplayOnlyCanNotImport", "on", "__EVENTTARGET", "chkDisplayOnlyCanNotImport")
        Assert.Equal({"3", "4"}, page.Rows.Select(Function(row) row(0)))
    End Sub

    ''' <summary>
    ''' After a valid upload, Import writes the session's list into the query's group and redirects
    ''' to the cost table of its type. Location holds the target because the client does not follow
    ''' redirects.
    ''' </summary>
    <Theory>
    <InlineData("?CostGroupID=21", MaterialCsv, "Inventory/Material_Cost.aspx?MaterialCostGroupID=21", "SELECT COUNT(*) FROM materialcost WHERE MaterialCostGroupID = 21", 2)>
    <InlineData("?CostGroupID=21&ImportType=1", "ProductCode,Cost,CostMonth,CostYear" & vbLf & "P001,30,5,2026" & vbLf, "Inventory/Product_Cost.aspx?ProductCostGroupID=21", "SELECT COUNT(*) FROM productcost WHERE ProductCostGroupID = 21 AND CostMonth = 5 AND CostYear = 2026", 1)>
    Public Sub ImportWritesTheListIntoTheCostGroup(query As String, csv As String, costTable As String, countSQL As String, rowCount As Integer)
        Dim page As New PageSession(query)
        page.Post("costs.csv", csv, "cmdUploadFile", "Upload")
        page.Post(Nothing, Nothing, "cmdImportfile", "Import")
        Assert.EndsWith(costTable, page.Location)
        Assert.Equal(rowCount, CostListRuleTests.Count(countSQL))
    End Sub

    <Fact>
    Public Sub ImportWithoutCostGroupWritesNothing()
        ' With no CostGroupID the import is refused with an alert, and nothing lands in group 0.
        Dim page As New PageSession("")
        page.Post("materials.csv", MaterialCsv, "cmdUploadFile", "Upload")
        page.Post(Nothing, Nothing, "cmdImportfile", "Import")
        Assert.Equal("เกิดข้อผิดพลาดในการ Import File ไม่พบข้อมูลกลุ่มต้นทุนที่ต้องการ import", page.Alert)
        Assert.Equal(0, CostListRuleTests.Count("SELECT COUNT(*) FROM materialcost WHERE MaterialCostGroupID = 0"))

        ' A product page whose session list was replaced by a material upload in another tab.
        page.Query = "?CostGroupID=1"
        page.Post("materials.csv", MaterialCsv, "cmdUploadFile", "Upload")
        ' Only the query changes and the session cookie stays, so the product page finds a
        ' material list in the session and refuses it.
        page.Query = "?CostGroupID=1&ImportType=1"
        page.Post(Nothing, Nothing, "cmdImportfile", "Import")
        Assert.Equal("เกิดข้อผิดพลาดในการ Import File ไม่พบข้อมูลในการ import file", page.Alert)
    End Sub

    <Fact>
    Public Sub BackReturnsToTheCostTableOfItsType()
        ' Back redirects to the cost table of the page's type and carries the group ID from the
        ' query.
        Dim material As New PageSession("?CostGroupID=3")
        material.Post(Nothing, Nothing, "cmdBack", "Back")
        Assert.EndsWith("Inventory/Material_Cost.aspx?MaterialCostGroupID=3", material.Location)

        Dim product As New PageSession("?CostGroupID=3&ImportType=1")
        product.Post(Nothing, Nothing, "cmdBack", "Back")
        Assert.EndsWith("Inventory/Product_Cost.aspx?ProductCostGroupID=3", product.Location)
    End Sub
End Class
