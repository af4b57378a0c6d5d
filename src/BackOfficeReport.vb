Namespace POSBackOfficeReport

    Public Class BackOfficeReport

        ''' <summary>
        ''' Reads the language file langPath + langFile, a list of texts each with its page
        ''' Prefix, its ID and one column a language (lang1, lang2), and returns the texts of
        ''' table tableNo (from 1) that belong to the page langPrefix.
        ''' </summary>
        Public Shared Function GetLanguageDataTable(langPath As String, langFile As String, langPrefix As String, tableNo As Integer) As DataTable
            Dim dsLang As New DataSet
            dsLang.ReadXml(System.IO.Path.Combine(langPath, langFile))

            Dim dtLang As DataTable = dsLang.Tables(tableNo - 1)
            For Each drLang As DataRow In dtLang.Select()
                If drLang("Prefix").ToString <> langPrefix Then
                    dtLang.Rows.Remove(drLang)
                End If
            Next
            Return dtLang
        End Function

        ''' <summary>
        ''' The text of textID in the column langColumnName, or defaultText where the table has no
        ''' such column or no text for that ID.
        ''' </summary>
        Public Shared Function GetLanguageText(dtLang As DataTable, textID As Integer, langColumnName As String, defaultText As String) As String
            If dtLang Is Nothing OrElse Not dtLang.Columns.Contains(langColumnName) Then
                Return defaultText
            End If

            For Each drLang As DataRow In dtLang.Rows
                If drLang("ID").ToString = textID.ToString AndAlso drLang(langColumnName).ToString <> "" Then
                    Return drLang(langColumnName).ToString
                End If
            Next
            Return defaultText
        End Function

    End Class

End Namespace
