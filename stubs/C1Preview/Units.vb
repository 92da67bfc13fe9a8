' Stand-in for ComponentOne's C1Preview library (not available here): units, sizes and enums.
' Only the members that the project calls; see README ("Stand-ins").
Imports System.Globalization

Namespace C1.C1Preview

    Public Enum UnitTypeEnum
        Document = 0
        Twip = 1
        Point = 2
        Inch = 3
        Mm = 4
        Pixel = 5
        Cm = 6
    End Enum

    Public Enum AlignHorzEnum
        Left
        Center
        Right
        Justify
    End Enum

    Public Enum AlignVertEnum
        Top
        Center
        Bottom
    End Enum

    Public Enum BreakEnum
        None
        Page
    End Enum

    Public Enum BusyStateEnum
        None
        Idle
        Ready
        Generating
    End Enum

    Public Enum FlowAlignEnum
        Near = 1
        Center = 2
        Far = 3
    End Enum

    Public Enum MeasurementDeviceEnum
        Screen
        Printer
    End Enum

    Public Enum SplitBehaviorEnum
        SplitIfNeeded = 0
        SplitIfLarge = 1
        SplitNewPage = 2
        Never = 3
    End Enum

    Public Enum StorageType
        Memory
        TempFile
    End Enum

    Public Enum TableSizingModeEnum
        Auto
        Fixed
    End Enum

    ''' <summary>A length with its unit. A unit of Document is taken as inches.</summary>
    Public Structure Unit
        Public Shared ReadOnly Empty As Unit = New Unit With {.m_IsEmpty = True}
        Private m_Value As Double
        Private m_Units As UnitTypeEnum
        Private m_IsEmpty As Boolean

        Public Sub New(ByVal value As Double)
            Me.New(value, UnitTypeEnum.Document)
        End Sub

        Public Sub New(ByVal value As Double, ByVal units As UnitTypeEnum)
            m_Value = value
            m_Units = units
        End Sub

        Public ReadOnly Property Value As Double
            Get
                Return m_Value
            End Get
        End Property

        Public ReadOnly Property Units As UnitTypeEnum
            Get
                Return m_Units
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_IsEmpty
            End Get
        End Property

        Public Shared Function Twip(ByVal v As Double) As Unit
            Return New Unit(v, UnitTypeEnum.Twip)
        End Function

        ''' <summary>Inches in one of the given unit.</summary>
        Friend Shared Function InchesPer(ByVal t As UnitTypeEnum) As Double
            Select Case t
                Case UnitTypeEnum.Twip : Return 1 / 1440
                Case UnitTypeEnum.Point : Return 1 / 72
                Case UnitTypeEnum.Mm : Return 1 / 25.4
                Case UnitTypeEnum.Cm : Return 1 / 2.54
                Case UnitTypeEnum.Pixel : Return 1 / 96
                ' Document falls through here and counts as one inch, as do Inch and any other
                ' unit not listed, whereas C1Preview measures Document units in the owning
                ' document's DefaultUnit.
                Case Else : Return 1
            End Select
        End Function

        Public Function ConvertUnit(ByVal t As UnitTypeEnum) As Double
            If m_IsEmpty Then Return 0
            Return m_Value * InchesPer(m_Units) / InchesPer(t)
        End Function

        ''' <summary>Parses "40pt", "1.5in", "2cm", "10mm", "240tw", "96px" or a plain number (document units); "auto" or "" is Empty.</summary>
        Public Shared Function Parse(ByVal s As String) As Unit
            Dim text As String = If(s, "").Trim().ToLowerInvariant()
            If text.Length = 0 OrElse text = "auto" Then Return Empty
            Dim suffixes() As String = {"twips", "twip", "tw", "pt", "in", "mm", "cm", "px", "pix"}
            Dim kinds() As UnitTypeEnum = {UnitTypeEnum.Twip, UnitTypeEnum.Twip, UnitTypeEnum.Twip, UnitTypeEnum.Point, UnitTypeEnum.Inch, UnitTypeEnum.Mm, UnitTypeEnum.Cm, UnitTypeEnum.Pixel, UnitTypeEnum.Pixel}
            Dim kind As UnitTypeEnum = UnitTypeEnum.Document
            For i As Integer = 0 To suffixes.Length - 1
                If text.EndsWith(suffixes(i)) Then
                    kind = kinds(i)
                    text = text.Substring(0, text.Length - suffixes(i).Length).Trim()
                    Exit For
                End If
            Next
            Return New Unit(Double.Parse(text, CultureInfo.InvariantCulture), kind)
        End Function

        Public Shared Widening Operator CType(ByVal s As String) As Unit
            Return Parse(s)
        End Operator

        Public Shared Widening Operator CType(ByVal v As Double) As Unit
            Return New Unit(v)
        End Operator

        Public Overrides Function ToString() As String
            If m_IsEmpty Then Return "auto"
            Return m_Value.ToString(CultureInfo.InvariantCulture) & m_Units.ToString().ToLowerInvariant()
        End Function
    End Structure

    Public Structure UnitPoint
        Public X As Unit
        Public Y As Unit

        Public Sub New(ByVal x As Unit, ByVal y As Unit)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure SizeD
        Public Width As Double
        Public Height As Double

        Public Sub New(ByVal width As Double, ByVal height As Double)
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    Public Structure RectangleD
        Public X As Double
        Public Y As Double
        Public Width As Double
        Public Height As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub

        Public Function ToRectangle() As Rectangle
            Return New Rectangle(CInt(X), CInt(Y), CInt(Width), CInt(Height))
        End Function
    End Structure

    Public Class LineDef
        Public ReadOnly Property Width As Unit
        Public ReadOnly Property Color As Color

        Public Sub New(ByVal width As Unit, ByVal color As Color)
            Me.Width = width
            Me.Color = color
        End Sub
    End Class

    Public Class IOffsets
        Public Property Left As Unit
        Public Property Right As Unit
        Public Property Top As Unit
        Public Property Bottom As Unit

        Public WriteOnly Property All As Unit
            Set(ByVal value As Unit)
                Left = value : Right = value : Top = value : Bottom = value
            End Set
        End Property
    End Class

    Public Class IBorders
        Public Property Left As LineDef
        Public Property Right As LineDef
        Public Property Top As LineDef
        Public Property Bottom As LineDef

        Public WriteOnly Property All As LineDef
            Set(ByVal value As LineDef)
                Left = value : Right = value : Top = value : Bottom = value
            End Set
        End Property
    End Class

End Namespace
