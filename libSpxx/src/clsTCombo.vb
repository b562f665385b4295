''' <summary>
''' 用参数表的行填充ComboBox或CheckedListBox
''' </summary>
Public Class clsTCombo

    '清空target.Items后, 每个CS_TypeName = strTypeName的行加一项(CS_ParaName); 返回项数
    Public Function SetComboBox(ByVal dsIn As dsCsb, ByVal target As Object, ByVal strTypeName As String) As Integer
        Try
            ' target is Object, so Items is resolved late; any object without an IList-compatible
            ' Items fails here, and the method returns -1.
            Dim items As IList = target.Items
            items.Clear()
            For Each strName As String In GetParaNames(dsIn, strTypeName)
                items.Add(strName)
            Next
            Return items.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '参数表中CS_TypeName = strTypeName的各行的CS_ParaName
    Friend Shared Function GetParaNames(ByVal dsIn As dsCsb, ByVal strTypeName As String) As List(Of String)
        ' Convert.ToString turns DBNull into "", so rows with an empty type name match only when
        ' strTypeName is ""; the names keep the table's row order.
        Return (From row As DataRow In dsIn.参数表.Rows _
                Where Convert.ToString(row("CS_TypeName")) = strTypeName _
                Select Convert.ToString(row("CS_ParaName"))).ToList()
    End Function
End Class
