' Reads localized interface text from XML documents held in memory and writes it onto Windows
' Forms and WPF controls. LoadDocument fills either the main or the override document, and then
' every lookup follows one pattern: select a section element with an XPath made of a prefix, the
' section name and a suffix, then select an entry or group under it, and read or write an
' attribute. Most lookups catch their own exceptions and return an empty string, Nothing or a
' fallback text, so callers must test those results rather than rely on catching errors.
' ApplyLocalizedText walks a control tree recursively and assigns the texts it finds, and
' LoadFileEntries fills a ListView from a separate file-list document. Because of Option Compare
' Text, string comparisons in this file are case-insensitive, including the Select Case tests on
' type names, the `=` test and the Like test.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Namespace CodePrinting
''' <summary>
''' The three XmlDocument instances are independent, and each one is replaced only by its own
''' loader. A document that has not been loaded is empty, so lookups against it find no section and
''' return their defaults instead of failing.
''' </summary>
Friend Class XmlLocalizer
    Implements IDisposable

    ''' <summary>
    ''' Passed to PrintHelpers.Log.SetContext by both control-tree walkers, so their log context
    ''' names this module.
    ''' </summary>
    Private m_ModuleName As String
    Private m_IsLoaded As Boolean
    Private m_Language As String
    ''' <summary>
    ''' Every lookup without an override option reads from this document, including ReadText,
    ''' ReadAlternateText, FindElement, GetAllNodes and LoadAttributeMap. The other lookups read
    ''' from it when rUseOverride is False.
    ''' </summary>
    Private m_MainDocument As XmlDocument
    ''' <summary>
    ''' Used only by LoadFileEntries, which loads it again on every call.
    ''' </summary>
    Private m_FileListDocument As XmlDocument
    ''' <summary>
    ''' Selected in place of the main document by any method called with rUseOverride True. The
    ''' ReadText family never reads it, so values written here through the setters do not appear in
    ''' ReadText results.
    ''' </summary>
    Private m_OverrideDocument As XmlDocument
    Private m_Key As Byte()
    Private m_IV As Byte()
    ''' <summary>
    ''' Set by ReleaseResources so that a second dispose does nothing.
    ''' </summary>
    Private m_Disposed As Boolean

    ''' <summary>
    ''' The documents are created empty here, so every read method can run safely before
    ''' LoadDocument and simply finds nothing.
    ''' </summary>
    Friend Sub New()
        m_ModuleName = EmbeddedStringTable.GetString(14128)
        m_Language = EmbeddedStringTable.GetString(7966)
        ' key material placeholders
        m_Key = New Byte(31) {}
        m_IV = New Byte(15) {}
        m_MainDocument = New XmlDocument
        m_FileListDocument = New XmlDocument
        m_OverrideDocument = New XmlDocument
    End Sub

    ''' <summary>
    ''' Returns the live instance, so any edit made through this property is seen by every later
    ''' lookup on the main document.
    ''' </summary>
    Friend ReadOnly Property MainDocument() As XmlDocument
        Get
            Return m_MainDocument
        End Get
    End Property

    ''' <summary>
    ''' Returns the live override instance, which GetAttributeValue, FindChildElement and the other
    ''' override-aware methods read.
    ''' </summary>
    Friend ReadOnly Property OverrideDocument() As XmlDocument
        Get
            Return m_OverrideDocument
        End Get
    End Property

    ''' <summary>
    ''' Reads from the same fixed section as ReadText(rName), but passes the name through without
    ''' trimming, so surrounding spaces in the name become part of the XPath.
    ''' </summary>
    Friend Function GetElementText(ByVal rName As String) As String
        Return ReadText(EmbeddedStringTable.GetString(11987), rName)
    End Function

    ''' <summary>
    ''' Searches only the main document. The result is Nothing when either the section or the entry
    ''' is missing.
    ''' </summary>
    Friend Function FindElement(ByVal rSection As String, ByVal rName As String) As XmlElement
        Dim oNode As XmlElement = Nothing
        Try
            ' The section name is spliced into the expression unchanged, so a name that makes the
            ' XPath invalid raises an exception here, which the Catch below handles.
            oNode = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            ' The named entry is looked up in the section, as FindChildElement does.
            If oNode IsNot Nothing Then
                oNode = CType(oNode.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
        Catch ex As Exception
            ' If the second select throws, for example because the matched node is not an element
            ' and the CType fails, oNode still holds the section element. In that case the caller
            ' receives the section instead of Nothing.
            Debugger.Break()
        End Try
        Return oNode
    End Function

    ''' <summary>
    ''' Returns Nothing only when the select throws. When nothing matches, it returns a list that
    ''' may be empty.
    ''' </summary>
    Friend Function GetAllNodes() As XmlNodeList
        Dim oNodeList As XmlNodeList = Nothing
        Try
            oNodeList = m_MainDocument.SelectNodes(EmbeddedStringTable.GetString(12076))
        Catch ex As Exception
        End Try
        Return oNodeList
    End Function

    ''' <summary>
    ''' Walks three levels (section, group, property) and reads one attribute from the property
    ''' element. The result is "" when any level is missing, when an exception occurs, or when the
    ''' attribute is absent or empty, and callers cannot tell these cases apart.
    ''' </summary>
    Friend Function GetAttributeValue(ByVal rSection As String, ByVal rGroup As String, ByVal rName As String, ByVal rUseOverride As Boolean) As String
        Dim strAttribute As String = ""

        Try
            Dim oGroupElement As XmlElement
            Dim oSectionElement As XmlElement
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If

            If oSectionElement IsNot Nothing Then
                ' The group step uses the same prefix as GetNodesByName and LoadAttributeMap, so a
                ' group name here addresses the same kind of element as in those methods.
                oGroupElement = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(12135) & rGroup & EmbeddedStringTable.GetString(12071)), XmlElement)
                If oGroupElement IsNot Nothing Then
                    Dim oProperty As XmlElement = CType(oGroupElement.SelectSingleNode(EmbeddedStringTable.GetString(12166) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
                    If oProperty IsNot Nothing Then
                        strAttribute = oProperty.GetAttribute(EmbeddedStringTable.GetString(12195))
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return strAttribute
    End Function

    ''' <summary>
    ''' Returns Nothing when the section is missing or the query throws. A section with no matching
    ''' children gives a list instead, so callers must check for both outcomes.
    ''' </summary>
    Friend Function GetChildNodes(ByVal rSection As String, ByVal rUseOverride As Boolean) As XmlNodeList
        Dim oSectionElement As XmlElement
        Dim oNodeList As XmlNodeList = Nothing

        Try
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oNodeList = oSectionElement.SelectNodes(EmbeddedStringTable.GetString(12204))
            End If
        Catch ex As Exception
        End Try

        Return oNodeList
    End Function

    ''' <summary>
    ''' Uses the group prefix with a different closing string than the single-node lookups, and
    ''' returns every match under the section rather than only the first.
    ''' </summary>
    Friend Function GetNodesByName(ByVal rSection As String, ByVal rName As String, ByVal rUseOverride As Boolean) As XmlNodeList
        Dim oSectionElement As XmlElement
        Dim oNodeList As XmlNodeList = Nothing

        Try
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oNodeList = oSectionElement.SelectNodes(EmbeddedStringTable.GetString(12135) & rName & EmbeddedStringTable.GetString(12223))
            End If
        Catch ex As Exception
        End Try

        Return oNodeList
    End Function

    ''' <summary>
    ''' Walks the control tree depth first and adds each named control whose runtime type name is
    ''' not in either Case list, using the name as both key and value. SortedList.Add throws on a
    ''' duplicate key. Each recursion level has its own Try, so a duplicate name stops collection
    ''' only within the container where it occurs, and the outer levels continue.
    ''' </summary>
    Private Sub UpdateMissingControlsToSortedList(ByVal rControl As Control, ByRef rSortedList As SortedList)
        Dim tControlName As String = ""
        Dim oControl As Control
        Dim bFound As Boolean = False
        Dim st As String = ""

        Try
            ' Runs again at every recursion level, so the log context is set each time a nested
            ' container is entered.
            PrintHelpers.Log.SetContext(m_ModuleName, EmbeddedStringTable.GetString(12246), "")

            For Each oControl In rControl.Controls
                tControlName = oControl.Name
                bFound = False
                ' An unnamed control is never collected, but its children are still visited by the
                ' recursion check below, which sits outside this If.
                If (tControlName <> "") Then
                    ' TypeName returns the runtime class name, and both Case branches have the
                    ' same effect. Keep this list identical to the one in ApplyLocalizedText if
                    ' the two walks are meant to treat the same control types alike.
                    Select Case TypeName(oControl)
                        Case EmbeddedStringTable.GetString(12269), EmbeddedStringTable.GetString(12269), _
                             EmbeddedStringTable.GetString(12310), EmbeddedStringTable.GetString(12310), _
                             EmbeddedStringTable.GetString(12337), EmbeddedStringTable.GetString(12337), _
                             EmbeddedStringTable.GetString(12386), EmbeddedStringTable.GetString(12431), _
                             EmbeddedStringTable.GetString(12474), EmbeddedStringTable.GetString(12503), _
                             EmbeddedStringTable.GetString(12526), EmbeddedStringTable.GetString(12543), _
                             EmbeddedStringTable.GetString(12566), EmbeddedStringTable.GetString(12581), _
                             EmbeddedStringTable.GetString(12592), EmbeddedStringTable.GetString(12615), _
                             EmbeddedStringTable.GetString(12615), EmbeddedStringTable.GetString(12658), _
                             EmbeddedStringTable.GetString(12658), EmbeddedStringTable.GetString(12675), _
                             EmbeddedStringTable.GetString(12675), EmbeddedStringTable.GetString(12698), _
                             EmbeddedStringTable.GetString(12731), EmbeddedStringTable.GetString(12746), _
                             EmbeddedStringTable.GetString(12765)
                            bFound = True
                        Case EmbeddedStringTable.GetString(12786), EmbeddedStringTable.GetString(12813), _
                             EmbeddedStringTable.GetString(12834), EmbeddedStringTable.GetString(12861), _
                             EmbeddedStringTable.GetString(12878), EmbeddedStringTable.GetString(12899), _
                             EmbeddedStringTable.GetString(12928)
                            bFound = True
                    End Select

                    If bFound = False Then
                        rSortedList.Add(tControlName, tControlName)
                    End If
                End If
                ' The recursion is not conditioned on the name or the type check, so containers of
                ' excluded types still have their children collected.
                If (oControl.Controls.Count > 0) Then
                    UpdateMissingControlsToSortedList(oControl, rSortedList)
                End If
            Next
        Catch ex As Exception
            PrintHelpers.ReportException(ex, st)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the entries listed in a section of the main document against the controls present
    ''' under rControl. A log line is written for each entry whose key attribute names no collected
    ''' control, unless its tooltip attribute equals a fixed table string.
    ''' </summary>
    Private Sub UpdateMissingControlsBySection(ByVal rSection As String, ByVal rControl As Control)
        Dim tControlCaption As String = ""
        Dim tTooltip As String = ""
        Dim oFoundControls As New SortedList
        Dim oSectionElement As XmlElement
        Dim oNodeList As XmlNodeList
        Dim oNode As XmlElement
        Dim tKey As String

        Try
            oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            If (oSectionElement Is Nothing) Then
                ' Returning here, before the walk, means a missing section skips the control-tree
                ' walk entirely.
                Exit Sub
            End If

            oNodeList = oSectionElement.SelectNodes(EmbeddedStringTable.GetString(12947))

            UpdateMissingControlsToSortedList(rControl, oFoundControls)

            If oNodeList Is Nothing Then ' no entries
                Exit Sub
            End If

            For Each oNode In oNodeList
                tKey = oNode.GetAttribute(EmbeddedStringTable.GetString(12984))
                tControlCaption = oNode.GetAttribute(EmbeddedStringTable.GetString(12195))
                tTooltip = oNode.GetAttribute(EmbeddedStringTable.GetString(12989))

                ' SortedList.Contains uses the list's default comparer, not Option Compare Text.
                ' As a result, a key that differs from a control name only in letter case counts
                ' as missing.
                If oFoundControls.Contains(tKey) = True Or tTooltip = EmbeddedStringTable.GetString(12195) Then
                Else
                    WriteLogLine(String.Format(EmbeddedStringTable.GetString(12998), rSection, tKey))
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a key-to-value map from the entries of one group in the main document. The map is
    ''' always returned, never Nothing, and it is empty when the section or group is missing.
    ''' </summary>
    Friend Function LoadAttributeMap(ByVal rSection As String, ByVal rGroup As String) As SortedList
        Dim tValue As String = ""
        Dim oMap As New SortedList
        Dim oGroupElement As XmlElement
        Dim oSectionElement As XmlElement
        Dim oNodeList As XmlNodeList
        Dim oNode As XmlElement
        Dim tKey As String

        Try
            oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            If oSectionElement IsNot Nothing Then
                oGroupElement = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(12135) & rGroup & EmbeddedStringTable.GetString(12071)), XmlElement)
                If oGroupElement IsNot Nothing Then
                    oNodeList = oGroupElement.SelectNodes(EmbeddedStringTable.GetString(13071))
                    If oNodeList IsNot Nothing Then
                        For Each oNode In oNodeList
                            tKey = oNode.GetAttribute(EmbeddedStringTable.GetString(12984))
                            tValue = oNode.GetAttribute(EmbeddedStringTable.GetString(12195))
                            ' Add throws on a duplicate key, and the empty Catch then returns the
                            ' map as filled so far. For entries keyed A, B and A, the map holds A
                            ' and B, and any entries after the second A are lost. An entry without
                            ' the key attribute is stored under "", so a second such entry also
                            ' ends the load.
                            oMap.Add(tKey, tValue)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return oMap
    End Function

    ''' <summary>
    ''' Converts the label key to a section name. A key not mapped by GetSectionForKey yields "",
    ''' which finds no section, so the fallback text is returned.
    ''' </summary>
    Friend Function ReadText(ByVal rKey As PrintHelpers.LabelKey, ByVal rName As String) As String
        Return ReadText(GetSectionForKey(rKey), rName)
    End Function

    ''' <summary>
    ''' Searches only the main document. The fallback text is built first and is kept whenever the
    ''' section or entry is missing or an exception occurs. A miss therefore returns a non-empty
    ''' string made from the section and name rather than an empty one.
    ''' </summary>
    Friend Function ReadText(ByVal rSection As String, ByVal rName As String) As String
        Dim strText As String = ""

        Try
            strText = rSection & EmbeddedStringTable.GetString(3358) & rName & EmbeddedStringTable.GetString(13088)
            Dim oProperty As XmlElement
            Dim oSectionElement As XmlElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            If oSectionElement IsNot Nothing Then
                oProperty = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
                If oProperty IsNot Nothing Then
                    ' Only a found value passes through the Replace, which acts on every
                    ' occurrence. The fallback is returned unchanged. An entry that exists but
                    ' lacks the attribute yields "" rather than the fallback.
                    strText = oProperty.GetAttribute(EmbeddedStringTable.GetString(12195)).Replace(EmbeddedStringTable.GetString(13158), EmbeddedStringTable.GetString(1510))
                End If
            End If
        Catch ex As Exception
        End Try

        Return strText
    End Function

    ''' <summary>
    ''' Works like ReadText but reads the second attribute, which is the one
    ''' SetAlternateAttributeValue writes. SetAttributeValue writes the attribute that ReadText
    ''' reads.
    ''' </summary>
    Friend Function ReadAlternateText(ByVal rSection As String, ByVal rName As String) As String
        Dim strText As String = ""

        Try
            strText = rSection & EmbeddedStringTable.GetString(3358) & rName & EmbeddedStringTable.GetString(13088)
            Dim oProperty As XmlElement
            Dim oSectionElement As XmlElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            If oSectionElement IsNot Nothing Then
                oProperty = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
                If oProperty IsNot Nothing Then
                    strText = oProperty.GetAttribute(EmbeddedStringTable.GetString(13163)).Replace(EmbeddedStringTable.GetString(13158), EmbeddedStringTable.GetString(1510))
                End If
            End If
        Catch ex As Exception
        End Try

        Return strText
    End Function

    ''' <summary>
    ''' The Trim call is outside any Try, so a Nothing name raises NullReferenceException to the
    ''' caller. The same holds for the two trimming wrappers below.
    ''' </summary>
    Friend Function ReadText(ByVal rName As String) As String
        Return ReadText(EmbeddedStringTable.GetString(11987), rName.Trim())
    End Function

    Friend Function ReadAlternateTrimmed(ByVal rSection As String, ByVal rName As String) As String
        Return ReadAlternateText(rSection, rName.Trim())
    End Function

    Friend Function ReadTrimmed(ByVal rSection As String, ByVal rName As String) As String
        Return ReadText(rSection, rName.Trim())
    End Function

    ''' <summary>
    ''' Matches the second half of FindElement's lookup but can use the override document. Errors
    ''' are swallowed silently, and a miss returns Nothing.
    ''' </summary>
    Friend Function FindChildElement(ByVal rSection As String, ByVal rName As String, ByVal rUseOverride As Boolean) As XmlElement
        Dim oNode As XmlElement = Nothing

        Try
            Dim oSectionElement As XmlElement
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oNode = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
        Catch ex As Exception
        End Try

        Return oNode
    End Function

    ''' <summary>
    ''' Changes only the in-memory document, and nothing in this class saves it. If the entry is
    ''' missing, the SetAttribute call on Nothing raises an exception that the empty Catch absorbs.
    ''' No element is created and nothing is reported.
    ''' </summary>
    Friend Sub SetAttributeValue(ByVal rSection As String, ByVal rName As String, ByVal rValue As String, ByVal rUseOverride As Boolean)
        Dim oProperty As XmlElement = Nothing

        Try
            Dim oSectionElement As XmlElement
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oProperty = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
                oProperty.SetAttribute(EmbeddedStringTable.GetString(12195), rValue)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same rules as SetAttributeValue, but writes the attribute that ReadAlternateText
    ''' reads.
    ''' </summary>
    Friend Sub SetAlternateAttributeValue(ByVal rSection As String, ByVal rName As String, ByVal rValue As String, ByVal rUseOverride As Boolean)
        Dim oProperty As XmlElement = Nothing

        Try
            Dim oSectionElement As XmlElement
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oProperty = CType(oSectionElement.SelectSingleNode(EmbeddedStringTable.GetString(13109) & rName & EmbeddedStringTable.GetString(12071)), XmlElement)
                oProperty.SetAttribute(EmbeddedStringTable.GetString(13163), rValue)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same entry query as UpdateMissingControlsBySection. The result is Nothing when the
    ''' section is missing or the query throws.
    ''' </summary>
    Friend Function GetChildElements(ByVal rSection As String, ByVal rUseOverride As Boolean) As XmlNodeList
        Dim oSectionElement As XmlElement
        Dim oNodeList As XmlNodeList = Nothing

        Try
            If rUseOverride = True Then
                oSectionElement = CType(m_OverrideDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            Else
                oSectionElement = CType(m_MainDocument.SelectSingleNode(EmbeddedStringTable.GetString(12000) & rSection & EmbeddedStringTable.GetString(12071)), XmlElement)
            End If
            If oSectionElement IsNot Nothing Then
                oNodeList = oSectionElement.SelectNodes(EmbeddedStringTable.GetString(12947))
            End If
        Catch ex As Exception
        End Try

        Return oNodeList
    End Function

    Friend Function ApplyLocalizedText(ByVal rKey As PrintHelpers.LabelKey, ByVal rControl As Control, Optional ByVal rRecursive As Boolean = False) As Boolean
        Return ApplyLocalizedText(GetSectionForKey(rKey), rControl, rRecursive)
    End Function

    ''' <summary>
    ''' Any LabelKey value not listed returns "". ApplyLocalizedText reacts to "" by breaking into
    ''' the debugger, and ReadText reacts by returning its fallback.
    ''' </summary>
    Private Function GetSectionForKey(ByVal rKey As PrintHelpers.LabelKey) As String
        Dim tSection As String = ""
        Select Case rKey
            Case PrintHelpers.LabelKey.General
                tSection = EmbeddedStringTable.GetString(13178)
            Case PrintHelpers.LabelKey.MainWindow
                tSection = EmbeddedStringTable.GetString(13195)
            Case PrintHelpers.LabelKey.Options
                tSection = EmbeddedStringTable.GetString(13234)
            Case PrintHelpers.LabelKey.Preview
                tSection = EmbeddedStringTable.GetString(13251)
            Case PrintHelpers.LabelKey.LabelSeparator
                tSection = EmbeddedStringTable.GetString(13264)
            Case PrintHelpers.LabelKey.PrintSettings
                tSection = EmbeddedStringTable.GetString(13285)
            Case PrintHelpers.LabelKey.Messages
                tSection = EmbeddedStringTable.GetString(13306)
            Case PrintHelpers.LabelKey.Errors
                tSection = EmbeddedStringTable.GetString(13329)
            Case PrintHelpers.LabelKey.About
                tSection = EmbeddedStringTable.GetString(13384)
            Case PrintHelpers.LabelKey.ToolTips
                tSection = EmbeddedStringTable.GetString(13399)
            Case PrintHelpers.LabelKey.Dialogs
                tSection = EmbeddedStringTable.GetString(13432)
        End Select
        Return tSection
    End Function

    ''' <summary>
    ''' Each item is handled on its own, and items of types ApplyToControl does not recognize are
    ''' left untouched.
    ''' </summary>
    Friend Sub ApplyToControls(ByVal rOwner As Object, ByVal ParamArray rControls() As Object)
        For Each oItem As Object In rControls
            ApplyToControl(rOwner, oItem)
        Next
    End Sub

    ''' <summary>
    ''' The section is read late-bound from a property of rOwner, whose name comes from the string
    ''' table. If the owner lacks that property, CallByName throws, and this method does not catch
    ''' it. The control's Name is the entry name. A lookup miss assigns the fallback text itself,
    ''' because unlike ApplyLocalizedText there is no suffix check. Lookups go through
    ''' PrintHelpers.Labels, not through this instance.
    ''' </summary>
    Friend Sub ApplyToControl(ByVal rOwner As Object, ByVal rControl As Object)
        If TypeOf rControl Is System.Windows.Controls.Button Then
            Dim oButton As System.Windows.Controls.Button = CType(rControl, System.Windows.Controls.Button)
            oButton.Content = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oButton.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.CheckBox Then
            Dim oCheckBox As System.Windows.Controls.CheckBox = CType(rControl, System.Windows.Controls.CheckBox)
            oCheckBox.Content = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oCheckBox.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.GroupBox Then
            Dim oGroupBox As System.Windows.Controls.GroupBox = CType(rControl, System.Windows.Controls.GroupBox)
            oGroupBox.Header = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oGroupBox.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.Label Then
            Dim oLabel As System.Windows.Controls.Label = CType(rControl, System.Windows.Controls.Label)
            oLabel.Content = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oLabel.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.RadioButton Then
            Dim oRadioButton As System.Windows.Controls.RadioButton = CType(rControl, System.Windows.Controls.RadioButton)
            oRadioButton.Content = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oRadioButton.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.TextBox Then
            Dim oTextBox As System.Windows.Controls.TextBox = CType(rControl, System.Windows.Controls.TextBox)
            ' For a TextBox, this replaces the whole Text, including anything the user has typed.
            oTextBox.Text = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oTextBox.Name)
        ElseIf TypeOf rControl Is System.Windows.Controls.TextBlock Then
            Dim oTextBlock As System.Windows.Controls.TextBlock = CType(rControl, System.Windows.Controls.TextBlock)
            oTextBlock.Text = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), oTextBlock.Name)
        End If
    End Sub

    ''' <summary>
    ''' The control is cast to a WPF Button without a type test, so any other type raises
    ''' InvalidCastException to the caller. The entry name is the button name formatted into a
    ''' pattern from the string table, so tooltips are stored under different entry names from the
    ''' button's own text.
    ''' </summary>
    Friend Sub ApplyToolTip(ByVal rOwner As Object, ByVal rControl As Object)
        Dim oButton As System.Windows.Controls.Button = CType(rControl, System.Windows.Controls.Button)
        Dim tName As String = String.Format(EmbeddedStringTable.GetString(13480), oButton.Name)
        oButton.ToolTip = PrintHelpers.Labels.ReadTrimmed(CStr(CallByName(rOwner, EmbeddedStringTable.GetString(13471), CallType.Get)), tName)
    End Sub

    ''' <summary>
    ''' Returns False only when printing is active. Otherwise it returns True even when errors were
    ''' caught, because bResult is never changed. The recursive calls ignore the return value, so
    ''' the printing check blocks only the level where it is detected.
    ''' </summary>
    Friend Function ApplyLocalizedText(ByVal rSection As String, ByVal rControl As Control, Optional ByVal rRecursive As Boolean = False) As Boolean
        Dim tControlName As String = ""
        Dim tText As String = ""
        Dim oControl As Control
        Dim bSkip As Boolean = False
        Dim bResult As Boolean = True
        Dim st As String = ""

        Try
            PrintHelpers.Log.SetContext(m_ModuleName, EmbeddedStringTable.GetString(13503), "")
            If rSection = "" Then
                ' After the break, execution continues. Every lookup then uses an empty section,
                ' finds nothing and produces a fallback.
                Debugger.Break()
            End If
            If PrintHelpers.IsPrintingActive Then
                Return False
            End If

            For Each oControl In rControl.Controls
                tControlName = oControl.Name
                bSkip = False
                If (tControlName <> "") Then
                    tText = ""
                    Select Case TypeName(oControl)
                        Case EmbeddedStringTable.GetString(12269), EmbeddedStringTable.GetString(12269), _
                             EmbeddedStringTable.GetString(12310), EmbeddedStringTable.GetString(12310), _
                             EmbeddedStringTable.GetString(12337), EmbeddedStringTable.GetString(12337), _
                             EmbeddedStringTable.GetString(12386), EmbeddedStringTable.GetString(12431), _
                             EmbeddedStringTable.GetString(12474), EmbeddedStringTable.GetString(12503), _
                             EmbeddedStringTable.GetString(12526), EmbeddedStringTable.GetString(12543), _
                             EmbeddedStringTable.GetString(12566), EmbeddedStringTable.GetString(12581), _
                             EmbeddedStringTable.GetString(12592), EmbeddedStringTable.GetString(12615), _
                             EmbeddedStringTable.GetString(12615), EmbeddedStringTable.GetString(12658), _
                             EmbeddedStringTable.GetString(12658), EmbeddedStringTable.GetString(12675), _
                             EmbeddedStringTable.GetString(12675), EmbeddedStringTable.GetString(12698), _
                             EmbeddedStringTable.GetString(12731), EmbeddedStringTable.GetString(12746), _
                             EmbeddedStringTable.GetString(12765)
                            bSkip = True
                        Case EmbeddedStringTable.GetString(12786), EmbeddedStringTable.GetString(12813), _
                             EmbeddedStringTable.GetString(12834), EmbeddedStringTable.GetString(12861), _
                             EmbeddedStringTable.GetString(12878), EmbeddedStringTable.GetString(12899), _
                             EmbeddedStringTable.GetString(12928)
                            bSkip = True
                    End Select

                    If Not bSkip Then
                        tText = ReadTrimmed(rSection, tControlName)
                    End If

                    Try
                        ' A miss is detected by the fallback's trailing text. A genuine
                        ' translation that ends with the same text would also be treated as
                        ' missing and left unassigned.
                        If tText.EndsWith(EmbeddedStringTable.GetString(13536)) Then
                            ' no translation found: log it while debugging
                            If Debugger.IsAttached Then
                                If Not bSkip Then
                                    ' Misses are logged only while a debugger is attached. The log
                                    ' line records the current time, the section, the name, the
                                    ' type name and the control's current text.
                                    WriteLogLine(String.Format(EmbeddedStringTable.GetString(13555), Now, rSection, tControlName, TypeName(oControl), oControl.Text))
                                End If
                            End If
                        Else
                            ' The inner Try means that a control whose Text setter throws is
                            ' skipped without stopping the walk over its siblings.
                            oControl.Text = tText
                        End If
                    Catch ex As Exception
                    End Try
                End If

                If (oControl.Controls.Count > 0) Then
                    ' The recursion runs for every container, including unnamed ones and those of
                    ' excluded types, so their children are still localized.
                    ApplyLocalizedText(rSection, oControl, True)
                End If
            Next
        Catch ex As Exception
            ' The exception is reported, but the method still returns True.
            PrintHelpers.ReportException(ex, st)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Opens, appends and closes the file on every call, so each line reaches the file immediately
    ''' and the file is not held open between calls. File.AppendText creates the file if it is
    ''' missing. Failures are swallowed, and the Finally block still closes the writer.
    ''' </summary>
    Friend Sub WriteLogLine(ByVal rText As String)
        Dim oWriter As StreamWriter = Nothing
        Try
            oWriter = File.AppendText(Path.Combine(Path.GetTempPath(), EmbeddedStringTable.GetString(13719)))
            oWriter.WriteLine(rText)
            oWriter.Flush()
        Catch ex As Exception
        Finally
            If oWriter IsNot Nothing Then
                oWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after Load completes. A missing file or a load error shows a message box
    ''' and returns False, so callers can rely on the result without catching exceptions.
    ''' </summary>
    Friend Function LoadDocument(ByVal rFileName As String, ByVal rUseOverride As Boolean) As Boolean
        Dim tPath As String = ""

        Try
            tPath = PrintHelpers.CreateIndexPath(rFileName)
            If File.Exists(tPath) Then
                ' The override flag loads the file as the override texts, not the main ones.
                Dim oDocument As XmlDocument = If(rUseOverride, m_OverrideDocument, m_MainDocument)
                ' With no resolver, external resources referenced from the XML, such as DTDs or
                ' external entities, are not fetched during Load.
                oDocument.XmlResolver = Nothing
                oDocument.Load(tPath)
            Else
                MsgBox(EmbeddedStringTable.GetString(13752) & tPath & EmbeddedStringTable.GetString(13791), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                Return False
            End If
        Catch ex As Exception
            ' Inside the Catch, Err.Description carries the message of the exception that was
            ' caught.
            MsgBox(EmbeddedStringTable.GetString(13826) & tPath & EmbeddedStringTable.GetString(13897) & Err.Description, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the input unchanged unless it starts with the opening marker and ends with the
    ''' closing marker. The `And` operator evaluates both tests, so a Nothing input throws to the
    ''' caller.
    ''' </summary>
    Friend Function ResolveBracketedText(ByVal rText As String) As String
        Dim tKey As String
        Dim tResult As String = rText

        If rText.StartsWith(EmbeddedStringTable.GetString(1444)) And rText.EndsWith(EmbeddedStringTable.GetString(1447)) Then
            ' Replace removes every occurrence of both markers, not only those at the ends.
            ' Markers inside the key are therefore dropped too before the lookup.
            tKey = rText.Replace(EmbeddedStringTable.GetString(1444), "").Replace(EmbeddedStringTable.GetString(1447), "")
            tResult = GetElementText(tKey)
        End If

        Return tResult
    End Function

    ''' <summary>
    ''' Adds items to rListView without clearing it first, so repeated calls append to whatever the
    ''' list already holds. The folder path is built by appending a table string to the executable
    ''' path and then combining it with a folder name.
    ''' </summary>
    Friend Sub LoadFileEntries(ByVal rListView As ListView, ByVal rShowAll As Boolean)
        Dim tFolder As String = Path.Combine(Application.ExecutablePath & EmbeddedStringTable.GetString(13918), EmbeddedStringTable.GetString(13931))
        Dim oDirectory As New DirectoryInfo(tFolder)
        Dim oFile As FileInfo
        Dim oEntry As XmlElement
        Dim oEntries As New SortedList
        Dim tBaseName As String
        Dim tImageKey As String
        Dim tKey As String

        Try
            m_FileListDocument.XmlResolver = Nothing
            m_FileListDocument.Load(Path.Combine(tFolder, EmbeddedStringTable.GetString(13948)))

            For Each oFile In oDirectory.GetFiles(EmbeddedStringTable.GetString(13989))
                ' The Like test repeats the file filter using VB pattern rules, which are
                ' case-insensitive here. It can reject names that the GetFiles wildcard matching
                ' lets through.
                If oFile.Name Like EmbeddedStringTable.GetString(13989) Then
                    tBaseName = oFile.Name
                    ' Replace removes every occurrence of the extension text, not just the
                    ' trailing one. A name whose extension text also appears earlier in the name
                    ' loses both occurrences before the lookup.
                    tBaseName = tBaseName.Replace(oFile.Extension, "").Trim()
                    oEntry = CType(m_FileListDocument.SelectSingleNode(EmbeddedStringTable.GetString(14002) & tBaseName & EmbeddedStringTable.GetString(12071)), XmlElement)
                    If oEntry IsNot Nothing Then
                        ' A duplicate key makes Add throw, and the outer Catch then ends the whole
                        ' method before any item is added.
                        oEntries.Add(oEntry.GetAttribute(EmbeddedStringTable.GetString(14061)), oEntry)
                    End If
                End If
            Next

            ' When rShowAll is True, only the entries in the list document whose key is absent
            ' from the files found above are added. The found entries themselves are not added on
            ' this path.
            If rShowAll Then
                For Each oEntry In m_FileListDocument.SelectNodes(EmbeddedStringTable.GetString(14076))
                    tKey = oEntry.GetAttribute(EmbeddedStringTable.GetString(14061))
                    If Not oEntries.ContainsKey(tKey) Then
                        tImageKey = oEntry.GetAttribute(EmbeddedStringTable.GetString(14113))
                        Try
                            ' A failure on one item writes the image key to the console and moves
                            ' on to the next entry.
                            rListView.Items.Add(tKey, oEntry.GetAttribute(EmbeddedStringTable.GetString(8626)), tImageKey)
                        Catch ex As Exception
                            Console.WriteLine(tImageKey & EmbeddedStringTable.GetString(13088))
                        End Try
                    End If
                Next
            Else
                For Each tKey In oEntries.Keys
                    oEntry = CType(oEntries(tKey), XmlElement)
                    tImageKey = oEntry.GetAttribute(EmbeddedStringTable.GetString(14113))
                    ' The items are added in the SortedList's key order. A failure here goes to
                    ' the outer Catch and stops the remaining additions.
                    rListView.Items.Add(tKey, oEntry.GetAttribute(EmbeddedStringTable.GetString(8626)), tImageKey)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Friend Property Language() As String
        Get
            ' Only stored and returned here. The lookups in this class do not select documents or
            ' sections by it.
            Return m_Language
        End Get
        Set(ByVal value As String)
            m_Language = value
        End Set
    End Property

    ''' <summary>
    ''' Drops the references to all three documents. After that, lookups that dereference a document
    ''' hit Nothing inside their Try and return defaults, and LoadDocument fails into its message
    ''' box. m_Disposed is set even when rDisposing is False.
    ''' </summary>
    Protected Overridable Sub ReleaseResources(ByVal rDisposing As Boolean)
        If Not m_Disposed Then
            If rDisposing Then
                m_MainDocument = Nothing
                m_FileListDocument = Nothing
                m_OverrideDocument = Nothing
            End If
        End If
        m_Disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Passes True so the document references are released. SuppressFinalize then marks the
        ' object as needing no finalization.
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

End Namespace
