' Stand-ins for the third-party WinForms control types that the project's code names (C1FlexGrid, C1DockingTab,
' C1DockingTabPage, RibbonButton); the vendor's controls are not available here. Each one is a plain WinForms control.
Namespace C1.Win.C1FlexGrid
    ''' <summary>The grid behind a Foxtable.Table: a DataGridView with the members the code uses.</summary>
    Public Class C1FlexGrid
        Inherits System.Windows.Forms.DataGridView
        Public ReadOnly Property Styles As New CellStyleCollection(Me)
        Public Shadows Property BackColor As System.Drawing.Color
            Get
                Return DefaultCellStyle.BackColor
            End Get
            Set(value As System.Drawing.Color)
                DefaultCellStyle.BackColor = value
            End Set
        End Property

        ''' <summary>Mono places a scroll bar only while laying out, and shows one later while painting: a bar shown so
        ''' stays where it was last placed, over the cells, until the grid is laid out again.</summary>
        Sub New()
            AddHandler HorizontalScrollBar.VisibleChanged, Sub() PerformLayout()
            AddHandler VerticalScrollBar.VisibleChanged, Sub() PerformLayout()
        End Sub

        ''' <summary>Mono keeps the scroll position of a grid that was narrow once and has grown wide enough to hide its
        ''' horizontal scroll bar, so the first columns stay out of sight: with the bar hidden the grid shows its first column.</summary>
        Protected Overrides Sub OnLayout(e As System.Windows.Forms.LayoutEventArgs)
            MyBase.OnLayout(e)
            If HorizontalScrollBar.Visible OrElse HorizontalScrollBar.Value = 0 Then Return
            HorizontalScrollBar.Value = 0
            HorizontalScrollingOffset = 0
        End Sub
    End Class

    Public Class CellStyleCollection
        Private ReadOnly _grid As C1FlexGrid
        Sub New(grid As C1FlexGrid)
            _grid = grid
        End Sub
        Public ReadOnly Property EmptyArea As CellStyle
            Get
                Return New CellStyle(_grid)
            End Get
        End Property
    End Class

    ''' <summary>The style of the grid's empty area (below and right of the cells).</summary>
    Public Class CellStyle
        Private ReadOnly _grid As C1FlexGrid
        Sub New(grid As C1FlexGrid)
            _grid = grid
        End Sub
        Public Property BackColor As System.Drawing.Color
            Get
                Return _grid.BackgroundColor
            End Get
            Set(value As System.Drawing.Color)
                _grid.BackgroundColor = value
            End Set
        End Property
    End Class
End Namespace

Namespace C1.Win.C1Command
    Public Class C1DockingTab
        Inherits System.Windows.Forms.TabControl
        Public Property BorderStyle As System.Windows.Forms.BorderStyle
    End Class

    Public Class C1DockingTabPage
        Inherits System.Windows.Forms.TabPage
    End Class
End Namespace

Namespace C1.Win.C1Ribbon
    Public Class RibbonButton
        Public Property Text As String
    End Class
End Namespace

Namespace C1.C1Excel
End Namespace

Namespace C1.C1Pdf
End Namespace
