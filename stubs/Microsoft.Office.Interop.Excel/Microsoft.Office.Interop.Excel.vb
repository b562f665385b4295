' Stand-in for Microsoft Excel's interop assembly: these machines have no Excel and no COM.
' Only the types and members bizSpxx.pub calls (export of the product template, import of a
' sheet). Cells are kept in memory; Worksheet.SaveAs writes them as tab-separated UTF-8 text,
' one line per row, and Workbooks.Open reads such a file back (every value as a String, an
' empty field as an empty cell). A new workbook has one worksheet.

Public Class Application
    Friend mActiveWorkbook As Workbook

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Workbooks As Workbooks

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return mActiveWorkbook
        End Get
    End Property

    ''' <summary>The worksheets of the active workbook.</summary>
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return mActiveWorkbook.Worksheets
        End Get
    End Property
End Class

Public Class ApplicationClass
    Inherits Application
End Class

Public Class Workbooks
    Private mApplication As Application

    Friend Sub New(ByVal appIn As Application)
        mApplication = appIn
    End Sub

    Public Function Add() As Workbook
        mApplication.mActiveWorkbook = New Workbook(mApplication)
        Return mApplication.mActiveWorkbook
    End Function

    Public Function Open(ByVal Filename As String) As Workbook
        Dim wkbNew As Workbook = Add()
        Dim wksFirst As Worksheet = wkbNew.Worksheets.Item(1)
        Dim strLines() As String = File.ReadAllLines(Filename, System.Text.Encoding.UTF8)
        For iRow As Integer = 1 To strLines.Length
            Dim strFields() As String = strLines(iRow - 1).Split(ControlChars.Tab)
            For iCol As Integer = 1 To strFields.Length
                If strFields(iCol - 1) <> "" Then wksFirst.Cell(iRow, iCol) = strFields(iCol - 1)
            Next
        Next
        Return wkbNew
    End Function
End Class

Public Class Workbook
    Friend Sub New(ByVal appIn As Application)
        Application = appIn
    End Sub

    Public ReadOnly Property Application As Application

    Public ReadOnly Property Worksheets As New Sheets

    Public Sub Close()
        If Application.mActiveWorkbook Is Me Then Application.mActiveWorkbook = Nothing
    End Sub
End Class

Public Class Sheets
    Private mSheets() As Worksheet = {New Worksheet}

    ''' <summary>Index counts from 1, as in Excel.</summary>
    Public ReadOnly Property Item(ByVal Index As Object) As Object
        Get
            Return mSheets(CInt(Index) - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private mRows As New List(Of List(Of Object))

    ''' <summary>All cells of the sheet (Excel's size); Cells(row, column) gives one cell.</summary>
    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 1, 1, 1048576, 16384)
        End Get
    End Property

    ''' <summary>From A1 to the last row and column holding a cell.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Dim iCols As Integer = 0
            For Each lstRow As List(Of Object) In mRows
                iCols = Math.Max(iCols, lstRow.Count)
            Next
            Return New Range(Me, 1, 1, mRows.Count, iCols)
        End Get
    End Property

    Public Sub SaveAs(ByVal Filename As String)
        Dim lstLines As New List(Of String)
        For Each lstRow As List(Of Object) In mRows
            lstLines.Add(String.Join(ControlChars.Tab, lstRow))
        Next
        File.WriteAllLines(Filename, lstLines)
    End Sub

    Friend Property Cell(ByVal iRow As Integer, ByVal iCol As Integer) As Object
        Get
            If iRow > mRows.Count OrElse iCol > mRows(iRow - 1).Count Then Return Nothing
            Return mRows(iRow - 1)(iCol - 1)
        End Get
        Set(ByVal objValue As Object)
            Do While mRows.Count < iRow
                mRows.Add(New List(Of Object))
            Loop
            Do While mRows(iRow - 1).Count < iCol
                mRows(iRow - 1).Add(Nothing)
            Loop
            mRows(iRow - 1)(iCol - 1) = objValue
        End Set
    End Property
End Class

Public Class Range
    Private mSheet As Worksheet
    Private mRow, mCol, mRowCount, mColCount As Integer

    Friend Sub New(ByVal wksIn As Worksheet, ByVal iRow As Integer, ByVal iCol As Integer, ByVal iRowCount As Integer, ByVal iColCount As Integer)
        mSheet = wksIn
        mRow = iRow
        mCol = iCol
        mRowCount = iRowCount
        mColCount = iColCount
    End Sub

    ''' <summary>The cell at (RowIndex, ColumnIndex), counted from 1 within this range.</summary>
    Default Public ReadOnly Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
        Get
            Return New Range(mSheet, mRow + CInt(RowIndex) - 1, mCol + CInt(ColumnIndex) - 1, 1, 1)
        End Get
    End Property

    ''' <summary>The value of the range's first cell; Nothing when the cell is empty.</summary>
    Public Property Value As Object
        Get
            Return mSheet.Cell(mRow, mCol)
        End Get
        Set(ByVal objValue As Object)
            mSheet.Cell(mRow, mCol) = objValue
        End Set
    End Property

    ''' <summary>The rows of the range (only counted here: Rows.Count).</summary>
    Public ReadOnly Property Rows As Range
        Get
            Return New Range(mSheet, mRow, mCol, mRowCount, 1)
        End Get
    End Property

    ''' <summary>The columns of the range (only counted here: Columns.Count).</summary>
    Public ReadOnly Property Columns As Range
        Get
            Return New Range(mSheet, mRow, mCol, 1, mColCount)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return mRowCount * mColCount
        End Get
    End Property
End Class
