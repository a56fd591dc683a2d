' Stand-in for ComponentOne's C1TrueDBGrid, the commercial grid, which no registry serves: a grid
' that draws nothing and holds only the members that the library calls. Its rows are one data row
' per DataView row; a caller may put group and footer rows among them, as the real grid's grouping
' does, and a collapsed group row holds its data rows until ExpandGroupRow shows them after it.
Imports System.Collections.ObjectModel

Namespace C1.Win.C1TrueDBGrid
    Public Enum RowTypeEnum
        DataRow
        CollapsedGroupRow
        ExpandedGroupRow
        FooterRow
    End Enum

    Public Class C1TrueDBGrid
        Inherits Control

        Friend ReadOnly Righe As New List(Of SplitRow)
        Public ReadOnly Property Columns As New C1DataColumnCollection(Me)
        Public ReadOnly Property Splits As New List(Of Split) From {New Split(Me)}
        ''' <summary>Index of the current row, as the rows are shown.</summary>
        Public Property Row As Integer

        Private _dataSource As Object
        ''' <summary>A DataView; setting it shows one data row per DataView row.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Righe.Clear()
                For i As Integer = 0 To CType(value, DataView).Count - 1
                    Righe.Add(New SplitRow With {.DataIndex = i})
                Next
            End Set
        End Property
        ''' <summary>The data rows, without group and footer rows.</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                Return CType(DataSource, DataView).Count
            End Get
        End Property
        Public Sub ExpandGroupRow(row As Integer)
            With Righe(row)
                .RowType = RowTypeEnum.ExpandedGroupRow
                Righe.InsertRange(row + 1, .GroupRows)
                .GroupRows.Clear()
            End With
        End Sub
    End Class

    Public Class Split
        Public Caption As String
        ''' <summary>The grid's rows as shown; every split shows the same rows.</summary>
        Public ReadOnly Rows As List(Of SplitRow)
        Public Sub New(grid As C1TrueDBGrid)
            Rows = grid.Righe
        End Sub
    End Class

    Public Class SplitRow
        Public RowType As RowTypeEnum = RowTypeEnum.DataRow
        ''' <summary>For a data row, its index in the DataView.</summary>
        Public DataIndex As Integer
        ''' <summary>For a collapsed group row, the rows it holds hidden.</summary>
        Public ReadOnly GroupRows As New List(Of SplitRow)
    End Class

    Public Class C1DataColumnCollection
        Inherits Collection(Of C1DataColumn)
        Private ReadOnly _grid As C1TrueDBGrid
        Friend Sub New(grid As C1TrueDBGrid)
            _grid = grid
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
            item.Grid = _grid
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class C1DataColumn
        Friend Grid As C1TrueDBGrid
        Public DataField As String = ""
        Public Caption As String = ""
        ''' <summary>The DataField's value in the grid's current row.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return CType(Grid.DataSource, DataView)(Grid.Righe(Grid.Row).DataIndex)(DataField)
            End Get
        End Property
    End Class
End Namespace
