' Writes one setting as an attribute on an element of the shared settings XML document, where the
' section is a slash-separated path used as an XPath query. WriteSetting looks up the section
' element; if it is missing, CreateElementPath finds the parent from all but the last path segment
' and creates an unattached element named by the last segment. WriteSetting then sets the
' attribute and appends the new element to that parent. Any exception is logged and not rethrown.
Imports System.Xml
Imports System.Globalization

Namespace CodePrinting
Partial Friend Class AppOptions2
    Private Function CreateElementPath(ByVal path As String, ByRef parentElement As XmlElement) As XmlElement

        Dim nodeName As String
        If path.Contains(EmbeddedStringTable.GetString(9743)) Then
            Dim parts As String() = path.Split("/"c)
            ' Drops the last segment, so "Print/Page/Margins" leaves "Print" and "Page" as the
            ' parent path.
            ReDim Preserve parts(UBound(parts) - 1)
            nodeName = JoinWithSeparator(parts, EmbeddedStringTable.GetString(9743))
        Else
            ' A name with no separator is a section of its own, so its parent is the root element.
            nodeName = "/*"
        End If

        ' The parent is returned through the ByRef argument and may be Nothing when the parent
        ' path does not match any node.
        parentElement = PrintHelpers.SettingsDocument.SelectSingleNode(nodeName)
        If path.Contains(EmbeddedStringTable.GetString(9743)) Then
            Dim parts As String() = path.Split("/"c)
            nodeName = parts(UBound(parts))
        Else
            nodeName = path
        End If
        ' The element is created but not inserted here; WriteSetting appends it only after the
        ' attribute is set.
        Dim newElement As XmlElement = PrintHelpers.SettingsDocument.CreateElement(nodeName)

        Return newElement

    End Function

    Friend Sub WriteSetting(ByRef section As String, ByRef attributeName As String, ByRef value As Object)

        Try


            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(18684), "")


            Dim logMessage As String

            logMessage = EmbeddedStringTable.GetString(18705) + section + EmbeddedStringTable.GetString(18730) + attributeName + _
                                       EmbeddedStringTable.GetString(18730) & value & EmbeddedStringTable.GetString(18739)

            Dim parentElement As XmlElement = Nothing

            PrintHelpers.Log.LogMessage(logMessage)

            ' The section string is passed straight to SelectSingleNode, so it must be a valid
            ' XPath expression.
            Dim element As XmlElement = PrintHelpers.SettingsDocument.SelectSingleNode(section)

            If element Is Nothing Then

                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(18744) + section + EmbeddedStringTable.GetString(18777))
                ' parentElement stays Nothing when the section already existed, which keeps the
                ' appends below from re-adding an existing element.
                element = CreateElementPath(section, parentElement)

            End If

            ' The runtime type of the boxed value picks the format. Numbers use the invariant
            ' culture, so 1.5 is written as "1.5" on every locale.
            Select Case VarType(value)
                Case VariantType.Boolean
                    element.SetAttribute(attributeName, FormatBoolean(CBool(value)))
                    If parentElement IsNot Nothing Then parentElement.AppendChild(element)
                Case VariantType.Integer
                    element.SetAttribute(attributeName, CInt(value).ToString(CultureInfo.InvariantCulture))
                    If parentElement IsNot Nothing Then parentElement.AppendChild(element)
                Case VariantType.Decimal
                    element.SetAttribute(attributeName, CDec(value).ToString(CultureInfo.InvariantCulture))
                    If parentElement IsNot Nothing Then parentElement.AppendChild(element)
                Case VariantType.Double
                    element.SetAttribute(attributeName, CDbl(value).ToString(CultureInfo.InvariantCulture))
                    If parentElement IsNot Nothing Then parentElement.AppendChild(element)
                Case Else
                    element.SetAttribute(attributeName, CStr(value))
                    If parentElement IsNot Nothing Then parentElement.AppendChild(element)
            End Select


        Catch ex As Exception

            ' Failures are only logged, so the caller is not told that the setting was not
            ' written.
            PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(18806) + section + EmbeddedStringTable.GetString(18952) + attributeName + EmbeddedStringTable.GetString(18989) + value.ToString() +
                                EmbeddedStringTable.GetString(19022) + ex.ToString())

        End Try

    End Sub

End Class
End Namespace
