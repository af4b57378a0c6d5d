' Previews an uploaded CSV cost file, then imports its rows into a material or product cost group,
' chosen by the ImportType and CostGroupID query values. Page_Load reads those values and sets the
' labels and the return URL. On postbacks it also redraws the preview page picked in the
' ddlDisplay pager from the stored list. cmdUploadFile_Click saves the upload, hands it to a
' clsBackOfficeSetting CSV reader, deletes it and passes the rows to DisplayMaterialCostTableList
' or DisplayProductCostTableList. Those build the HTML table, enable import only for a non-empty
' list with no failing row, and keep the list in Session("CostTableListFromFile").
' cmdImportFile_Click writes that session list to the group, so an upload must come before an
' import.
Imports System.IO
Imports System.Text
Imports POSMySQL.POSControl
Imports BackOfficeSettingSQL
Imports POSBackOfficeReport

Partial Public Class ImportMaterialProductCostTableData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passed, with objCnn, to every CSV reader and import method on the page.
    ''' </summary>
    Private dbUtil As New CDBUtil
    ''' <summary>
    ''' Replaced in Page_Load by the connection from EstablishConnection and closed in Page_Unload,
    ''' so it is used for one request only.
    ''' </summary>
    Private objCnn As New MySql.Data.MySqlClient.MySqlConnection
    Private staffID As Integer = 1

    ''' <summary>
    ''' Language table and column read by every GetLanguageText call. SetLangaugeDataTable
    ''' overwrites both before any label is set, so the "Lang2" start value is not used for lookups.
    ''' </summary>
    Dim dtLangData As DataTable
    Dim strLangColumnName As String = "Lang2"
    Dim FormatObject As New FormatClass

    ''' <summary>
    ''' 0 selects material cost and 1 product cost. Any other number from the query string falls
    ''' into the Case Else branches and is handled as material.
    ''' </summary>
    Private importCostType As Integer
    ''' <summary>
    ''' Cost table page of the same type and group, used by the Back button and after a successful
    ''' import.
    ''' </summary>
    Private strCostTableURL As String
    ''' <summary>
    ''' Target group for the import. It stays 0 when CostGroupID is missing or not numeric, and
    ''' cmdImportFile_Click refuses to import into group 0.
    ''' </summary>
    Private importCostGroupID As Integer
    ''' <summary>
    ''' Type codes compared with ImportType; only these two values have branches of their own.
    ''' </summary>
    Private Const COSTTYPE_MATERIAL As Integer = 0
    Private Const COSTTYPE_PRODUCT As Integer = 1

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Each request opens its own connection, which Page_Unload closes.
            objCnn = dbUtil.EstablishConnection

            ' A non-numeric or absent CostGroupID leaves group 0, e.g. ?CostGroupID=abc gives 0
            ' and a Back URL ending in GroupID=0.
            If IsNumeric(Request.QueryString("CostGroupID")) = True Then
                importCostGroupID = CInt(Request.QueryString("CostGroupID"))
            Else
                importCostGroupID = 0
            End If


            If IsNumeric(Request.QueryString("ImportType")) = True Then
                importCostType = CInt(Request.QueryString("ImportType"))
            Else
                importCostType = COSTTYPE_MATERIAL
            End If

            ' Back and post-import URL of the same type and group, e.g. ImportType=1 and
            ' CostGroupID=7 give ../Inventory/Product_Cost.aspx?ProductCostGroupID=7.
            Select Case importCostType
                Case COSTTYPE_PRODUCT
                    strCostTableURL = "../Inventory/Product_Cost.aspx?ProductCostGroupID=" & importCostGroupID
                Case Else
                    strCostTableURL = "../Inventory/Material_Cost.aspx?MaterialCostGroupID=" & importCostGroupID
            End Select

            ' The language table must be loaded before SetTextInLabel and the confirm text below
            ' read from it.
            Call SetLangaugeDataTable()
            Call SetTextInLabel()

            Dim strConfirmMsg As String

            Select Case importCostType
                Case COSTTYPE_PRODUCT
                    strConfirmMsg = BackOfficeReport.GetLanguageText(dtLangData, 15, strLangColumnName, "คุณต้องการ Import File Product Cost นี้ใช่หรือไม่")
                Case Else
                    strConfirmMsg = BackOfficeReport.GetLanguageText(dtLangData, 14, strLangColumnName, "คุณต้องการ Import File Material Cost นี้ใช่หรือไม่")
            End Select

            ' The import button starts disabled on every request; only
            ' DisplayMaterialCostTableList or DisplayProductCostTableList turn it back on, when
            ' the list is non-empty and none of its rows failed. Those run after Page_Load, so
            ' their setting wins. The confirm text sits inside single quotes in the script.
            cmdImportfile.Attributes.Item("onclick") = "if (! confirm('" & strConfirmMsg & "')) return false;"
            cmdImportfile.Enabled = False


            ' On the first visit the error-only checkbox is hidden and both message areas are
            ' emptied.
            If Not Page.IsPostBack = True Then
                chkDisplayOnlyCanNotImport.Visible = False
                MessageText.InnerHtml = ""
                ErrorMessage.InnerHtml = ""
            Else
                ' The pager's ddlDisplay select is part of the HTML written into responseText, so
                ' it is posted back with the form. Its value picks the preview page to rebuild
                ' from the session list.
                Dim intDisplayPage As Integer = -1

                ' The query string is consulted only when the form holds a non-numeric ddlDisplay.
                ' With no form value the page stays -1, and nothing is redrawn here.
                If Not Request.Form("ddlDisplay") Is Nothing Then
                    If IsNumeric(Request.Form("ddlDisplay")) Then
                        intDisplayPage = CInt(Request.Form("ddlDisplay"))
                    ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
                        intDisplayPage = CInt(Request.QueryString("ddlDisplay"))
                    End If
                End If

                ' This redraw runs before any button handler of the same postback, so an upload or
                ' import click that renders again replaces it. It also picks up the current state
                ' of the error-only checkbox.
                If intDisplayPage >= 1 Then
                    Select Case importCostType
                        Case COSTTYPE_PRODUCT
                            ' CType needs the session list to match the current import type. Any
                            ' exception in Page_Load ends in the empty Catch below, leaving the
                            ' page without a preview table.
                            Dim lstProductCostTable_Data As List(Of ImportProductCostTable_Data) = CType(Session("CostTableListFromFile"), List(Of ImportProductCostTable_Data))
                            If Not lstProductCostTable_Data Is Nothing Then
                                Call DisplayProductCostTableList(lstProductCostTable_Data, intDisplayPage, False)
                            End If
                        Case Else
                            Dim lstMaterialCostTable_Data As List(Of ImportMaterialCostTable_Data) = CType(Session("CostTableListFromFile"), List(Of ImportMaterialCostTable_Data))
                            If Not lstMaterialCostTable_Data Is Nothing Then
                                Call DisplayMaterialCostTableList(lstMaterialCostTable_Data, intDisplayPage, False)
                            End If
                    End Select
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection opened in Page_Load once the page has been processed.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Loads entry set 9010 of Language09.xml from the application root and chooses the column for
    ''' the session language.
    ''' </summary>
    Private Sub SetLangaugeDataTable()
        Dim strLangPath As String = Request.PhysicalApplicationPath
        Dim strLangFile As String = "Language09.xml"

        Dim intLangPrefix As Integer = 9010

        ' A session without LangID gets 1, so the column becomes "lang1"; LangID 2 would read
        ' "lang2".
        If Session("LangID") Is Nothing Then
            Session("LangID") = 1
        End If

        strLangColumnName = "lang" & Session("LangID").ToString

        dtLangData = BackOfficeReport.GetLanguageDataTable(strLangPath, strLangFile, CStr(intLangPrefix), 1)
    End Sub

    ''' <summary>
    ''' Sets the header by import type and the shared captions from numbered entries of the language
    ''' table.
    ''' </summary>
    Private Sub SetTextInLabel()

        Select Case importCostType
            Case COSTTYPE_PRODUCT
                lblHeader.Text = BackOfficeReport.GetLanguageText(dtLangData, 16, strLangColumnName, "Import Product Cost File.")
            Case Else
                lblHeader.Text = BackOfficeReport.GetLanguageText(dtLangData, 1, strLangColumnName, "Import Material Cost File.")
        End Select


        lblPath.Text = BackOfficeReport.GetLanguageText(dtLangData, 2, strLangColumnName, "Path file")
        cmdUploadFile.Text = BackOfficeReport.GetLanguageText(dtLangData, 3, strLangColumnName, "Upload File")
        cmdImportfile.Text = BackOfficeReport.GetLanguageText(dtLangData, 4, strLangColumnName, "Import File")
        cmdBack.Text = BackOfficeReport.GetLanguageText(dtLangData, 5, strLangColumnName, "Back")
        chkDisplayOnlyCanNotImport.Text = BackOfficeReport.GetLanguageText(dtLangData, 6, strLangColumnName, "Display only error record")

    End Sub

    ''' <summary>
    ''' Returns to the cost table page of the current type and group without importing.
    ''' </summary>
    Protected Sub cmdBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Response.Redirect(strCostTableURL)
    End Sub

    ''' <summary>
    ''' Saves the posted file and reads it into a list of rows, each marked as insertable or not. It
    ''' then deletes the file and shows page 1 of the preview. The handled exits (bad type, reader
    ''' failure, success, exception) each remove the saved file.
    ''' </summary>
    Protected Sub cmdUploadFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUploadFile.Click

        Dim strImportErrorMessage As String
        Dim strExcelConnString As String = ""
        Dim strExcelPath As String = ""

        Try
            If FileUpload1.HasFile Then
                ' A new file is previewed in full; the error-only filter of an earlier file is
                ' cleared.
                chkDisplayOnlyCanNotImport.Checked = False

                Dim chkExcelFile As Boolean
                Dim strFileName As String
                Dim strExcelExtension As String

                ' GetFileName keeps only the client file name and drops any directory part in the
                ' posted name.
                strFileName = Path.GetFileName(FileUpload1.PostedFile.FileName)

                strExcelExtension = Path.GetExtension(FileUpload1.PostedFile.FileName)

                ' MapPath of a path ending in a slash gives a folder path ending in a separator,
                ' so the file name can be appended directly.
                strExcelPath = Server.MapPath("~/App_Data/")

                If Not Directory.Exists(strExcelPath) Then
                    Directory.CreateDirectory(strExcelPath)
                End If

                ' The upload is saved under App_Data with a new GUID before its client file name,
                ' so two uploads with the same name never share a path.
                strExcelPath += Guid.NewGuid.ToString & "_" & strFileName

                ' The file is written before its extension is checked, so the rejected-type branch
                ' below must delete it.
                FileUpload1.SaveAs(strExcelPath)

                ' The extension is compared in lower case, so .CSV and .Csv match too.
                Select Case strExcelExtension.ToLower

                    Case ".csv"
                        chkExcelFile = False

                    Case ".xls"
                        strExcelConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strExcelPath & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""

                        chkExcelFile = True

                    Case ".xlsx"
                        strExcelConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strExcelPath & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""

                        chkExcelFile = True

                    ' Any other extension ends the handler after writing plain text into the
                    ' response and removing the saved file. The preview and the session list stay
                    ' as they were.
                    Case Else
                        Response.Write("Invalid file type.")
                        File.Delete(strExcelPath)
                        Exit Sub
                End Select

                'force ให้เป็น file ประเภท csv
                chkExcelFile = False

                ' chkExcelFile is set to False just above for every extension, so this block is
                ' not entered, and .xls and .xlsx uploads go to the CSV readers like .csv.
                If chkExcelFile = True Then
                    Dim excel_cnn As New System.Data.OleDb.OleDbConnection(strExcelConnString)
                    Dim excel_cmd As New System.Data.OleDb.OleDbCommand
                    excel_cmd.CommandType = CommandType.Text
                    excel_cmd.Connection = excel_cnn

                    Dim oleda As New System.Data.OleDb.OleDbDataAdapter(excel_cmd)
                    Dim dtExcelData As New DataTable()

                    excel_cnn.Open()


                    ' Get the name of the First Sheet
                    Dim dtExcelSchema As DataTable = excel_cnn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, Nothing)
                    ' The first row of the OLE DB table schema supplies the sheet name used in the
                    ' SELECT.
                    Dim strConnSheetName As String = dtExcelSchema.Rows(0)("Table_Name").ToString()


                    ' Read Data from First Sheet
                    excel_cmd.CommandText = "SELECT * FROM [" & strConnSheetName & "]"
                    oleda.SelectCommand = excel_cmd
                    oleda.Fill(dtExcelData)

                    excel_cnn.Close()

                    ' This path keeps the sheet in Session("dtExcelData") instead of building a
                    ' preview list.
                    Session("dtExcelData") = dtExcelData

                Else
                    ' The reader fills strImportErrorMessage by reference, so it starts empty for
                    ' each upload.
                    strImportErrorMessage = ""
                    Select Case importCostType
                        Case COSTTYPE_PRODUCT
                            Dim lstProductCostTable_Data As New List(Of ImportProductCostTable_Data)

                            ' On a False result the reader's message is alerted, the file is
                            ' deleted and the handler exits before any render. The earlier preview
                            ' and session list are therefore left unchanged.
                            If clsBackOfficeSetting.Import_ProductCost_FromCSVToList(dbUtil, objCnn, strExcelPath, lstProductCostTable_Data, strImportErrorMessage) = False Then
                                strImportErrorMessage = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "เกิดข้อผิลพลาดในการ  Upload File") & " : " & strImportErrorMessage
                                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & strImportErrorMessage & "');", True)
                                File.Delete(strExcelPath)
                                Exit Sub
                            End If

                            ' The rows are already in memory, so the file is removed before the
                            ' preview is built.
                            File.Delete(strExcelPath)

                            ' Page 1 is shown with displayErrorMessage True, so a file holding any
                            ' failing row raises the check-file alert at once.
                            Call DisplayProductCostTableList(lstProductCostTable_Data, 1, True)

                        Case Else
                            Dim lstMaterialCostTable_Data As New List(Of ImportMaterialCostTable_Data)

                            If clsBackOfficeSetting.Import_MateiralCost_FromCSVToList(dbUtil, objCnn, strExcelPath, lstMaterialCostTable_Data, strImportErrorMessage) = False Then
                                strImportErrorMessage = BackOfficeReport.GetLanguageText(dtLangData, 7, strLangColumnName, "เกิดข้อผิลพลาดในการ  Upload File") & " : " & strImportErrorMessage
                                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & strImportErrorMessage & "');", True)
                                File.Delete(strExcelPath)
                                Exit Sub
                            End If

                            File.Delete(strExcelPath)

                            Call DisplayMaterialCostTableList(lstMaterialCostTable_Data, 1, True)

                    End Select

                End If

            Else
                ' Clicking Upload with no file chosen only alerts and clears the preview.
                strImportErrorMessage = BackOfficeReport.GetLanguageText(dtLangData, 8, strLangColumnName, "กรุณาเลือก file ที่ต้องการจะ import ก่อน")
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & strImportErrorMessage & "');", True)

                ' With no file chosen, an empty list of the import type is rendered. This also
                ' replaces the stored session list, so a later import click finds no rows.
                Select Case importCostType
                    Case COSTTYPE_PRODUCT
                        Call DisplayProductCostTableList(New List(Of ImportProductCostTable_Data), 0, False)
                    Case Else
                        Call DisplayMaterialCostTableList(New List(Of ImportMaterialCostTable_Data), 0, False)
                End Select
            End If

        Catch ex As Exception
            ' Errors from saving, reading or rendering land here. Single quotes are stripped from
            ' the exception text so the alert's string literal stays closed.
            strImportErrorMessage = BackOfficeReport.GetLanguageText(dtLangData, 9, strLangColumnName, "เกิดข้อผิลพลาดในการ Upload File")
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & strImportErrorMessage & " :" & ex.Message.Replace("'", "") & "');", True)

            ' The preview area is emptied, but the session list from an earlier render is kept.
            responseText.InnerHtml = ""

            ' strExcelPath is still empty if the failure came before the path was built.
            ' File.Exists returns False for an empty path, so nothing is deleted then.
            If File.Exists(strExcelPath) Then
                File.Delete(strExcelPath)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Renders one page of up to 2000 material rows into responseText. It sets the import button
    ''' and the error-only checkbox from the whole list and stores the list in the session for
    ''' paging and import. A pageNo below 1 becomes 1, and one past the last page becomes the last
    ''' page. With displayErrorMessage True, a list holding a failing row also raises an alert.
    ''' </summary>
    Private Sub DisplayMaterialCostTableList(materialCostList As List(Of ImportMaterialCostTable_Data), pageNo As Integer, displayErrorMessage As Boolean)

        Dim intCtrlP As Integer
        Dim intCtrlC As Integer

        ' Page size shared by the row ranges and the pager.
        Dim displayRow As Integer = 2000

        Dim intTotalRecord As Integer = 0
        Dim intTotalPage As Integer = 0
        Dim intStartRecord As Integer = 0
        Dim intEndRecord As Integer = 0

        Dim bDisplayOnlyError As Boolean
        ' Counts the rows drawn, or in error-only mode the failing rows counted up to the page's
        ' end. The pager is added only when it is above 0.
        Dim intCountTotalRow As Integer

        Dim canImportMaterialCostData As Boolean
        Dim stringBuilderTable As StringBuilder

        Dim alertMsg As String

        ' The error-only filter applies only while the checkbox is shown, which happens only after
        ' an earlier render found a failing row.
        If chkDisplayOnlyCanNotImport.Visible = True And chkDisplayOnlyCanNotImport.Checked = True Then
            bDisplayOnlyError = True
        Else
            bDisplayOnlyError = False
        End If

        canImportMaterialCostData = True
        intCountTotalRow = 0

        stringBuilderTable = New StringBuilder

        'Script create table header
        stringBuilderTable.Append("<table border=""1"" class=""blue"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse; width: 100%;"">")
        stringBuilderTable.Append("<thead>")
        stringBuilderTable.Append("<tr class=""smallTdHeader"" style=""height:30px;"">")
        stringBuilderTable.Append("<th align=""center"" style=""width:5%;"">#</th>")
        stringBuilderTable.Append("<th align=""center"" style=""width:10%;"">MaterialCode</th>")
        stringBuilderTable.Append("<th align=""center"" >Material Name</th>")
        stringBuilderTable.Append("<th align=""center"" >Material Cost</th>")
        stringBuilderTable.Append("<th align=""center"" >Unit Name</th>")
        stringBuilderTable.Append("<th align=""center"" >Message</th>")
        stringBuilderTable.Append("</tr>")
        stringBuilderTable.Append("</thead>")

        'Script create table body start

        canImportMaterialCostData = True

        If pageNo <= 0 Then
            pageNo = 1
        End If

        intCtrlC = 0

        ' An empty list skips the body and the pager, leaving only the header row.
        If materialCostList.Count > 0 Then

            ' In error-only mode the total, and so the page count, covers only rows with
            ' CanInsertData False.
            If bDisplayOnlyError Then

                Dim intCountRecord As Integer = 0

                For intCtrlP = 0 To materialCostList.Count - 1
                    If materialCostList(intCtrlP).CanInsertData = False Then
                        intCountRecord = intCountRecord + 1
                    End If
                Next

                intTotalRecord = intCountRecord

            Else
                intTotalRecord = materialCostList.Count
            End If

            'หาจำนวนหน้าทั้งหมด
            intTotalPage = CInt(Math.Ceiling(intTotalRecord / displayRow))

            ' A page past the end, e.g. page 5 of 3, is moved to the last page and starts at index
            ' (3 - 1) * 2000 = 4000.
            If pageNo > intTotalPage Then    'ถ้า page สุดท้ายเต็ม จะได้ pageNo > TotalPage
                pageNo = intTotalPage
                intStartRecord = (intTotalPage - 1) * displayRow

            Else
                intStartRecord = (pageNo - 1) * displayRow
            End If

            ' Only the last page can be short. For 4500 rows page 3 ends at index 4499, while page
            ' 2 runs from 2000 to 3999.
            If pageNo = intTotalPage Then
                intEndRecord = intTotalRecord - 1
            Else
                intEndRecord = intStartRecord + (displayRow - 1)
            End If

            Dim styleText As String = ""
            Dim styleClass As String = "smallText"
            Dim backgoundColor As String = "#eeeeee"

            ' Normal mode walks the list by index from the page's first row to its last.
            If bDisplayOnlyError = False Then

                For intCtrlP = intStartRecord To intEndRecord

                    ' Rows alternate between white and grey, starting with white.
                    If backgoundColor = "#eeeeee" Then
                        backgoundColor = "white"
                    Else
                        backgoundColor = "#eeeeee"
                    End If

                    ' A failing row is drawn in red and also marks the list as not importable.
                    If materialCostList(intCtrlP).CanInsertData = False Then
                        styleText = "color: Red;"
                        canImportMaterialCostData = False
                    Else
                        styleText = ""
                    End If

                    stringBuilderTable.Append("<tr bgColor=""" & backgoundColor & """>")
                    ' The # column shows the row's 1-based place in the whole list, not on the
                    ' page. Text fields are HTML-encoded, and the cost is shown with four
                    ' decimals.
                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """>" & intCtrlP + 1 & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).MaterialCode.ToString) & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).MaterialName.ToString) & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Format(materialCostList(intCtrlP).Cost, "#,##0.0000") & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).UnitName.ToString) & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).ErrorText.ToString) & "</td>")
                    stringBuilderTable.Append("</tr>")

                    intCountTotalRow = intCountTotalRow + 1
                Next
            Else

                Dim intCountRecord As Integer = 0

                ' Error-only mode counts failing rows in list order. It draws those whose count
                ' falls in the page's range and stops once the count passes the range's end. On
                ' page 2 it draws failing rows 2001 to 4000 by count, each still numbered by its
                ' place in the whole list.
                For intCtrlP = 0 To materialCostList.Count - 1
                    If materialCostList(intCtrlP).CanInsertData = False Then
                        If intCountRecord >= intStartRecord And intCountRecord <= intEndRecord Then

                            If backgoundColor = "#eeeeee" Then
                                backgoundColor = "white"
                            Else
                                backgoundColor = "#eeeeee"
                            End If

                            If materialCostList(intCtrlP).CanInsertData = False Then
                                styleText = "color: Red;"
                                canImportMaterialCostData = False
                            Else
                                styleText = ""
                            End If

                            stringBuilderTable.Append("<tr bgColor=""" & backgoundColor & """>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """>" & intCtrlP + 1 & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).MaterialCode.ToString) & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).MaterialName.ToString) & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Format(materialCostList(intCtrlP).Cost, "#,##0.0000") & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).UnitName.ToString) & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(materialCostList(intCtrlP).ErrorText.ToString) & "</td>")
                            stringBuilderTable.Append("</tr>")
                        End If

                        intCountRecord = intCountRecord + 1
                        intCountTotalRow = intCountTotalRow + 1

                        If intCountRecord > intEndRecord Then
                            Exit For
                        End If

                    End If
                Next
            End If
        End If

        ' The pager shows the 1-based range and total, e.g. "View 4001-4500 of 4,500", plus a
        ' select of every page. Changing the select submits the form, and Page_Load reads it back
        ' as ddlDisplay.
        If intCountTotalRow > 0 Then
            stringBuilderTable.Append("<tr style=""height:20px;""><td colspan=""11""></td></tr>")
            stringBuilderTable.Append("<tr>")
            stringBuilderTable.Append("<td colspan=""11"">")
            stringBuilderTable.Append("<div class=""pagination"">")
            stringBuilderTable.Append("<span>View  " & intStartRecord + 1 & "-" & intEndRecord + 1 & " of " & Format(intTotalRecord, "#,##0") & "</span>  ")
            stringBuilderTable.Append("<span>  Page</span>")
            stringBuilderTable.Append("<select name=""ddlDisplay"" id=""ddlDisplay"" style=""width:50px;"" onchange=""submit()"">")
            For intCtrlC = 1 To intTotalPage
                If intCtrlC = pageNo Then
                    stringBuilderTable.Append("<option value=""" & intCtrlC & """ selected=""selected"">" & intCtrlC & "</option>")
                Else
                    stringBuilderTable.Append("<option value=""" & intCtrlC & """>" & intCtrlC & "</option>")
                End If
            Next
            stringBuilderTable.Append("</select>")
            stringBuilderTable.Append("</div>")
            stringBuilderTable.Append("</td>")
            stringBuilderTable.Append("</tr>")

        End If

        stringBuilderTable.Append("</table>")
        responseText.InnerHtml = stringBuilderTable.ToString

        ' A failing row on any page, rendered or not, or an empty list, disables the import
        ' button. The error-only checkbox is shown only when the list holds a failing row.
        If materialCostList.Exists(Function(costRow) costRow.CanInsertData = False) Then
            canImportMaterialCostData = False
        End If

        ' This state is worked out from the whole list and overrides the disabled button set in
        ' Page_Load.
        If canImportMaterialCostData = False Then
            cmdImportfile.Enabled = False

            If displayErrorMessage = True Then
                alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 10, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ตรวจสอบ file ที่ใช้ในการ Import อีกครั้ง")
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)
            End If

            ' Showing the checkbox lets the next postback filter the table to failing rows.
            chkDisplayOnlyCanNotImport.Visible = True

        Else
            If materialCostList.Count = 0 Then
                cmdImportfile.Enabled = False
                chkDisplayOnlyCanNotImport.Visible = False
            Else
                cmdImportfile.Enabled = True
                chkDisplayOnlyCanNotImport.Visible = False
            End If

        End If

        ' Page_Load pages through this stored list and cmdImportFile_Click imports it. An empty
        ' list stored here makes a later import click report no data.
        Session("CostTableListFromFile") = materialCostList

    End Sub

    ''' <summary>
    ''' Product version of DisplayMaterialCostTableList, with the same paging, button, alert and
    ''' session rules. It adds Cost Month and Cost Year columns when any row has
    ''' ImportProductCostGroupID -1.
    ''' </summary>
    Private Sub DisplayProductCostTableList(productCostList As List(Of ImportProductCostTable_Data), pageNo As Integer, displayErrorMessage As Boolean)
        Dim intCtrlP As Integer
        Dim intCtrlC As Integer

        Dim displayRow As Integer = 2000

        Dim intTotalRecord As Integer = 0
        Dim intTotalPage As Integer = 0
        Dim intStartRecord As Integer = 0
        Dim intEndRecord As Integer = 0

        Dim bDisplayOnlyError As Boolean
        Dim intCountTotalRow As Integer

        Dim canImportProductCostData As Boolean
        Dim stringBuilderTable As StringBuilder

        Dim alertMsg As String

        If chkDisplayOnlyCanNotImport.Visible = True And chkDisplayOnlyCanNotImport.Checked = True Then
            bDisplayOnlyError = True
        Else
            bDisplayOnlyError = False
        End If

        canImportProductCostData = True
        intCountTotalRow = 0

        stringBuilderTable = New StringBuilder

        ' One row with group ID -1 adds the two columns to the whole table; rows with any other
        ' group ID then show "-" in them.
        Dim bIsNormalGroup As Boolean = False
        For intCtrlP = 0 To productCostList.Count - 1
            If productCostList(intCtrlP).ImportProductCostGroupID = -1 Then
                bIsNormalGroup = True
                Exit For
            End If
        Next

        'Script create table header
        stringBuilderTable.Append("<table border=""1"" class=""blue"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse; width: 100%;"">")
        stringBuilderTable.Append("<thead>")
        stringBuilderTable.Append("<tr class=""smallTdHeader"" style=""height:30px;"">")
        stringBuilderTable.Append("<th align=""center"" style=""width:5%;"">#</th>")
        stringBuilderTable.Append("<th align=""center"" style=""width:10%;"">ProductCode</th>")
        stringBuilderTable.Append("<th align=""center"" >Product Name</th>")
        stringBuilderTable.Append("<th align=""center"" style=""width:15%;"" >Product Cost</th>")
        If bIsNormalGroup = True Then
            stringBuilderTable.Append("<th align=""center"" style=""width:8%;"" >Cost Month</th>")
            stringBuilderTable.Append("<th align=""center"" style=""width:8%;"" >Cost Year</th>")
        End If
        stringBuilderTable.Append("<th align=""center"" >Message</th>")
        stringBuilderTable.Append("</tr>")
        stringBuilderTable.Append("</thead>")

        'Script create table body start

        canImportProductCostData = True

        If pageNo <= 0 Then
            pageNo = 1
        End If

        intCtrlC = 0

        If productCostList.Count > 0 Then

            If bDisplayOnlyError Then

                Dim intCountRecord As Integer = 0

                For intCtrlP = 0 To productCostList.Count - 1
                    If productCostList(intCtrlP).CanInsertData = False Then
                        intCountRecord = intCountRecord + 1
                    End If
                Next

                intTotalRecord = intCountRecord

            Else
                intTotalRecord = productCostList.Count
            End If

            'หาจำนวนหน้าทั้งหมด
            intTotalPage = CInt(Math.Ceiling(intTotalRecord / displayRow))

            ' Same clamp as the material list, e.g. page 4 of 2 pages becomes page 2, starting at
            ' index 2000.
            If pageNo > intTotalPage Then    'ถ้า page สุดท้ายเต็ม จะได้ pageNo > TotalPage
                pageNo = intTotalPage
                intStartRecord = (intTotalPage - 1) * displayRow

            Else
                intStartRecord = (pageNo - 1) * displayRow
            End If

            If pageNo = intTotalPage Then
                intEndRecord = intTotalRecord - 1
            Else
                intEndRecord = intStartRecord + (displayRow - 1)
            End If

            Dim styleText As String = ""
            Dim styleClass As String = "smallText"
            Dim backgoundColor As String = "#eeeeee"

            If bDisplayOnlyError = False Then

                For intCtrlP = intStartRecord To intEndRecord

                    If backgoundColor = "#eeeeee" Then
                        backgoundColor = "white"
                    Else
                        backgoundColor = "#eeeeee"
                    End If

                    If productCostList(intCtrlP).CanInsertData = False Then
                        styleText = "color: Red;"
                        canImportProductCostData = False
                    Else
                        styleText = ""
                    End If

                    stringBuilderTable.Append("<tr bgColor=""" & backgoundColor & """>")
                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """>" & intCtrlP + 1 & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ProductCode.ToString) & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ProductName.ToString) & "</td>")
                    stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Format(productCostList(intCtrlP).Cost, "#,##0.0000") & "</td>")
                    ' Month and year are written as they are, without HTML encoding, and only for
                    ' rows with group ID -1.
                    If bIsNormalGroup Then
                        If productCostList(intCtrlP).ImportProductCostGroupID = -1 Then
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & productCostList(intCtrlP).CostMonth & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & productCostList(intCtrlP).CostYear & "</td>")
                        Else
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>-</td>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>-</td>")
                        End If
                    End If
                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ErrorText.ToString) & "</td>")
                    stringBuilderTable.Append("</tr>")

                    intCountTotalRow = intCountTotalRow + 1
                Next
            Else

                Dim intCountRecord As Integer = 0

                ' Same error-only paging as the material list: failing rows are counted in order,
                ' and only those in the page's range are drawn.
                For intCtrlP = 0 To productCostList.Count - 1
                    If productCostList(intCtrlP).CanInsertData = False Then
                        If intCountRecord >= intStartRecord And intCountRecord <= intEndRecord Then

                            If backgoundColor = "#eeeeee" Then
                                backgoundColor = "white"
                            Else
                                backgoundColor = "#eeeeee"
                            End If

                            If productCostList(intCtrlP).CanInsertData = False Then
                                styleText = "color: Red;"
                                canImportProductCostData = False
                            Else
                                styleText = ""
                            End If

                            stringBuilderTable.Append("<tr bgColor=""" & backgoundColor & """>")
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """>" & intCtrlP + 1 & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ProductCode.ToString) & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ProductName.ToString) & "</td>")
                            stringBuilderTable.Append("<td style=""text-align:left;" & styleText & """ class=""" & styleClass & """>" & Format(productCostList(intCtrlP).Cost, "#,##0.0000") & "</td>")
                            If bIsNormalGroup Then
                                If productCostList(intCtrlP).ImportProductCostGroupID = -1 Then
                                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & productCostList(intCtrlP).CostMonth & "</td>")
                                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & productCostList(intCtrlP).CostYear & "</td>")
                                Else
                                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>-</td>")
                                    stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>-</td>")
                                End If
                            End If
                            stringBuilderTable.Append("<td style=""text-align:center;" & styleText & """ class=""" & styleClass & """>" & Server.HtmlEncode(productCostList(intCtrlP).ErrorText.ToString) & "</td>")
                            stringBuilderTable.Append("</tr>")
                        End If

                        intCountRecord = intCountRecord + 1
                        intCountTotalRow = intCountTotalRow + 1

                        If intCountRecord > intEndRecord Then
                            Exit For
                        End If

                    End If
                Next
            End If
        End If

        ' Same pager as the material list. It reuses the ddlDisplay name, which Page_Load reads on
        ' the next postback.
        If intCountTotalRow > 0 Then
            stringBuilderTable.Append("<tr style=""height:20px;""><td colspan=""11""></td></tr>")
            stringBuilderTable.Append("<tr>")
            stringBuilderTable.Append("<td colspan=""11"">")
            stringBuilderTable.Append("<div class=""pagination"">")
            stringBuilderTable.Append("<span>View  " & intStartRecord + 1 & "-" & intEndRecord + 1 & " of " & Format(intTotalRecord, "#,##0") & "</span>  ")
            stringBuilderTable.Append("<span>  Page</span>")
            stringBuilderTable.Append("<select name=""ddlDisplay"" id=""ddlDisplay"" style=""width:50px;"" onchange=""submit()"">")
            For intCtrlC = 1 To intTotalPage
                If intCtrlC = pageNo Then
                    stringBuilderTable.Append("<option value=""" & intCtrlC & """ selected=""selected"">" & intCtrlC & "</option>")
                Else
                    stringBuilderTable.Append("<option value=""" & intCtrlC & """>" & intCtrlC & "</option>")
                End If
            Next
            stringBuilderTable.Append("</select>")
            stringBuilderTable.Append("</div>")
            stringBuilderTable.Append("</td>")
            stringBuilderTable.Append("</tr>")

        End If

        stringBuilderTable.Append("</table>")
        responseText.InnerHtml = stringBuilderTable.ToString

        ' A failing row on any page, rendered or not, keeps the import button disabled.
        If productCostList.Exists(Function(costRow) costRow.CanInsertData = False) Then
            canImportProductCostData = False
        End If

        ' As with materials, any failing row disables import and alerts when the caller asks.
        ' Otherwise import is enabled only for a non-empty list.
        If canImportProductCostData = False Then
            cmdImportfile.Enabled = False

            If displayErrorMessage = True Then
                alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 10, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ตรวจสอบ file ที่ใช้ในการ Import อีกครั้ง")
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)
            End If

            chkDisplayOnlyCanNotImport.Visible = True

        Else
            If productCostList.Count = 0 Then
                cmdImportfile.Enabled = False
                chkDisplayOnlyCanNotImport.Visible = False
            Else
                cmdImportfile.Enabled = True
                chkDisplayOnlyCanNotImport.Visible = False
            End If

        End If

        ' Replaces whichever list, material or product, was last stored under the shared session
        ' key.
        Session("CostTableListFromFile") = productCostList

    End Sub

    ''' <summary>
    ''' Imports the previewed rows from the session into the cost group after the client confirm.
    ''' The checks run in order: a session list of the current type, a non-empty list, then a group
    ''' ID other than 0. Each failed check alerts and stops before any database call.
    ''' </summary>
    Protected Sub cmdImportFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdImportfile.Click
        Dim strErrorMessage As String = ""
        Dim alertMsg As String
        Dim lstMaterialCostTable_Data As New List(Of ImportMaterialCostTable_Data)
        Dim lstProductCostTable_Data As New List(Of ImportProductCostTable_Data)

        Select Case importCostType
            Case COSTTYPE_PRODUCT
                ' TryCast returns Nothing when the session is empty or holds the other type's
                ' list, e.g. a material preview followed by a product import. That is treated as
                ' missing data, and an empty table is shown.
                lstProductCostTable_Data = TryCast(Session("CostTableListFromFile"), List(Of ImportProductCostTable_Data))
                If lstProductCostTable_Data Is Nothing Then
                    alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ไม่พบข้อมูลในการ import file")
                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)

                    Call DisplayProductCostTableList(New List(Of ImportProductCostTable_Data), 0, False)

                    Exit Sub
                ElseIf lstProductCostTable_Data.Count = 0 Then
                    alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ไม่พบข้อมูลในการ import file")
                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)

                    Exit Sub
                End If

            Case Else

                lstMaterialCostTable_Data = TryCast(Session("CostTableListFromFile"), List(Of ImportMaterialCostTable_Data))
                If lstMaterialCostTable_Data Is Nothing Then
                    alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ไม่พบข้อมูลในการ import file")
                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)

                    Call DisplayMaterialCostTableList(New List(Of ImportMaterialCostTable_Data), 0, False)

                    Exit Sub
                ElseIf lstMaterialCostTable_Data.Count = 0 Then
                    alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 11, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ไม่พบข้อมูลในการ import file")
                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)

                    Exit Sub
                End If

        End Select

        ' Group 0 comes from a missing or non-numeric CostGroupID, and the import stops here.
        If importCostGroupID = 0 Then
            alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 12, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File ไม่พบข้อมูลกลุ่มต้นทุนวัตถุดิบที่ต้องการ import")
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)

            Exit Sub
        End If

        ' CInt of a missing StaffID session value gives 0, which is passed on as the user.
        Dim userID As Integer = CInt(Session("StaffID"))

        Try
            Select Case importCostType
                Case COSTTYPE_PRODUCT
                    ' On success the browser is sent back to the cost table page. On False, the
                    ' error text returned by the import method is added to the alert and the page
                    ' stays.
                    If clsBackOfficeSetting.Import_ProductCost_AddProductCostList(dbUtil, objCnn, importCostGroupID, lstProductCostTable_Data, userID, strErrorMessage) = True Then
                        Response.Redirect(strCostTableURL)
                    Else
                        alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File") & " : " & strErrorMessage
                        ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)
                    End If

                Case Else
                    If clsBackOfficeSetting.Import_MateiralCost_AddMaterialCostList(dbUtil, objCnn, importCostGroupID, lstMaterialCostTable_Data, userID, strErrorMessage) = True Then
                        Response.Redirect(strCostTableURL)
                    Else
                        alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File") & " : " & strErrorMessage
                        ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)
                    End If
            End Select

        Catch ex As Exception
            ' Single quotes are removed from the exception text so the alert script stays a valid
            ' string.
            alertMsg = BackOfficeReport.GetLanguageText(dtLangData, 13, strLangColumnName, "เกิดข้อผิลพลาดในการ Import File") & " : " & ex.Message.Replace("'", "")
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & alertMsg & "');", True)
        End Try

    End Sub

End Class
