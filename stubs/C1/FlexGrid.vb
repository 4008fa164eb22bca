' Stands in for ComponentOne FlexGrid's shared types (namespace C1.Win.C1FlexGrid): the column
' collection, the columns and the enums the program names.
Namespace C1.Win.C1FlexGrid

    Public Enum TextAlignEnum
        LeftCenter = 1
        CenterCenter = 4
        RightCenter = 7
        GeneralCenter = 10
    End Enum

    Public Enum AggregateEnum
        Sum = 2
    End Enum

    Public Enum FileFormatEnum
        TextComma = 0
    End Enum

    <Flags>
    Public Enum FileFlags
        IncludeFixedCells = 1
    End Enum

    Public Enum HighLightEnum
        Never = 0
        Always = 1
    End Enum

    Public Enum VisualStyle
        Custom = 0
        Office2010Blue = 1
    End Enum

    ''' <summary>What rows and columns share: the alignment of their cells.</summary>
    Public MustInherit Class RowCol
        Public Property TextAlign As TextAlignEnum = TextAlignEnum.GeneralCenter
        Public Property TextAlignFixed As TextAlignEnum = TextAlignEnum.GeneralCenter
    End Class

    ''' <summary>A grid column. Caption is the text of the column's cell in row 0.</summary>
    Public Class Column
        Inherits RowCol
        Private ReadOnly mGrid As Classic.C1FlexGridClassic
        Friend Hidden As Boolean
        Friend Data As Object
        Private mWidth As Integer = -1

        Friend Sub New(grid As Classic.C1FlexGridClassic)
            mGrid = grid
        End Sub

        Public Property Name As String = ""

        Public Property Caption As String
            Get
                If mGrid.Rows = 0 Then Return ""
                Return mGrid.TextMatrix(0, mGrid.ColumnCollection.IndexOf(Me))
            End Get
            Set(value As String)
                If mGrid.Rows = 0 Then Exit Property
                mGrid(0, mGrid.ColumnCollection.IndexOf(Me)) = value
            End Set
        End Property

        ''' <summary>The width in pixels; a column never given one has the grid's default width.</summary>
        Public Property Width As Integer
            Get
                If mWidth < 0 Then Return Classic.C1FlexGridClassic.DefaultColWidth
                Return mWidth
            End Get
            Set(value As Integer)
                mWidth = value
                mGrid.Invalidate()
            End Set
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly mGrid As Classic.C1FlexGridClassic
        Friend ReadOnly List As New List(Of Column)

        Friend Sub New(grid As Classic.C1FlexGridClassic)
            mGrid = grid
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                Return List(index)
            End Get
        End Property

        Friend Function IndexOf(col As Column) As Integer
            Return List.IndexOf(col)
        End Function

        ''' <summary>The first column whose Name matches, ignoring case; -1 when none does.</summary>
        Public Function IndexOf(name As String) As Integer
            If String.IsNullOrEmpty(name) Then Return -1
            For i As Integer = 0 To List.Count - 1
                If String.Equals(List(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Sub Remove(index As Integer)
            mGrid.RemoveColumn(index)
        End Sub
    End Class

End Namespace
