Imports System.Reflection

Namespace pub

    ''' <summary>
    ''' The base of the libraries' typed DataTables: the columns come from a list such as
    ''' "操作ID,数量:Decimal,操作时间:DateTime,标志:Int32:0" (String when no type is given; a third part is
    ''' the column's default), rows are built as TRow, and the typed table may name a primary key.
    ''' </summary>
    Public Class clsTDataTable(Of TRow As DataRow)
        Inherits DataTable
        Implements IEnumerable(Of TRow)

        Public Sub New()
        End Sub

        Public Sub New(ByVal strTableName As String, ByVal strColumns As String, Optional ByVal strKey As String = "")
            TableName = strTableName
            For Each strCol As String In strColumns.Split(","c)
                Dim lstPart() As String = strCol.Trim().Split(":"c)
                Dim strType As String = If(lstPart.Length > 1, lstPart(1), "String")
                Columns.Add(lstPart(0), Type.GetType("System." & strType))
                If lstPart.Length > 2 Then Columns(lstPart(0)).DefaultValue = lstPart(2)
            Next
            If strKey.Length > 0 Then PrimaryKey = New DataColumn() {Columns(strKey)}
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As TRow
            Get
                Return CType(Rows(index), TRow)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of TRow) Implements IEnumerable(Of TRow).GetEnumerator
            Return Rows.Cast(Of TRow)().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return Rows.GetEnumerator()
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return CType(Activator.CreateInstance(Me.GetType()), DataTable)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {builder}, Nothing), DataRow)
        End Function
    End Class

End Namespace
