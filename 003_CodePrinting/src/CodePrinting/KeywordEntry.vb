' Holds one keyword rule read from the keyword file: its lowered text, a numeric position pair,
' and a wildcard flag and four style flags.
Namespace CodePrinting
Friend Class KeywordEntry
    Friend Keyword As String
    Friend StartPosition As Integer
    Friend EndPosition As Integer
    Friend HasWildcard As Boolean
    Friend IsBold As Boolean
    Friend IsItalic As Boolean
    Friend IsUnderline As Boolean
    Friend IsStrikeout As Boolean
End Class
End Namespace
