Namespace BelveNex.PrintPreview

''' <summary>
''' Where the fonts and colours of a printout come from: clsFonts.ColorUsing picks the custom
''' collection for CUSTOM_FONTS_AND_COLORS and the editor collection for the printer and text-editor
''' modes. BySuppliedColor and ColorMode, as the options name it, are the custom mode.
''' </summary>
Public Enum enColorUsing
    CUSTOM_FONTS_AND_COLORS = 1
    PRINTER_FONTS_AND_COLORS = 2
    TEXT_EDITOR_FONTS_AND_COLORS = 3
    BySuppliedColor = CUSTOM_FONTS_AND_COLORS
    ColorMode = CUSTOM_FONTS_AND_COLORS
End Enum

''' <summary>
''' The editor's marker colour names: in printer mode a font item whose colour is one of these
''' is printed without it.
''' </summary>
Public Enum enFontsColors
    COLOR_MARKER_ADDED = 1
    COLOR_MARKER_CHANGED = 2
    COLOR_MARKER_DELETED = 3
    COLOR_MARKER_HIGHLIGHTED = 4
    COLOR_MARKER_SEARCHTEXTFOUND = 5
End Enum

End Namespace
