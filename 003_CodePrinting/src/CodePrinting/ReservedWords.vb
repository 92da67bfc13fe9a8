Namespace CodePrinting

''' <summary>
''' The reserved words of VBA, single and two-word forms (such as "End If"), for telling keywords
''' from identifiers. Case is ignored.
''' </summary>
Friend Class ReservedWords

    ''' <summary>
    ''' Ordinal case-insensitive matching makes "dim", "DIM" and "Dim" the same entry. Two-word
    ''' forms are stored with a single space, so "End  If" with two spaces, or "EndIf", finds
    ''' nothing. Callers must join such pairs with exactly one space.
    ''' </summary>
    Private Shared ReadOnly Words As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "And", "As", "Attribute", "Base", "Binary", "Boolean", "ByRef", "Byte", "ByVal", "Call", "Case", "CBool", "CByte",
        "CCur", "CDate", "CDbl", "CInt", "CLng", "Close", "Compare", "Const", "CSng", "CStr", "Currency", "CVar", "Database",
        "Date", "Debug", "Declare", "DefBool", "DefInt", "DefLng", "DefStr", "DefVar", "Dim", "Do", "Double", "Each", "Else",
        "ElseIf", "Empty", "End", "Enum", "Eqv", "Erase", "Error", "Event", "Exit", "Explicit", "False", "For", "Friend",
        "Function", "Get", "Global", "GoSub", "GoTo", "If", "Imp", "Implements", "In", "Input", "Integer", "Is", "Let", "Lib",
        "Like", "Line", "Lock", "Long", "LongLong", "LongPtr", "Loop", "LSet", "Me", "Mod", "New", "Next", "Not", "Nothing",
        "Null", "Object", "On", "Open", "Option", "Optional", "Or", "Output", "ParamArray", "Preserve", "Print", "Private",
        "Property", "PtrSafe", "Public", "Put", "RaiseEvent", "Random", "Read", "ReDim", "Rem", "Resume", "Return", "RSet",
        "Seek", "Select", "Set", "Single", "Spc", "Static", "Step", "Stop", "String", "Sub", "Tab", "Text", "Then", "To",
        "True", "Type", "TypeOf", "Unlock", "Until", "Variant", "Wend", "While", "With", "WithEvents", "Write", "Xor",
        "End If", "End Sub", "End Function", "End Property", "End Select", "End With", "End Type", "End Enum",
        "Exit Sub", "Exit Function", "Exit Property", "Exit For", "Exit Do", "On Error", "Resume Next", "Select Case",
        "Option Explicit", "Option Compare", "Option Base", "Option Private", "Property Get", "Property Let", "Property Set"}

    ''' <summary>
    ''' Nothing gives False rather than throwing. An empty or all-blank word trims to an empty
    ''' string, which is not in the set, so it also gives False.
    ''' </summary>
    Friend Function IsReservedWord(ByVal word As String) As Boolean
        ' Only outer whitespace is trimmed, so " Select Case " matches "Select Case", while the
        ' inner spacing must equal the stored form.
        Return word IsNot Nothing AndAlso Words.Contains(word.Trim())
    End Function

End Class

End Namespace
