Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' DataGridView that fills its background with a linear gradient and sets its own selection and
''' column-header colours when it is created.
''' </summary>
Public Class MyDataGridView
    Inherits DataGridView

    Private m_GradientBackground As Boolean
    Private m_GradientOrientation As LinearGradientMode
    Private m_GradientStartColor As Color
    Private m_GradientEndColor As Color
    ''' <summary>
    ''' Sets stylesheet for Datagridview
    ''' </summary>
    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint and DoubleBuffer makes the grid do all its drawing
        ' in WM_PAINT into an off-screen buffer, so the gradient fill does not flicker.
        ' UpdateStyles applies the new style bits at once.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or _
        ControlStyles.UserPaint, True)
        UpdateStyles()
        ' These go through the properties below, and the stored values become the brush arguments
        ' in PaintBackground.
        GradientStartColor = System.Drawing.Color.Khaki
        GradientEndColor = System.Drawing.Color.SaddleBrown
        GradientOrientation = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        GradientBackground = False
        DefaultCellStyle.SelectionBackColor = Color.LightSkyBlue
        DefaultCellStyle.SelectionForeColor = Color.Black
        ' Header visual styles must be off, or the theme draws the headers and the SlateGray/White
        ' header style set next is ignored.
        EnableHeadersVisualStyles = False
        ColumnHeadersDefaultCellStyle.BackColor = Color.SlateGray
        ColumnHeadersDefaultCellStyle.ForeColor = Color.White
    End Sub
    ''' <summary>
    ''' Gets/sets value use to set was Gradient background is or isn't used
    ''' </summary>
    Public Property GradientBackground() As Boolean
        Get
            Return m_GradientBackground
        End Get
        Set(ByVal value As Boolean)
            ' Every gradient setter stores the value and then invalidates, so the next paint picks
            ' up the change.
            m_GradientBackground = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Gets/sets the mode of the gradient
    ''' </summary>
    <Description("Select Gradient Orientation.")> _
    Public Property GradientOrientation() As LinearGradientMode
        Get
            Return m_GradientOrientation
        End Get
        Set(ByVal value As LinearGradientMode)
            m_GradientOrientation = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the starting color of the gradient
    ''' </summary>
    <Description("Starting Gradient Color.")> _
    Public Property GradientStartColor() As Color
        Get
            Return m_GradientStartColor
        End Get
        Set(ByVal value As Color)
            m_GradientStartColor = value
            Invalidate()
        End Set
    End Property

    <Description("Ending Gradient Color.")> _
    Public Property GradientEndColor() As Color
        Get
            Return m_GradientEndColor
        End Get
        Set(ByVal value As Color)
            m_GradientEndColor = value
            Invalidate()
        End Set
    End Property

    Public Overrides Function AdjustColumnHeaderBorderStyle(ByVal dataGridViewAdvancedBorderStyleInput As _
         System.Windows.Forms.DataGridViewAdvancedBorderStyle, _
         ByVal dataGridViewAdvancedBorderStylePlaceholder As System.Windows.Forms.DataGridViewAdvancedBorderStyle, _
         ByVal isFirstDisplayedColumn As Boolean, ByVal isLastVisibleColumn As Boolean) _
         As DataGridViewAdvancedBorderStyle

        ' Passes all arguments straight to the base class, so header borders keep their default
        ' adjustment.
        Return MyBase.AdjustColumnHeaderBorderStyle(dataGridViewAdvancedBorderStyleInput, dataGridViewAdvancedBorderStylePlaceholder, isFirstDisplayedColumn, isLastVisibleColumn)
    End Function

    Protected Overrides Sub PaintBackground(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal gridBounds As System.Drawing.Rectangle)

        ' The brush spans clipBounds, so the gradient runs from start to end colour across the
        ' area being repainted rather than across gridBounds.
        Dim brush As New LinearGradientBrush(clipBounds, m_GradientStartColor, m_GradientEndColor, m_GradientOrientation)

        'Paint the background
        graphics.FillRectangle(brush, clipBounds)

        'Dispose of brush
        brush.Dispose()


    End Sub
End Class
