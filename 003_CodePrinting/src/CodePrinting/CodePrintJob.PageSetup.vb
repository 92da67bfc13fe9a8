' Configures a print document and its source-code renderer from the job's Config settings, and
' finds the procedure under the code pane's selection. ApplyPageSetup copies printer, paper,
' orientation and margins onto the root document. InitializePreview stores the document, render
' area and source renderer in shared fields, which AppendNewLine and the SourceCodeRenderer built
' at its end then use. GetSelectedProcedure maps the cursor line to a procedure name and, by
' reference, to its section kind. Option Compare Text makes every = string comparison here
' case-insensitive, including the margin unit check.
Option Compare Text

Imports BelveNexTools.Interop.VBAExtensibility
Imports BelveNex.PrintPreview

Namespace CodePrinting
Partial Class CodePrintJob
    Implements IDisposable

#Region " Fields and Constructors "

#End Region

#Region " Methods "
	''' <summary>
	''' Applies settings in a fixed order: the printer comes first because the paper list is read
	''' for the chosen printer, then paper, orientation, margins and the Reserved flag. An
	''' ArithmeticException is caught without being reported. Any other exception goes to
	''' ReportException with an empty message, and settings already assigned stay in place.
	''' </summary>
	Friend Sub ApplyPageSetup(ByVal rootDoc As S1PrintDocument)
		Dim message As String = ""
		Try

			Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2246), "")

            With rootDoc
                Log.LogMessage(EmbeddedStringTable.GetString(2281) & Trim(Config.PrintSettings.PrinterName))

                Try
                    ' If the configured printer name is rejected, a fixed fallback name from the
                    ' string table is assigned instead.
                    .Printer = Trim(Config.PrintSettings.PrinterName)
                Catch ex As Exception
                    .Printer = EmbeddedStringTable.GetString(2300)
                End Try

                Log.LogMessage(EmbeddedStringTable.GetString(2317) & CInt(Config.PageSetup.PaperSize2))


                ' Sizes are matched by RawKind, so driver-specific sizes outside the PaperKind
                ' enum can still be found. A Custom match does not leave the loop, so a later
                ' matching entry can override it, while a standard match exits at once.
                For Each paperSize As System.Drawing.Printing.PaperSize In rootDoc.PaperSizes(.Printer)

                    If paperSize.RawKind = Config.PageSetup.PaperSize2 Then
                        Select Case True
                            Case paperSize.Kind = System.Drawing.Printing.PaperKind.Custom
                                .PaperKind = System.Drawing.Printing.PaperKind.Custom
                                ' PaperSize reports dimensions in hundredths of an inch, hence the
                                ' division: a Height of 1100 becomes 11 inches.
                                .PageLayout.PageSettings.Height = New C1.C1Preview.Unit(paperSize.Height / 100, C1.C1Preview.UnitTypeEnum.Inch)
                                .PageLayout.PageSettings.Width = New C1.C1Preview.Unit(paperSize.Width / 100, C1.C1Preview.UnitTypeEnum.Inch)
                            Case Else
                                Try
                                    ' If the raw value cannot be assigned as a PaperKind, Letter
                                    ' is used. When no size matches, the paper kind is left as it
                                    ' was.
                                    .PaperKind = Config.PageSetup.PaperSize2
                                Catch ex As Exception
                                    .PaperKind = System.Drawing.Printing.PaperKind.Letter
                                End Try
                                Exit For
                        End Select
                    End If
                Next

                Log.LogMessage(EmbeddedStringTable.GetString(2342) & CInt(Config.PageSetup.Orientation))

                ' Only the Landscape2 orientation value gives landscape, and any other value gives
                ' portrait.
                .Landscape = Config.PageSetup.Orientation = PaperSource.Landscape2

                Dim unitType As String = Config.PageSetup.Margins.Units
                Log.LogMessage(EmbeddedStringTable.GetString(2371) & Config.PageSetup.Margins.Top2 & unitType)

                Try

                    ' A case-insensitive match on the unit string means inches. Any other value,
                    ' including an empty one, means millimetres, and every margin follows this
                    ' pattern.
                    If unitType = EmbeddedStringTable.GetString(2396) Then

                        .MarginTop = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Top2), C1.C1Preview.UnitTypeEnum.Inch)
                    Else
                        .MarginTop = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Top2), C1.C1Preview.UnitTypeEnum.Mm)
                    End If

                Catch ex As Exception
                    ' A margin that cannot be converted to a Double falls back to 1440 twips,
                    ' which is one inch, without affecting the other margins.
                    .MarginTop = New C1.C1Preview.Unit(1440, C1.C1Preview.UnitTypeEnum.Twip)
                End Try

                Log.LogMessage(EmbeddedStringTable.GetString(2401) & Config.PageSetup.Margins.Bottom & unitType)

                Try
                    If unitType = EmbeddedStringTable.GetString(2396) Then
                        .MarginBottom = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Bottom), C1.C1Preview.UnitTypeEnum.Inch)
                    Else
                        .MarginBottom = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Bottom), C1.C1Preview.UnitTypeEnum.Mm)
                    End If
                Catch ex As Exception
                    .MarginBottom = New C1.C1Preview.Unit(1440, C1.C1Preview.UnitTypeEnum.Twip)
                End Try

                Log.LogMessage(EmbeddedStringTable.GetString(2432) & Config.PageSetup.Margins.Left2 & unitType)

                Try
                    If unitType = EmbeddedStringTable.GetString(2396) Then
                        .MarginLeft = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Left2), C1.C1Preview.UnitTypeEnum.Inch)
                    Else
                        .MarginLeft = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Left2), C1.C1Preview.UnitTypeEnum.Mm)
                    End If
                Catch ex As Exception
                    .MarginLeft = New C1.C1Preview.Unit(1440, C1.C1Preview.UnitTypeEnum.Twip)
                End Try

                Log.LogMessage(EmbeddedStringTable.GetString(2459) & Config.PageSetup.Margins.Right & unitType)

                Try
                    If unitType = EmbeddedStringTable.GetString(2396) Then
                        .MarginRight = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Right), C1.C1Preview.UnitTypeEnum.Inch)
                    Else
                        .MarginRight = New C1.C1Preview.Unit(Convert.ToDouble(Config.PageSetup.Margins.Right), C1.C1Preview.UnitTypeEnum.Mm)
                    End If
                Catch ex As Exception
                    .MarginRight = New C1.C1Preview.Unit(1440, C1.C1Preview.UnitTypeEnum.Twip)
                End Try

                ValidateRegistration()

                Log.LogMessage(String.Format(EmbeddedStringTable.GetString(2488), Not IsDebugMode))
                ' Reserved is set to the opposite of IsDebugMode, after ValidateRegistration has
                ' run.
                rootDoc.Reserved = Not IsDebugMode
                Log.LogMessage(EmbeddedStringTable.GetString(2543))
            End With

        Catch ae As ArithmeticException
        Catch ex As Exception
            ReportException(ex, message)
        End Try
	End Sub

	Private Sub AppendNewLine()
		' Relies on _sourceRenderer having been set by InitializePreview. While IsPrintingActive
		' is true, the call does nothing.
		If Not IsPrintingActive Then _sourceRenderer.NewLine()
	End Sub

	''' <summary>
	''' Returns the name of the procedure containing the start of the selection. It returns an empty
	''' string when there is no pane, no code, no procedure at that line, or an exception. If mode
	''' is still SectionNone after the lookup, it is replaced with a kind parsed from the procedure
	''' text.
	''' </summary>
	Friend Function GetSelectedProcedure(ByRef mode As SectionKind, ByVal MyCodeModule As CodeModule) As String
		Dim currentLine As Long
		Dim detectCurrentProcedure As String
		Dim myCodePane As CodePane

		Dim message As String = ""
		Try

			Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2582), "")

			myCodePane = MyCodeModule.CodePane
			If myCodePane Is Nothing Then
				Return String.Empty
			End If

			If Not HasCode(myCodePane.CodeModule) Then
				Return String.Empty
			End If

			With myCodePane
				Dim columnNumber As Integer
				Dim columnNumberEnd As Integer
				Dim lineNumberEnd As Integer
                    ' Only the start line of the selection is used; the column and end values are
                    ' read but not used.
                    .GetSelection(currentLine, columnNumber, lineNumberEnd, columnNumberEnd)

                    ' Reassigning the ByVal parameter changes only the local reference, not the
                    ' caller's variable.
                    MyCodeModule = myCodePane.CodeModule
				Dim cRed As New CodeModuleReader(MyCodeModule)
				detectCurrentProcedure = cRed.InvokeProcOfLine("", CInt(currentLine), mode)

				If detectCurrentProcedure = "" Then
					Return String.Empty
				Else
					message = String.Format(EmbeddedStringTable.GetString(2629), detectCurrentProcedure)
					Dim length As Integer = MyCodeModule.ProcCountLines(detectCurrentProcedure, mode)
					Dim procStart As Integer = MyCodeModule.ProcStartLine(detectCurrentProcedure, mode)
					Dim procBody As Integer = MyCodeModule.ProcBodyLine(detectCurrentProcedure, mode)
					Dim y As Integer = procBody + length - 1
					Dim x As Integer = procBody - procStart
					Dim z As Integer = Math.Abs(x)
					Dim endheading As Integer = y - z
					Dim code As String = MyCodeModule.Lines(procBody, endheading - procBody + 1)
					If mode = SectionKind.SectionNone Then
						' Parsing runs only when no particular kind was requested or found, so a
						' kind that is already set is kept.
						mode = cRed.ParseProcedureKind(code)
					End If
					Return detectCurrentProcedure
				End If
			End With
        Catch ex As Exception
            ReportException(ex, message)
            GetSelectedProcedure = String.Empty
        End Try
    End Function

	''' <summary>
	''' Clears and refills the single shared list and returns that same instance, so any list
	''' returned earlier is emptied too. For input 5 an entry gets StartLine 5 and EndLine 15.
	''' </summary>
	Friend Function BuildLineEntries(ParamArray lineNumbers As Integer()) As ArrayList
		_codeLines.Clear()
		' An empty call gives a UBound of -1, so the loop is skipped and the cleared list is
		' returned.
		For count = LBound(lineNumbers) To UBound(lineNumbers)
			Dim objLine As New ProcedureInfo
			With objLine
				.StartLine = lineNumbers(count)
				.EndLine = lineNumbers(count) + 10
				.Kind = SectionKind.SectionNone
			End With
			_codeLines.Add(objLine)
		Next
		Return _codeLines
	End Function

	''' <summary>
	''' Must run before AppendNewLine or any rendering, since it fills _printDocument, _renderArea2
	''' and _sourceRenderer. The message variable is updated between steps so that a failure is
	''' reported with the step reached. An empty render object is added to the document body first.
	''' </summary>
	Friend Sub InitializePreview(ByVal rootDoc As S1PrintDocument, ByVal prevCtrl As S1PrintPreviewControl, ByVal rndA As S1RenderArea, ByVal rndCd As S1RenderSourceCode)
		Dim message As String = ""
		Try
            Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(802), "")

			Log.LogMessage(String.Format(EmbeddedStringTable.GetString(2682), ""))
			message = EmbeddedStringTable.GetString(2682)

			_printDocument = rootDoc
			_emptyRender = New C1.C1Preview.RenderEmpty
			_printDocument.Body.Children.Add(_emptyRender)
			_renderArea2 = rndA
			message = EmbeddedStringTable.GetString(2727)
			_sourceRenderer = rndCd


			With _sourceRenderer
					' Line numbers take the Code font style as both parent and ambient parent, so
					' they print in the same font as the code.
					Dim cactiveStyle As C1.C1Preview.Style = _printDocument.getStyle(enFonts.Code)
					.OutputLineNumbers = Config.LineNumberOptions.OutputLineNumbers
					.LineNumberIncrement = Config.LineNumberOptions.Interval
					.LineNumberStyle.Parent = cactiveStyle
					.LineNumberStyle.AmbientParent = cactiveStyle

					.DrawConnectingLines = Config.ConnectingLines.Enabled
					.LabelConnectingLines = Config.ConnectingLines.ShadeLines
					' Outside colour mode, connecting lines are drawn in black whatever colour is
					' configured.
					.ConnectingLinesColor = CType(IIf(Config.FontManager.ColorMode, Config.ConnectingLines.Border.LineColor, System.Drawing.Color.Black), System.Drawing.Color)
					.ConnectingLinesThickness = Config.ConnectingLines.Border.LineWidth
					.CurrentIndentLevel = 0
					.ResetLineNumber = True

				If Config.AlternativeLineSettings.UseAlternativeLineColors Then
					Select Case True
						Case 1 = 1
					.AlternativeLineColor = Config.AlternativeLineSettings.Color
					.AlternativeLineColorAlphaBlend = Config.AlternativeLineSettings.AlphaBlend
					End Select
				Else
					' With alternative colours turned off, alternate lines get white, and the
					' alpha blend is still taken from the settings.
					.AlternativeLineColor = System.Drawing.Color.White
					.AlternativeLineColorAlphaBlend = Config.AlternativeLineSettings.AlphaBlend
				End If
			End With

            _sourceRenderer.ShowGrid = Config.ShowGrid

            Log.LogMessage(String.Format(EmbeddedStringTable.GetString(2804), ""))

            ' The solution explorer window is created once and reused by later calls.
            If m_winSolutionExplorer Is Nothing Then
                m_winSolutionExplorer = New VBAcodePrint.SolutionExplorerWindow
            End If
            ' Built last because it takes the renderer references set above. _componentRenderer is
            ' passed as it currently stands, since it is not assigned here.
            _lineRenderer = New SourceCodeRenderer(m_winSolutionExplorer, _sourceRenderer, _componentRenderer, _renderArea2)

        Catch ex As Exception
            ReportException(ex, message)
        End Try
    End Sub

	Private Function NormalizeLineEndings(ByVal tmpPath As String) As String
		Dim message As String = ""
		Dim tmp As String = ""

		Try
            Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2861), "")
			tmp = tmpPath
			' Replaces every occurrence of one string-table value with another. If the input is
			' Nothing, the Replace call fails, the error is reported, and Nothing is returned.
			tmp = tmp.Replace(EmbeddedStringTable.GetString(1510), EmbeddedStringTable.GetString(2141))

		Catch ex As Exception
			ReportException(ex, message)
		End Try
		Return tmp
	End Function

#End Region

End Class
End Namespace
