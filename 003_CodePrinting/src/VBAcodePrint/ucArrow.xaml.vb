' WPF user control with Angle and Points dependency properties. Points defaults to ArrowPoints, a
' seven-point outline whose shaft runs from x 10 to 40 and whose head reaches 60,20. Angle has no
' metadata, so it defaults to 0.
Imports System.Windows
Imports System.Windows.Controls

Namespace VBAcodePrint
Partial Public Class ucArrow : Inherits UserControl

    ''' <summary>
    ''' Must stay declared before PointsProperty, because its value is copied into the default
    ''' metadata when PointsProperty registers. Changing it later does not change that default.
    ''' </summary>
    Public Shared ArrowPoints As String = "10 10, 40 10, 40 0, 60 20, 40 40, 40 30, 10 30"

    Public Shared ReadOnly AngleProperty As DependencyProperty = DependencyProperty.Register("Angle", GetType(Integer), GetType(ucArrow))
    Public Shared ReadOnly PointsProperty As DependencyProperty = DependencyProperty.Register("Points", GetType(String), GetType(ucArrow), New PropertyMetadata(ArrowPoints))

    Public Property Angle() As Integer
        Get
            Return CType(GetValue(AngleProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(AngleProperty, value)
        End Set
    End Property

    Public Property Points() As String
        Get
            Return CStr(Me.GetValue(PointsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(PointsProperty, value)
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub


End Class
End Namespace
