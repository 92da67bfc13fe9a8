Namespace BelveNex.PrintPreview
''' <summary>
''' Fonts are keyed by their FontFor text, upper-cased with the English culture, so "title" and
''' "TITLE" reach the same item and lookups do not depend on the user's locale.
''' </summary>
Public Class clsFontItems
    Inherits DictionaryBase

    Private ReadOnly COMPONENT_NAME As String = "BelveNex.PrintPreview.clsFontItems"

    ' This subroutine adds a new font item to our object (dictionary)
    Public Sub Add(ByVal Font As clsFontItem)

        ' Throws if an item with the same FontFor, in any casing, is already present. Use Replace
        ' to overwrite an existing item.
        Dictionary.Add(Font.FontFor.ToUpper(BasPrintPreviewMain._englishCulture), Font)

    End Sub

    ' This subroutine adds a new font item to our object (dictionary)
    Public Sub Add(ByVal FontFor As String, ByVal ID As Integer, ByVal DisplayName As String, ByVal FontName As String, ByVal FontSize As Integer, ByVal FontForeground As String, ByVal FontBackground As String, ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderlined As Boolean, ByVal isCodeFont As Boolean, ByVal AllowColorMaintenance As Boolean, ByVal ShowDisabled As Boolean)

        Dictionary.Add(FontFor.ToUpper(BasPrintPreviewMain._englishCulture), New clsFontItem(FontFor, ID, DisplayName, FontName, FontSize, FontForeground, FontBackground, FontBold, FontItalic, FontUnderlined, isCodeFont, AllowColorMaintenance, ShowDisabled))

    End Sub

    ' This subroutine removes the input font item from our object (dictionary)
    Public Sub Remove(ByVal FontFor As String)

        Dictionary.Remove(FontFor.ToUpper(BasPrintPreviewMain._englishCulture))

    End Sub

    ' This subroutine removes the input font item from our object (dictionary)
    Public Sub Remove(ByVal Font As clsFontItem)

        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._englishCulture))

    End Sub

    ' This subroutine replaces an existing object inside our dictionary
    Public Sub Replace(ByVal Font As clsFontItem)

        ' Removing first lets Add succeed when the key already exists. If the key is missing,
        ' Remove simply ignores it.
        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._englishCulture))
        Add(Font)

    End Sub

    ' This function returns a true or false status.  Its true if the object is in
    ' the clsFonts collection, false if it is not.
    Public Function Contains(ByVal Font As clsFontItem) As Boolean
        Return Dictionary.Contains(Font.FontFor.ToUpper(BasPrintPreviewMain._englishCulture))
    End Function

    ' This function returns a true or false status.  Its true if the object is in
    ' the clsFonts collection, false if it is not.
    Public Function Contains(ByVal FontFor As String) As Boolean

        Return Dictionary.Contains(FontFor.ToUpper(BasPrintPreviewMain._englishCulture))

    End Function

    ' This function returns an reference to our font item object.
    ' If the object didnt exist in the dictionary, the returned value is nothing.
    Public Function Font(ByVal FontFor As String) As clsFontItem

        If Contains(FontFor) Then
            Return CType(Dictionary(FontFor.ToUpper(BasPrintPreviewMain._englishCulture)), clsFontItem)
        Else
            Return Nothing
        End If

    End Function

    ' This function returns a reference to our font item as defined by the
    ' enumerated type Fonts.
    Public Function Font(ByVal Fnt As enFonts) As clsFontItem
        ' The enum member's name is the key, so items must be added with FontFor equal to that
        ' name for this lookup to find them.
        Return CType(Dictionary(System.Enum.GetName(GetType(enFonts), Fnt).ToUpper(BasPrintPreviewMain._englishCulture)), clsFontItem)
    End Function


    ' This procedure will clear the collection
    Public Sub RemoveAll()
        Dictionary.Clear()
    End Sub

    ' This function returns the keys of our object (dictionary)
    Public Function Keys() As System.Collections.ICollection

        Return Dictionary.Keys

    End Function

    ' This is the default property for our object.
    Default Public Property Item(ByVal FontFor As String) As clsFontItem
        Get
            Return CType(Dictionary(FontFor.ToUpper(BasPrintPreviewMain._englishCulture)), clsFontItem)
        End Get
        Set(ByVal Value As clsFontItem)
            ' Unlike Add, the setter inserts or overwrites without throwing on an existing key.
            Dictionary(FontFor.ToUpper(BasPrintPreviewMain._englishCulture)) = Value
        End Set
    End Property

End Class
End Namespace
