' Loads a source XML document and a second reference document, then walks the source tree
' recursively and overwrites source attribute values with the values found at the matching node of
' the reference document. The source is saved to OutPath at the end. Most nodes are matched by a
' positional path built from the source node. Childless elements with one particular tag name are
' matched by a key attribute instead, and only a fixed set of their attributes is copied. Both
' documents are fields that SyncFiles loads before CheckNodeTree runs, and a failed load leaves
' the field as Nothing. ReadRootAttribute is independent and reads one attribute from a separate
' file.
Imports System.Xml


Namespace CodePrinting
Friend Class AttributeSynchronizer
    Implements System.IDisposable
    ''' <summary>
    ''' Passed to the log as the class part of the context before each step.
    ''' </summary>
    Private ClassName As String = EmbeddedStringTable.GetString(20142)
    ''' <summary>
    ''' Document that receives the values and is saved by SyncFiles.
    ''' </summary>
    Private XmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
    ''' <summary>
    ''' Reference document whose values win whenever an attribute differs.
    ''' </summary>
    Private ObjDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
    ''' <summary>
    ''' Name receives the positional path of the changed node, not the element name.
    ''' </summary>
    Friend Delegate Sub AttributeChangedHandler(ByVal Name As String, ByVal AttributeName As String, ByVal OldVAlue As String, ByVal NewValue As String)
    Friend Event AttributeChanged As AttributeChangedHandler
    ''' <summary>
    ''' For each attribute of Node, looks up the node at XPath in ObjDoc. If that node carries the
    ''' same attribute with a different value, the value is copied into Node and AttributeChanged is
    ''' raised. Attributes present only on one side are neither added nor removed.
    ''' </summary>
    Private Sub CheckNodes(ByVal Node As System.Xml.XmlNode, ByVal XPath As String)
        Dim FuncName As String = ""
        Try
            PrintHelpers.Log.SetContext(Me.ClassName, EmbeddedStringTable.GetString(19254), "")
            If (Node Is Nothing) Then
                Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19289), EmbeddedStringTable.GetString(19254), XPath))
            Else
                Dim At As System.Xml.XmlAttribute
                ' Only element nodes have an attribute collection, so leaf text and comment nodes
                ' land here and are only logged.
                If (Node.Attributes Is Nothing) Then
                    Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19394), EmbeddedStringTable.GetString(19254), Node, XPath))
                Else
                    For Each At In Node.Attributes
                        If (Me.ObjDoc Is Nothing) Then
                            Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19491), EmbeddedStringTable.GetString(19254), Node, XPath))
                        Else
                            ' Each step of the path holds the element's position among its
                            ' same-named siblings, so a sibling is compared with its counterpart.
                            Dim SelectedNode As System.Xml.XmlNode = Me.SelectNode(Me.ObjDoc, XPath)
                            If (SelectedNode Is Nothing) Then
                                Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19608), EmbeddedStringTable.GetString(19254), SelectedNode, XPath))
                            Else
                                ' If the path selects a non-element node, this cast throws. The
                                ' exception is reported at the catch below, and the remaining
                                ' attributes of this node are skipped.
                                Dim Element As System.Xml.XmlElement = CType(SelectedNode, System.Xml.XmlElement)
                                If (Element.HasAttribute(At.Name) = True) Then
                                   Dim obj_AttributeValue As String = Element.Attributes(At.Name).Value.ToString()
                                   Dim xml_AttributeValue As String = At.Value
                                   If Not (xml_AttributeValue = obj_AttributeValue) Then
                                        Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19675), xml_AttributeValue, obj_AttributeValue, At.Name))
                                        ' Changing a value does not alter the attribute
                                        ' collection, so the enumeration continues normally.
                                        Node.Attributes(At.Name).Value = obj_AttributeValue
                                        'Event auslösen
                                        RaiseEvent AttributeChanged(XPath, At.Name, xml_AttributeValue, obj_AttributeValue)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
            PrintHelpers.ReportException(ex, FuncName)
        End Try
    End Sub

    ''' <summary>
    ''' Walks NodeList depth-first. Nodes with children are compared and then recursed into.
    ''' Childless elements with the key-matched tag trigger one document-wide key comparison, and
    ''' other childless nodes are compared by path. ParentNodeList is only passed on to the
    ''' recursive call.
    ''' </summary>
    Private Function CheckNodeTree(ByVal XmlDoc As System.Xml.XmlDocument, ByVal ObjDoc As System.Xml.XmlDocument, ByVal NodeList As System.Xml.XmlNodeList, ByVal ParentNodeList As System.Xml.XmlNodeList) As Boolean
        Dim FuncName As String = ""
        Dim XPath As String = ""
        Dim IsNotChanged As Boolean = False
        Dim n As System.Xml.XmlNodeList
        Dim neu As System.Xml.XmlNodeList
        Dim bPosChecked As Boolean = False
        Try
            PrintHelpers.Log.SetContext(Me.ClassName, EmbeddedStringTable.GetString(19724), "")
            ' With either document missing, nothing is walked and the result is still True.
            If ((Not (XmlDoc Is Nothing) And Not (ObjDoc Is Nothing))) Then
                Dim Node As System.Xml.XmlNode
                For Each Node In NodeList
                    PrintHelpers.ProcessPendingEvents()
                    ' The path is rebuilt from scratch for every node by climbing to the document
                    ' root.
                    If (Node.HasChildNodes = True) Then
                        XPath = ""
                        Me.BuildXPath(XmlDoc, Node, XPath)
                        Dim Name As String = ""
                        Me.CheckNodes(Node, XPath)
                        Me.CheckNodeTree(XmlDoc, ObjDoc, Node.ChildNodes, ParentNodeList)
                    Else
                        XPath = ""
                        Me.BuildXPath(XmlDoc, Node, XPath)
                        Dim Name As String = ""
                        If (Node.Name = EmbeddedStringTable.GetString(19739)) Then
                            ' bPosChecked is local to each call, so the key pass runs at most once
                            ' per sibling list. It can run again when a nested list contains
                            ' another such element.
                            If (bPosChecked = False) Then
                                bPosChecked = True
                                ' GetElementsByTagName searches the whole document, so one pass
                                ' covers every key-matched element, not just this subtree.
                                neu = Me.GetPositionElements(XmlDoc)
                                n = Me.GetPositionElements(ObjDoc)
                                If (Not (n Is Nothing) And Not (neu Is Nothing)) Then
                                    Dim El As System.Xml.XmlElement
                                    For Each El In neu
                                        PrintHelpers.ProcessPendingEvents()
                                        ' If an element lacks the key attribute, this line throws.
                                        ' The catch then aborts the rest of this walk level.
                                        Dim Schl As String = El.Attributes(EmbeddedStringTable.GetString(8626)).Value.ToString()
                                        Dim OldNode As System.Xml.XmlNode = Me.FindNodeByKey(ObjDoc, Schl)
                                        If Not (OldNode Is Nothing) Then
                                            Dim At As System.Xml.XmlAttribute
                                            For Each At In El.Attributes
                                            ' Only the attribute names listed here are
                                            ' synchronised; Continue For skips every other
                                            ' attribute.
                                            Select Case At.Name
                                                Case EmbeddedStringTable.GetString(18156), EmbeddedStringTable.GetString(18196), EmbeddedStringTable.GetString(18287), _
                                                    EmbeddedStringTable.GetString(18296), EmbeddedStringTable.GetString(18309), EmbeddedStringTable.GetString(18213), _
                                                    EmbeddedStringTable.GetString(18245)
                                                Case Else
                                                    Continue For
                                            End Select
                                            Dim Element As System.Xml.XmlElement = CType(OldNode, System.Xml.XmlElement)
                                            If (Element.HasAttribute(At.Name) = True) Then
                                                Dim obj_AttributeValue As String = Element.Attributes(At.Name).Value.ToString()
                                                Dim xml_AttributeValue As String = At.Value
                                                If Not (xml_AttributeValue = obj_AttributeValue) Then
                                                    ' Unlike CheckNodes, this path logs the difference
                                                    ' but raises no AttributeChanged event.
                                                    Console.WriteLine(String.Format(EmbeddedStringTable.GetString(19748), xml_AttributeValue, obj_AttributeValue, At.Name, Schl))
                                                    El.Attributes(At.Name).Value = obj_AttributeValue
                                                End If
                                            End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            Me.CheckNodes(Node, XPath)
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            PrintHelpers.ReportException(ex, FuncName)
        End Try
        ' IsNotChanged is never assigned, so the result is True, even after an exception has been
        ' reported.
        Return Not IsNotChanged
    End Function
    ''' <summary>
    ''' Prefixes each ancestor's name and its position among its same-named siblings, e.g.
    ''' "Font[2]", until the document node is reached, then cuts sXPath at the last separator.
    ''' Without a separator, Substring(0, -1) throws.
    ''' </summary>
    Private Sub BuildXPath(ByVal Doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByRef sXPath As String)
        If (Node.NodeType = System.Xml.XmlNodeType.Document) Then
            Dim pos As Integer = sXPath.LastIndexOf(EmbeddedStringTable.GetString(9743))
            sXPath = sXPath.Substring(0,pos)
        Else
            ' Example: in a root with children A, B and A, the second A sees siblings B and A
            ' before it. Only A matches its name, so position becomes 2 and the step reads A[2].
            Dim position As Integer = 1
            Dim sibling As System.Xml.XmlNode = Node.PreviousSibling
            While Not (sibling Is Nothing)
                If (sibling.Name = Node.Name) Then position += 1
                sibling = sibling.PreviousSibling
            End While
            sXPath = String.Format(EmbeddedStringTable.GetString(19859), Node.Name & "[" & position & "]", sXPath)
            Me.BuildXPath(Doc, Node.ParentNode, sXPath)
        End If
    End Sub
    ''' <summary>
    ''' Returns the matching elements in document order. The list is live, so changes to the
    ''' document show up in it.
    ''' </summary>
    Private Function GetPositionElements(ByVal Doc As System.Xml.XmlDocument) As System.Xml.XmlNodeList
        Return Doc.GetElementsByTagName(EmbeddedStringTable.GetString(19739))
    End Function
    ''' <summary>
    ''' The key is inserted into the query text as is, without escaping.
    ''' </summary>
    Private Function FindNodeByKey(ByVal Doc As System.Xml.XmlDocument, ByVal Schl As String) As System.Xml.XmlNode
        Return Doc.SelectSingleNode(String.Format(EmbeddedStringTable.GetString(19874), Schl))
    End Function
    ''' <summary>
    ''' Returns the first match or Nothing. An invalid expression throws an XPathException.
    ''' </summary>
    Private Function SelectNode(ByVal Doc As System.Xml.XmlDocument, ByVal Schl As String) As System.Xml.XmlNode
        Return Doc.SelectSingleNode(Schl)
    End Function
    ''' <summary>
    ''' Loads the source file from PrintHelpers.CreateSourcePath and then XMLDocName, compares them,
    ''' and saves the updated source to OutPath. A load failure shows a message box and skips the
    ''' save. True is returned on every path.
    ''' </summary>
    Friend Function SyncFiles(ByVal XMLDocName As String, ByVal OutPath As String) As Boolean
        Dim FuncName As String = ""
        Try
            PrintHelpers.Log.SetContext(Me.ClassName, EmbeddedStringTable.GetString(19913), "")
            Try
                ' Without a resolver, Load does not fetch external DTDs or entities.
                Me.XmlDoc.XmlResolver = Nothing
                Me.XmlDoc.Load(PrintHelpers.CreateSourcePath())

            Catch ex As System.Exception
                ' Clearing the field is how the following check learns that loading failed.
                Me.XmlDoc = Nothing
            End Try
            If (Me.XmlDoc Is Nothing) Then
                Dim retVal As MsgBoxResult = MsgBox(String.Format(EmbeddedStringTable.GetString(19942), PrintHelpers.CreateSourcePath()))

            Else
                Try
                    Me.ObjDoc.XmlResolver = Nothing
                    Me.ObjDoc.Load(XMLDocName)
                Catch ex As System.Exception
                    Me.ObjDoc = Nothing
                End Try

                If (Me.ObjDoc Is Nothing) Then
                    Dim retVal As MsgBoxResult = MsgBox(String.Format(EmbeddedStringTable.GetString(19942), XMLDocName))

                Else
                    ' The same query selects the starting nodes in both documents, but only the
                    ' source list drives the walk.
                    Dim NodeList As System.Xml.XmlNodeList = Me.XmlDoc.SelectNodes(EmbeddedStringTable.GetString(20019))
                    Dim ParentNodeList As System.Xml.XmlNodeList = Me.ObjDoc.SelectNodes(EmbeddedStringTable.GetString(20019))

                    If (Me.CheckNodeTree(Me.XmlDoc, Me.ObjDoc, NodeList, ParentNodeList) = True) Then

                        ' Save overwrites any existing file at OutPath.
                        Me.XmlDoc.Save(OutPath)
                    End If
                End If
            End If
        Catch ex As System.Exception
            PrintHelpers.ReportException(ex, FuncName)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads the given file into a local document and returns the trimmed value of one attribute of
    ''' a fixed node. If the attribute is absent, a fixed fallback string is returned instead. If
    ''' the node is missing, the cast result is Nothing and HasAttribute throws. The exception is
    ''' shown in a critical message box, and the same fallback is returned.
    ''' </summary>
    Friend Function ReadRootAttribute(ByVal MDIxmlForRichedit As String) As String
        Dim _Xml As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Try
            _Xml.XmlResolver = Nothing
            _Xml.Load(MDIxmlForRichedit)
            Dim Schl As System.Xml.XmlElement = CType(Me.SelectNode(_Xml, EmbeddedStringTable.GetString(9882)), System.Xml.XmlElement)
            If (Schl.HasAttribute(EmbeddedStringTable.GetString(1323))) Then
                Return Schl.Attributes(EmbeddedStringTable.GetString(1323)).Value.ToString().Trim()

            End If
        Catch ex As System.Exception
            MsgBox(String.Format(EmbeddedStringTable.GetString(20038), MDIxmlForRichedit, ex.ToString()), MsgBoxStyle.Critical)
        End Try
        Return EmbeddedStringTable.GetString(20131)
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second ReleaseResources call a no-op.
    ''' </summary>
    Private disposedValue As Boolean ' Dient zur Erkennung überflüssiger Aufrufe

    ' IDisposable
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.XmlDoc = Nothing
                Me.ObjDoc = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region
#Region " IDisposable Support "
    ' Visual Basic fügt diesen Code zur korrekten Implementierung des deaktivierbaren
    ' Musters hinzu.
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in ReleaseResources(ByVal disposing As Boolean) ein
        ReleaseResources(True)
    End Sub
#End Region
End Class
End Namespace
