' Stand-in for ComponentOne's C1Preview library (not available here): styles.
' A value not set on a style is taken from its Parent, then its AmbientParent.
Namespace C1.C1Preview

    Public Class Style
        Private ReadOnly m_Values As New Dictionary(Of String, Object)
        Private ReadOnly m_Children As StyleCollection

        Public Sub New()
            m_Children = New StyleCollection(Me)
        End Sub

        Public Property Parent As Style
        Public Property AmbientParent As Style

        Public ReadOnly Property Children As StyleCollection
            Get
                Return m_Children
            End Get
        End Property

        Private Function GetValue(Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Dim value As Object = Nothing
            If m_Values.TryGetValue(name, value) Then Return CType(value, T)
            If Parent IsNot Nothing Then Return Parent.GetValue(name, defaultValue)
            If AmbientParent IsNot Nothing Then Return AmbientParent.GetValue(name, defaultValue)
            Return defaultValue
        End Function

        Private Sub SetValue(ByVal name As String, ByVal value As Object)
            m_Values(name) = value
        End Sub

        Public Property BackColor As Color
            Get
                Return GetValue("BackColor", Color.Transparent)
            End Get
            Set(ByVal value As Color)
                SetValue("BackColor", value)
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return GetValue("TextColor", Color.Black)
            End Get
            Set(ByVal value As Color)
                SetValue("TextColor", value)
            End Set
        End Property

        Public Property ShapeFillColor As Color
            Get
                Return GetValue("ShapeFillColor", Color.Transparent)
            End Get
            Set(ByVal value As Color)
                SetValue("ShapeFillColor", value)
            End Set
        End Property

        Public Property ShapeLine As LineDef
            Get
                Return GetValue(Of LineDef)("ShapeLine", Nothing)
            End Get
            Set(ByVal value As LineDef)
                SetValue("ShapeLine", value)
            End Set
        End Property

        Public Property FontName As String
            Get
                Return GetValue("FontName", "Arial")
            End Get
            Set(ByVal value As String)
                SetValue("FontName", value)
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return GetValue("FontSize", 10.0F)
            End Get
            Set(ByVal value As Single)
                SetValue("FontSize", value)
            End Set
        End Property

        Public Property FontBold As Boolean
            Get
                Return GetValue("FontBold", False)
            End Get
            Set(ByVal value As Boolean)
                SetValue("FontBold", value)
            End Set
        End Property

        Public Property FontItalic As Boolean
            Get
                Return GetValue("FontItalic", False)
            End Get
            Set(ByVal value As Boolean)
                SetValue("FontItalic", value)
            End Set
        End Property

        Public Property FontUnderline As Boolean
            Get
                Return GetValue("FontUnderline", False)
            End Get
            Set(ByVal value As Boolean)
                SetValue("FontUnderline", value)
            End Set
        End Property

        ''' <summary>The font made of FontName, FontSize and the bold, italic and underline flags.</summary>
        Public Property Font As Font
            Get
                Dim fs As FontStyle = FontStyle.Regular
                If FontBold Then fs = fs Or FontStyle.Bold
                If FontItalic Then fs = fs Or FontStyle.Italic
                If FontUnderline Then fs = fs Or FontStyle.Underline
                Return New Font(FontName, FontSize, fs)
            End Get
            Set(ByVal value As Font)
                FontName = value.Name
                FontSize = value.SizeInPoints
                FontBold = value.Bold
                FontItalic = value.Italic
                FontUnderline = value.Underline
            End Set
        End Property

        Public Property TextAlignHorz As AlignHorzEnum
            Get
                Return GetValue("TextAlignHorz", AlignHorzEnum.Left)
            End Get
            Set(ByVal value As AlignHorzEnum)
                SetValue("TextAlignHorz", value)
            End Set
        End Property

        Public Property TextAlignVert As AlignVertEnum
            Get
                Return GetValue("TextAlignVert", AlignVertEnum.Top)
            End Get
            Set(ByVal value As AlignVertEnum)
                SetValue("TextAlignVert", value)
            End Set
        End Property

        Public Property FlowAlign As FlowAlignEnum
            Get
                Return GetValue("FlowAlign", FlowAlignEnum.Near)
            End Get
            Set(ByVal value As FlowAlignEnum)
                SetValue("FlowAlign", value)
            End Set
        End Property

        Public Property FlowAlignChildren As FlowAlignEnum
            Get
                Return GetValue("FlowAlignChildren", FlowAlignEnum.Near)
            End Get
            Set(ByVal value As FlowAlignEnum)
                SetValue("FlowAlignChildren", value)
            End Set
        End Property

        Public Property TextAngle As Double
            Get
                Return GetValue("TextAngle", 0.0)
            End Get
            Set(ByVal value As Double)
                SetValue("TextAngle", value)
            End Set
        End Property

        Public Property LineSpacing As Double
            Get
                Return GetValue("LineSpacing", 100.0)
            End Get
            Set(ByVal value As Double)
                SetValue("LineSpacing", value)
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return GetValue("WordWrap", True)
            End Get
            Set(ByVal value As Boolean)
                SetValue("WordWrap", value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the colors, fonts and alignments above, these offsets and borders belong to each
        ''' style alone and are never looked up through Parent or AmbientParent, whereas C1Preview
        ''' inherits padding, spacing and borders from a style's Parent.
        ''' </summary>
        Public ReadOnly Property Padding As New IOffsets
        Public ReadOnly Property Spacing As New IOffsets
        Public ReadOnly Property Borders As New IBorders
        Public ReadOnly Property GridLines As New IBorders
    End Class

    Public Class StyleCollection
        Inherits System.Collections.ObjectModel.Collection(Of Style)
        Private ReadOnly m_Owner As Style

        Friend Sub New(ByVal owner As Style)
            m_Owner = owner
        End Sub

        ''' <summary>Adds a child style that inherits from the owner.</summary>
        Public Overloads Function Add() As Style
            Dim child As New Style With {.Parent = m_Owner}
            MyBase.Add(child)
            Return child
        End Function
    End Class

End Namespace
