' Shows a position marker as an outer and inner circle whose colors signal state: IsActive paints
' them green when true and goldenrod when false. Accuracy is only stored, and DefaultSize reports
' the main grid's set dimensions.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Alrevo.Controls
    Public Class PositionMarker

        Private m_IsActive As Boolean
        Private m_Accuracy As Double

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

        ''' <summary>
        ''' Colors change only when this setter runs, so until the first assignment the circles keep
        ''' their XAML colors.
        ''' </summary>
        Public Property IsActive As Boolean
            Get
                Return m_IsActive
            End Get
            Set(value As Boolean)
                m_IsActive = value

                If value Then
                    OuterCircle.Stroke = New SolidColorBrush(Color.FromArgb(255, 0, 128, 0))
                    ' Alpha 69 of 255 makes the outer disc translucent, while the stroke and the
                    ' inner dot stay opaque.
                    OuterCircle.Fill = New SolidColorBrush(Color.FromArgb(69, 0, 128, 0))
                    InnerCircle.Fill = New SolidColorBrush(Color.FromArgb(255, 0, 128, 0))
                Else
                    OuterCircle.Stroke = New SolidColorBrush(Color.FromArgb(255, 218, 165, 32))
                    OuterCircle.Fill = New SolidColorBrush(Color.FromArgb(69, 218, 165, 32))
                    InnerCircle.Fill = New SolidColorBrush(Color.FromArgb(255, 218, 165, 32))
                End If

            End Set
        End Property

        Public Property Accuracy As Double
            Get
                Return m_Accuracy
            End Get
            Set(value As Double)
                m_Accuracy = value
            End Set
        End Property

        Public ReadOnly Property DefaultSize As System.Windows.Size
            Get
                ' Reads the grid's set Width and Height, not its rendered size.
                Return New System.Windows.Size(grdMain.Width, grdMain.Height)
            End Get
        End Property

    End Class
End Namespace
