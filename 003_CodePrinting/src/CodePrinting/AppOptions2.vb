' Holds the application's printing options and loads them from an XML settings file kept in
' PrintHelpers.SettingsDocument, and it also checks the stored registration. LoadOptions makes
' sure the settings file exists by copying a source file, then loads it. It reads values through
' ReadConfigValue, which converts attribute text to the type of the supplied default and applies
' optional range limits. TryReadVersion loads into the same shared document, so calling it
' replaces whatever LoadOptions loaded. Registration runs from ValidateStoredRegistration to
' ValidateRegistration, which drives a LicenseChecker whose events fill the private key and state
' fields, and then compares the serial's version block with the running assembly.
Imports System.IO
Imports System.Xml

Namespace CodePrinting
Partial Friend Class AppOptions2

    Private Const OptionsTypeName As String = "clsOptions"

    Friend AlternativeLineSettings As PrintHelpers.ColorSpec

    Friend DesignerImage As PrintHelpers.PageState
    Friend ConnectingLines As PrintHelpers.LineStyleState
    Friend Coversheet As PrintHelpers.PatternState
    Friend DividerLineOptions As PrintHelpers.HeaderState()
    Friend FontManager As New BelveNex.PrintPreview.clsFonts()
    Friend HeaderFooter As PrintHelpers.RefPair
    Friend ProcedureSettings As PrintHelpers.ProcessingState
    Friend Indent As PrintHelpers.BreakState
    Friend IndexSettings As PrintHelpers.FlowState
    Friend LineNumberOptions As PrintHelpers.SpacingState
    Friend PageSetup As PrintHelpers.PageSetup


    Friend Cache As New Collections.Hashtable
    Friend Preview As PrintHelpers.ZoomSettings
    Friend PrintSettings As PrintHelpers.FileNameHolder
    Friend Registration As PrintHelpers.ProjectDetails2
    Friend IsRegistered As Boolean
    Friend ExportSettings As PrintHelpers.TitleState
    Friend TableOfContents As PrintHelpers.PageFlags
    Friend Toolbar As PrintHelpers.CommandBarState


    Friend IsTrial As Boolean

    Friend Watermark As PrintHelpers.PathResult

    ''' <summary>
    ''' Registration result returned by ValidateRegistration once the serial's version block
    ''' matches. It is reset to Unregistered at the start of each validation and is otherwise
    ''' changed only through SetRegistrationState.
    ''' </summary>
    Private _registrationState As PrintHelpers.ErrorKind
    ''' <summary>
    ''' Filled by the KeyNotification handler while a LicenseChecker is verifying, and cleared at
    ''' the start of each validation.
    ''' </summary>
    Private _registrationKey As String

    Friend ExpiryDate As Date

    ''' <summary>
    ''' Assigned only for the length of SubmitRegistration. Because it is declared WithEvents, its
    ''' Handles-bound methods are attached on assignment and detached when it is set back to
    ''' Nothing.
    ''' </summary>
    Private WithEvents CheckRegistration As LicenseChecker

    ''' <summary>
    ''' Produces the same string-table entries that ReadConfigValue's Boolean branch tests against,
    ''' so a flag written with this reads back as the same value. IIf evaluates both lookups on
    ''' every call.
    ''' </summary>
    Friend Function FormatBoolean(ByVal Str As Boolean) As String
        Return IIf(Str, EmbeddedStringTable.GetString(6624), EmbeddedStringTable.GetString(8962))
    End Function

    ''' <summary>
    ''' ColorTranslator.ToOle returns a signed Integer. Copying its four bytes into a UInt32 keeps
    ''' the bit pattern, so a value with the top bit set, such as -2147483648, comes out as
    ''' 2147483648 instead of overflowing a numeric conversion.
    ''' </summary>
    Friend Function ColorToUInt(ByVal Col As Color) As UInteger
        Dim Ret As Integer = ColorTranslator.ToOle(Col)

        Dim bt As Byte() = BitConverter.GetBytes(Ret)
        Return BitConverter.ToUInt32(bt, 0)
    End Function


    ''' <summary>
    ''' Appends every element followed by the terminator, then strips one trailing terminator: for
    ''' {"a","b"} with ", " it builds "a, b, " and returns "a, b". An empty array gives "", and an
    ''' empty terminator leaves the text unchanged. Elements are read late-bound, so ArrayData must
    ''' be indexable at run time.
    ''' </summary>
    Private Function JoinWithSeparator(ByVal ArrayData As Object, ByVal Terminator As String) As String
        ' Liefert einen Wert aus einem 1-dimensionalen Array als String
        ' In Verbindung mit dem Terminator String
        Dim RString As String = ""
        Dim Start As Integer
        Dim LenArr As Integer = LBound(ArrayData)
        Dim UbArr As Integer = UBound(ArrayData)

        For Start = LenArr To UbArr
            RString = RString & ArrayData(Start) & Terminator
        Next

        RString = If(Right(RString, Len(Terminator)) = Terminator, Left(RString, Len(RString) - Len(Terminator)), RString)
        Return RString
    End Function

    Private Function GetAttributeOrDefault(ByVal XN As Xml.XmlNode, ByVal Item As String, ByVal Ret As String) As String
        ' Bei einer Exception wird Ret als Rückgabewert hergenommen.
        Dim Res As String = ""
        Try
            ' A missing attribute makes GetNamedItem return Nothing, so reading Value throws and
            ' the catch returns Ret instead; a Nothing node ends the same way.
            Res = XN.Attributes.GetNamedItem(Item).Value.Trim()
        Catch ex As Exception
            Res = Ret
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Starts from defaultValue and replaces it only when the section node exists and the attribute
    ''' text is non-empty. The runtime type of defaultValue decides how the text is converted, so
    ''' callers pass a typed default to get a typed result. Range limits apply only when both
    ''' minValue and maxValue differ from -1.
    ''' </summary>
    Friend Function ReadConfigValue(ByRef sectionPath As String, ByRef attributeName As String, ByRef defaultValue As Object, Optional ByVal minValue As Long = -1, Optional ByVal maxValue As Long = -1) As Object
        Dim attributeValue As String
        Dim intValue As Integer
        Dim decimalValue As Decimal
        Dim doubleValue As Double
        Dim message As String
        Dim result As Object = ""
        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(14172), "")
            result = defaultValue

            Dim element As XmlElement
            Try
                ' A malformed XPath throws; the error is logged and treated like a missing
                ' section, so the default is returned.
                element = PrintHelpers.SettingsDocument.SelectSingleNode(sectionPath)
            Catch ex As Exception
                message = EmbeddedStringTable.GetString(14193) & sectionPath & EmbeddedStringTable.GetString(14238)
                PrintHelpers.Log.LogMessage(message)
                element = Nothing
            End Try

            If element Is Nothing Then
                ' Default Wert wird einfach zurückgegeben
                result = defaultValue
            Else
                attributeValue = element.GetAttribute(attributeName.Trim)
                If attributeValue = "" Then
                    result = defaultValue
                Else
                    ' The three enum kinds are parsed as Integer alongside plain Integer, so enum
                    ' defaults come back as Integer values that the caller converts.
                    If TypeOf defaultValue Is PrintHelpers.ContentKind Or TypeOf defaultValue Is PrintHelpers.FlowKind Or TypeOf defaultValue Is PrintHelpers.LineKind Or TypeOf defaultValue Is Integer Then
                        ' Einen Integer aus dem String parsen
                        If IsNumeric(attributeValue) Then
                            Try
                                intValue = Integer.Parse(attributeValue)
                                result = intValue
                            Catch ex As Exception
                                ' If the numeric text does not fit an Integer, the default
                                ' converted to Integer is used instead, and it still goes through
                                ' the range test below.
                                intValue = defaultValue
                            End Try
                            ' Kein Minimun oder Maximum angegeben
                            If minValue = -1 Or maxValue = -1 Then
                                result = intValue
                            Else
                                ' Ungültig wird als Default behandelt
                                If intValue < minValue Or intValue > maxValue Then
                                    Return defaultValue
                                End If

                                result = intValue
                            End If
                        Else
                            result = defaultValue
                        End If
                    ElseIf TypeOf defaultValue Is Decimal Then
                        ' Einen Decimal aus dem String parsen
                        If IsNumeric(attributeValue) Then
                            decimalValue = Decimal.Parse(attributeValue, System.Globalization.CultureInfo.InvariantCulture)
                            ' Kein Minimum oder Maximum angegeben
                            If minValue = -1 Or maxValue = -1 Then
                                result = decimalValue
                            Else
                                ' Ungültig wird als Default behandelt
                                If decimalValue < minValue Or decimalValue > maxValue Then
                                    Return defaultValue
                                End If

                                result = decimalValue
                            End If
                        Else
                            result = defaultValue
                        End If
                    ElseIf TypeOf defaultValue Is Double Then
                        ' Einen Double aus dem String parsen
                        If IsNumeric(attributeValue) Then
                            doubleValue = Double.Parse(attributeValue, System.Globalization.CultureInfo.InvariantCulture)
                            ' Kein Minimum oder Maximum angegeben
                            If minValue = -1 Or maxValue = -1 Then
                                result = doubleValue
                            Else
                                ' Ungültig wird als Default behandelt
                                If doubleValue < minValue Or doubleValue > maxValue Then
                                    Return defaultValue
                                End If

                                result = doubleValue
                            End If
                        Else
                            Return defaultValue
                        End If
                    ElseIf TypeOf defaultValue Is Boolean Then
                        ' Any text other than the false string used by FormatBoolean counts as
                        ' True, so unexpected values read as True.
                        If attributeValue <> EmbeddedStringTable.GetString(8962) Then
                            result = True
                        Else
                            result = False
                        End If
                    Else
                        ' Other default types, String included, get the attribute text unchanged.
                        result = attributeValue
                    End If
                End If
            End If
        Catch ex As Exception
            ' Rethrows with the original stack, so callers such as LoadOptions handle the failure;
            ' the Decimal and Double parses have no local catch.
            Throw
        End Try

        Return result
    End Function

    Private Sub SubmitRegistration(ByVal userName As String, ByVal serialKey As String)
        ' The checker lives only for this call, and setting it back to Nothing detaches the
        ' KeyNotification and AttemptsNotification handlers.
        CheckRegistration = New LicenseChecker()
        CheckRegistration.Verify(userName, serialKey)
        CheckRegistration = Nothing
    End Sub

    ''' <summary>
    ''' Returns Unregistered unless the name check passes and the serial has five dash-separated
    ''' blocks whose third block is four hex digits matching the assembly version. Only then is the
    ''' state left by the checker's events returned.
    ''' </summary>
    Private Function ValidateRegistration(ByVal userName As String, ByVal serialKey As String) As PrintHelpers.ErrorKind
        ' #######################################
        ' Prüfen auf Registration
        ' #######################################

        _registrationState = PrintHelpers.ErrorKind.Unregistered
        _registrationKey = ""

        ' Registration durchführen
        SubmitRegistration(userName, serialKey)

        Dim matched As Boolean = False
        Dim iCtr As Integer = 0
        Dim iCtr2 As Integer = 0
        Dim key As Byte() = PrintHelpers.KeyBytes
        Dim patterns As String() = PrintHelpers.GetSearchPatterns()
        Dim decoded As Char()
        Dim userChars As Char() = userName.ToCharArray
        For iCtr = 0 To patterns.Length - 1
            ' Each pattern is decrypted and compared with the user name character by character,
            ' but only when the lengths agree; a full match sets matched to True.
            decoded = StringCipher.Decrypt(patterns(iCtr), key, PrintHelpers.SectionTitle, PrintHelpers.DefaultExtension).ToCharArray
            If decoded.Length = userName.Length Then
                matched = True
                For iCtr2 = 0 To decoded.Length - 1
                    If userChars(iCtr2) <> decoded(iCtr2) Then matched = False : Exit For
                Next
            End If
        Next

        ' If matched is still True after the loop, the name is rejected before the serial is
        ' examined.
        If matched = True Then
            Return PrintHelpers.ErrorKind.Unregistered
        Else
            ' Nötig um FXCop happy zu machen, da weiter unten auf serialKey.Split zugegriffen wird
            If serialKey Is Nothing Then
                Return PrintHelpers.ErrorKind.Unregistered
            End If

            ' The serial must split into exactly five blocks; any other count of dashes is
            ' rejected below.
            Dim parts As String() = serialKey.Split("-"c)

            ' Anzahl der Feldelemente sollte bei der Seriennummer immer 5 sein
            ' wenn nicht => Der Vergleich funktioniert auf keinen Fall
            If parts.Length <> 5 Then Return PrintHelpers.ErrorKind.Unregistered

            ' Dritter Block enthält die Version des Programms
            Dim versionPart As String = parts(2)

            ' #############################################
            ' Zwei Hex-Bytes zu Integer konvertieren
            ' #############################################
            If versionPart.Length <> 4 Then Return PrintHelpers.ErrorKind.Unregistered

            ' The first two hex digits are compared with the major version and the last two with
            ' the minor version: block "0203" yields 2 and 3, and it passes only when the version
            ' is 2.3.
            Dim Revision As Integer = Integer.Parse(versionPart.Substring(0, 2), System.Globalization.NumberStyles.HexNumber)
            Dim build As Integer = Integer.Parse(versionPart.Substring(2), System.Globalization.NumberStyles.HexNumber)

            ' #############################################
            ' Vergleich mit der Programmversion
            ' #############################################
            Dim assemblyInfo As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo( _
                Reflection.Assembly.GetExecutingAssembly())

            If Revision = assemblyInfo.Version.Major And assemblyInfo.Version.Minor = build Then
                Return _registrationState
            Else
                Return PrintHelpers.ErrorKind.Unregistered
            End If
        End If

    End Function


    Private Sub ValidateStoredRegistration()
        Dim userName As String = ""
        Dim serialKey As String = ""

        ' Cleared first, so a skipped check or any other result leaves debug mode off; only the
        ' two ErrorSix results switch it on.
        PrintHelpers.IsDebugMode = False

        userName = Trim(PrintHelpers.Config.Registration._titleText)
        serialKey = Trim(PrintHelpers.Config.Registration._authorText)
        Dim dateText As String = Trim(PrintHelpers.Config.Registration._dateText)
        Dim versionText As String = Trim(PrintHelpers.Config.Registration._versionText)

        ' Registration prüfen
        If serialKey <> "" Then
            Select Case ValidateRegistration(userName, serialKey)
                Case PrintHelpers.ErrorKind.ErrorSix006
                    PrintHelpers.IsDebugMode = True
                Case PrintHelpers.ErrorKind.ErrorSix007
                    PrintHelpers.IsDebugMode = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs only while CheckRegistration is assigned, which is during SubmitRegistration.
    ''' </summary>
    Private Sub SetRegistrationKey(ByRef key As String) Handles CheckRegistration.KeyNotification
        _registrationKey = key
    End Sub

    Private Sub SetRegistrationState(ByRef state As PrintHelpers.ErrorKind)
        _registrationState = state
    End Sub

    Private Sub HandleRegistrationChanged(ByRef value As Short) Handles CheckRegistration.AttemptsNotification

    End Sub

    ''' <summary>
    ''' Loads fileName into the shared SettingsDocument, replacing its current content, and reads a
    ''' dotted version string from it. With at least three parts, each non-integer part becomes 0,
    ''' so "3.1.x" gives 3, 1, 0. With fewer parts, the ByRef outputs keep the caller's values. A
    ''' load failure shows a message, sets all three to 0 and returns False.
    ''' </summary>
    Public Function TryReadVersion(ByVal fileName As String, ByRef major As Integer, ByRef minor As Integer, ByRef build As Integer) As Boolean
        Dim versionParts() As String
        Dim versionText As String

        Dim loadFailed As Boolean
        Try
            PrintHelpers.SettingsDocument.Load(fileName)
        Catch ex2 As Exception
            MsgBox(String.Format(EmbeddedStringTable.GetString(14261), fileName, ex2.Message.ToString), MsgBoxStyle.OkOnly, EmbeddedStringTable.GetString(14545))
            loadFailed = True
        End Try

        If loadFailed = False Then
            Dim sectionPath As String = EmbeddedStringTable.GetString(9882)
            Dim attributeName As String = EmbeddedStringTable.GetString(1323)
            Dim d As Object = ""

            ' The empty-string default means a missing section or attribute yields "", which
            ' splits into one part and leaves the outputs unchanged.
            versionText = ReadConfigValue(sectionPath, attributeName, d)

            versionParts = versionText.Split("."c)
            If versionParts.Length >= 3 Then
                If Integer.TryParse(versionParts(0), major) = False Then major = 0
                If Integer.TryParse(versionParts(1), minor) = False Then minor = 0
                If Integer.TryParse(versionParts(2), build) = False Then build = 0
            End If
        Else
            major = 0
            minor = 0
            build = 0
        End If

        Return Not loadFailed
    End Function

    Friend Function LoadOptions() As Boolean
        Dim errorContext As String = ""

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(14586), "")

            Dim AppPath As String = ""
            Dim XmlName As String

            ' Sixteen elements, indices 0 to 15, assigned on the shared Config instance rather
            ' than on this object's own field.
            PrintHelpers.Config.DividerLineOptions = New PrintHelpers.HeaderState(15) {}

            AppPath = PrintHelpers.CreateDetailsPath()

            ' On first run the settings file is created by copying the source file. Read-only
            ' flags are cleared on both paths so that Copy can overwrite.
            If Not File.Exists(AppPath) Then
                ClearReadOnly(PrintHelpers.CreateSourcePath())
                ClearReadOnly(AppPath)

                File.Copy(PrintHelpers.CreateSourcePath(), AppPath, True)
            End If

            Try
                PrintHelpers.SettingsDocument.Load(AppPath)
            Catch ex As Exception
                ' A load failure is signalled by clearing the shared document, which the following
                ' check uses to trigger restoring the file.
                PrintHelpers.SettingsDocument = Nothing
            End Try

            If PrintHelpers.SettingsDocument Is Nothing Then
                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(14623), EmbeddedStringTable.GetString(14632), MsgBoxStyle.Critical)
                ClearReadOnly(PrintHelpers.CreateSourcePath())
                ClearReadOnly(AppPath)

                ' The file is replaced by a fresh copy and loaded into a new document. This second
                ' load sits outside the inner Try, so a failure reaches the outer catch and
                ' LoadOptions returns False.
                File.Copy(PrintHelpers.CreateSourcePath(), AppPath, True)
                PrintHelpers.SettingsDocument = New System.Xml.XmlDocument()
                PrintHelpers.SettingsDocument.Load(AppPath)

            End If

            XmlName = EmbeddedStringTable.GetString(14741)
            With ProcedureSettings
                ' The default is a string, so ReadConfigValue returns either the raw attribute
                ' text or that default, which CType then converts to ProcessingDepth.
                .Depth = CType(ReadConfigValue(XmlName, EmbeddedStringTable.GetString(14772), EmbeddedStringTable.GetString(6624)), PrintHelpers.ProcessingDepth)
            End With

        Catch ex As Exception
            ' errorContext is never assigned, so the report carries an empty context.
            PrintHelpers.ReportException(ex, errorContext)
            Return False
        End Try

        Return True
    End Function
End Class
End Namespace
