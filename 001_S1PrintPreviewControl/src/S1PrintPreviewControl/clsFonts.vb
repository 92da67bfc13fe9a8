' Keeps a keyed collection of clsFont objects on top of DictionaryBase. Most members build the key
' by upper-casing the font's FontFor text in the culture held by BasPrintPreviewMain._culture, so
' lookups through Remove, Contains and Font ignore letter case. Alongside the collection it holds
' a color-mode flag and a FontSettings object whose editor-font flag backs UseEditorFonts.
Option Compare Text

Imports Support

Namespace S1PrintPreviewControl
Public Class clsFonts
Inherits System.Collections.DictionaryBase

    ''' <summary>
    ''' Groups the resource name set in the constructor with the editor-font flag read and written
    ''' by UseEditorFonts.
    ''' </summary>
    Friend NotInheritable Class FontSettings
        Friend ResourceName As String
        Friend EditorFontsEnabled As Boolean
    End Class

    Private _colorMode As Boolean
    Private _settings As New FontSettings

    Public Sub New()
        Me._settings.ResourceName = My.Resources.ssp_1
    End Sub

    Public Property ColorMode() As Boolean
        Get
            Return Me._colorMode
        End Get
        Set(ByVal value As Boolean)
            Me._colorMode = value
        End Set
    End Property

    Public Property UseEditorFonts() As Boolean
        Get
            Return Me._settings.EditorFontsEnabled
        End Get
        Set(ByVal value As Boolean)
            Me._settings.EditorFontsEnabled = value
        End Set
    End Property

    Public Sub Add(ByVal Font As clsFont)
        ' The underlying hashtable compares keys case-sensitively whatever Option Compare Text
        ' says, so upper-casing here is what lets "body" and "BODY" reach one entry; adding a key
        ' already present makes Dictionary.Add throw.
        Dictionary.Add(Font.FontFor.ToUpper(BasPrintPreviewMain._culture), Font)
    End Sub

    Public Sub Add(ByVal FontFor As String, ByVal ID As Integer, ByVal DisplayName As String, ByVal FontName As String, ByVal FontSize As Integer, ByVal FontForeground As String, ByVal FontBackground As String, ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderlined As Boolean, ByVal IndividuallySet As Boolean)
        ' The key passes through CharArithmetic.NormalizeKey before upper-casing, while the stored
        ' clsFont keeps the raw FontFor text.
        Dictionary.Add(CharArithmetic.NormalizeKey(FontFor, 751, 739).ToUpper(BasPrintPreviewMain._culture), New clsFont(FontFor, ID, DisplayName, FontName, FontSize, FontForeground, FontBackground, FontBold, FontItalic, FontUnderlined, IndividuallySet))
    End Sub

    Public Sub Remove(ByVal FontFor As String)
        Dictionary.Remove(FontFor.ToUpper(BasPrintPreviewMain._culture))
    End Sub

    ' Remove a specific font
    Public Sub Remove(ByVal Font As clsFont)
        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._culture))
    End Sub

    ' Replace a specific font with a new font
    Public Sub Replace(ByVal Font As clsFont)
        ' Removing an absent key does nothing, so Replace also adds a font that was not yet
        ' stored.
        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._culture))
        ' Add the new font
        Add(Font)
    End Sub
    Default Public Property Item(ByVal FontFor As String) As clsFont
        Get
            Return DirectCast(Dictionary.Item(CharArithmetic.NormalizeKey(FontFor, 492, 481)), clsFont)
        End Get
        Set(ByVal Value As clsFont)
            Dictionary.Item(CharArithmetic.NormalizeKey(FontFor, 50, 63)) = Value
        End Set
    End Property

    Public Function Contains(ByVal Font As clsFont) As Boolean
        Return Dictionary.Contains(Font.FontFor.ToUpper(BasPrintPreviewMain._culture))
    End Function

    Public Function Contains(ByVal FontFor As String) As Boolean
        Return Dictionary.Contains(FontFor.ToUpper(BasPrintPreviewMain._culture))
    End Function

    Public Function Font(ByVal FontFor As String) As clsFont
        ' Contains upper-cases the same way, so the check and the lookup below use the same key.
        If Me.Contains(FontFor) = True Then
            Return DirectCast(Dictionary.Item(FontFor.ToUpper(BasPrintPreviewMain._culture)), clsFont)
        Else
            Return Nothing
        End If
    End Function


    Public Function Fontx(ByVal FontFor As enFONTS) As clsFont
        ' The enum member's name, upper-cased, is the key, so it matches only a font whose FontFor
        ' has that spelling.
        Return DirectCast(Dictionary.Item(FontFor.ToString.ToUpper(BasPrintPreviewMain._culture)), clsFont)
    End Function

    Public Sub RemoveAll()
        ' Clears the fonts only; ColorMode and the editor-font flag keep their values.
        Dictionary.Clear()
    End Sub

    Public Function Keys() As System.Collections.ICollection
        Return Dictionary.Keys()
    End Function


End Class
End Namespace
