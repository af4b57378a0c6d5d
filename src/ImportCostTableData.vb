Namespace BackOfficeSettingSQL

    ''' <summary>
    ''' One line of an uploaded material cost file, with the material's name and unit, or the
    ''' ErrorText that keeps it from being imported.
    ''' </summary>
    Public Class ImportMaterialCostTable_Data
        Public MaterialCode As String = ""
        Public MaterialName As String = ""
        Public Cost As Decimal
        Public UnitName As String = ""
        Public ErrorText As String = ""
        Public CanInsertData As Boolean
    End Class

    ''' <summary>
    ''' One line of an uploaded product cost file. ImportProductCostGroupID is -1 for a monthly
    ''' cost (CostMonth, CostYear) and 0 for a cost without a month.
    ''' </summary>
    Public Class ImportProductCostTable_Data
        Public ProductCode As String = ""
        Public ProductName As String = ""
        Public Cost As Decimal
        Public CostMonth As Integer
        Public CostYear As Integer
        Public ImportProductCostGroupID As Integer
        Public ErrorText As String = ""
        Public CanInsertData As Boolean
    End Class

End Namespace
