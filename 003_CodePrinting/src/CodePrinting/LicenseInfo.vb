Namespace CodePrinting

    Friend Class LicenseValidator
        Private Const LICENSE_KEY_VALUE_NAME As String = "LicenseKey"

        Private mKeys() As BitAddress
        Private iNumDefinedLicenseKeys As Integer

        Private Declare Ansi Function MapFileAndCheckSum Lib "IMAGEHLP.DLL" Alias "MapFileAndCheckSumA" (ByVal Filename As String, ByVal HeaderSum As Long, ByVal CheckSum As Long) As Long

        ''' <summary>
        ''' Checks whether a license key matches the product key
        ''' </summary>
        ''' <param name="eSerialKeyString">Pass the product key string to process a key you have been granted.</param>
        ''' <param name="strProductKey">Pass the product key the license key was generated for.</param>
        ''' <returns>True if the checksum in the key matches the 4 character trunks</returns>
        ''' <remarks></remarks>
        Friend Function IsLicenseValid(ByVal eSerialKeyString As String, ByVal strProductKey As String) As Boolean
            IsLicenseValid = True

            Try
                Dim strLicenseValues(0) As String
                If parseLicenseKeyString(eSerialKeyString, strLicenseValues) Then
                    'Do checks on the key trunks
                    Dim lngResult1 As Long = getCRC32Checksum(strProductKey.ToUpper(PrintHelpers.Culture) & strLicenseValues(0) & strLicenseValues(1) & strLicenseValues(2) & strLicenseValues(3).ToUpper(PrintHelpers.Culture))
                    Dim bValid As Boolean = (lngResult1 = hexToLong(strLicenseValues(4)))
                    IsLicenseValid = bValid And Not IsExecutableTampered(System.Windows.Forms.Application.ExecutablePath)
                Else
                    IsLicenseValid = False
                End If
            Catch ex As Exception
                IsLicenseValid = False
            End Try
        End Function

        ''' <summary>
        ''' Function to read the registration values from a license key
        ''' </summary>
        ''' <param name="eSerialKeyString">Pass the product key string to process a key you have been granted.</param>
        ''' <param name="strSerialNumber">Pass the serial number the key was issued for.</param>
        ''' <param name="strApplicationName">Pass the expected application name that should match the internal name of the product for the key to be successfully decrypted. </param>
        ''' <param name="iValidityPeriod">Pass the validity period defining the type of license</param>
        ''' <param name="dteStartDate">Pass the registration return date to overwrite with the registration date encoded into the license key number</param>
        ''' <param name="lngDaysValidFor">Pass the reg value return value for the number of days the key will be valid from the date it was issued for.</param>
        ''' <returns>True if the license key can be successfully decrypted, false otherwise</returns>
        ''' <remarks></remarks>
        Friend Function TryReadLicense(ByVal eSerialKeyString As String, ByVal strSerialNumber As String, ByVal strApplicationName As String, ByVal iValidityPeriod As Integer, ByRef dteStartDate As Date, ByRef lngDaysValidFor As Long) As Boolean
            Dim strValues As String()
            Dim lngResult1 As Long
            Dim long2 As Long
            Dim long3 As Long
            Dim long4 As Long
            Dim i As Integer
            TryReadLicense = True

            Try
                ReDim strValues(0)
                'Get the serial number broken into components
                If Not parseLicenseKeyString(eSerialKeyString, strValues) Then
                    Return False
                End If
                'Do checks on the key trunks
                lngResult1 = getCRC32Checksum(strApplicationName.ToUpper(PrintHelpers.Culture) & strValues(0) & strValues(1) & strValues(2) & strValues(3))
                If lngResult1 <> hexToLong(strValues(4)) Then TryReadLicense = False
                For i = iNumDefinedLicenseKeys - 1 To 0 Step -1
                    readNextKey(mKeys(i), strValues)
                Next
                If iValidityPeriod = hexToLong(strValues(0)) Then
                    If hexToLong(strValues(4)) = lngResult1 Then
                        lngResult1 = getCRC32Checksum(strApplicationName.ToUpper(PrintHelpers.Culture))
                    End If
                End If
                'Calculate a checksum increment the values
                long2 = getCRC32Checksum(strValues(0).ToUpper(PrintHelpers.Culture), lngResult1)
                long3 = getCRC32Checksum(strValues(1).ToUpper(PrintHelpers.Culture), long2)
                long3 = getCRC32Checksum(strValues(2).ToUpper(PrintHelpers.Culture), long3)
                long4 = getCRC32Checksum(strSerialNumber.ToUpper(PrintHelpers.Culture), long3)

                'Values in the license key
                'strValues(0) = Validity period type
                'strValues(1) = Days from Jan 1 1970 license valid from
                'strValues(2) = Days valid for
                'strValues(3) = The checksum on the trunks 0-2 and the serial number
                'strValues(4) = Checksum on the application name and the trunks 0-3
                'Compare the final checksum from the license key string with what we generated
                If long4 = hexToLong(strValues(3)) Then
                    dteStartDate = DateAdd(DateInterval.Day, CDbl(hexToLong(strValues(1))), #1/1/1970#)
                    lngDaysValidFor = hexToLong(strValues(2))
                Else
                    TryReadLicense = False
                End If
            Catch ex As Exception
                TryReadLicense = False
            End Try
        End Function

        Friend Sub AddBlock(ByVal firstIndex As Long, ByVal firstBit As Long, ByVal secondIndex As Long, ByVal secondBit As Long)
            If iNumDefinedLicenseKeys = 0 Then mKeys = New BitAddress(iNumDefinedLicenseKeys) {} Else ReDim Preserve mKeys(iNumDefinedLicenseKeys)
            iNumDefinedLicenseKeys += 1

            If firstIndex < 0 Or firstIndex > 3 Or secondIndex < 0 Or secondIndex > 3 Then Err.Raise(5, "", "Invalid key parameter for number 1-3")
            If firstBit < 0 Or firstBit > 15 Or secondBit < 0 Or secondBit > 15 Then Err.Raise(5, "", "Invalid valid from/for parameter, use between 0-15")
            With mKeys(iNumDefinedLicenseKeys - 1)
                .FirstIndex = CByte(firstIndex)
                .FirstBit = CByte(firstBit)
                .SecondIndex = CByte(secondIndex)
                .SecondBit = CByte(secondBit)
            End With
        End Sub

        ''' <summary>
        ''' Function to parse the trunks into a string array that can be tested for keys.
        ''' </summary>
        ''' <param name="strLicenseKey">Pass the string containing the license key number string</param>
        ''' <param name="strKeyValue">Returns the serial number broken into its 5 segments.</param>
        ''' <returns>True if the serial key number could be split into 5 segments, false otherwise</returns>
        ''' <remarks></remarks>
        Private Function parseLicenseKeyString(ByVal strLicenseKey As String, ByRef strKeyValue As String()) As Boolean
            If InStr(strLicenseKey, "-") = 0 Then
                Return False
            End If
            strLicenseKey = Replace(strLicenseKey, EmbeddedStringTable.GetString(8959), EmbeddedStringTable.GetString(8962), 1, -1, CompareMethod.Text)
            strKeyValue = Split(strLicenseKey.ToUpper(PrintHelpers.Culture), "-", 5)
            If UBound(strKeyValue) <> 4 Then
                Return False
            End If
            Return True
        End Function

        Private Function hexToLong(ByVal strHex As String) As Long
            Dim lngValue As Long
            If strHex.TrimEnd().Equals("") Then
                Return 0
            Else
                Try
                    lngValue = CLng(EmbeddedStringTable.GetString(8965) & strHex)
                Catch ex As Exception
                End Try
                Return lngValue
            End If
        End Function

        Private Sub readNextKey(ByVal thisKeySetting As BitAddress, ByVal StrKeyValue() As String)
            If (hexToLong(StrKeyValue(thisKeySetting.FirstIndex)) And CLng(2 ^ thisKeySetting.SecondBit)) = 2 ^ thisKeySetting.SecondBit Then
                StrKeyValue(thisKeySetting.FirstIndex) = ToPaddedHex(hexToLong(StrKeyValue(thisKeySetting.FirstIndex)) Or CLng(2 ^ thisKeySetting.SecondBit))
            Else
                StrKeyValue(thisKeySetting.FirstIndex) = ToPaddedHex(hexToLong(StrKeyValue(thisKeySetting.FirstIndex)) And Not CLng(2 ^ thisKeySetting.SecondBit))
            End If
            If (hexToLong(StrKeyValue(thisKeySetting.SecondIndex)) And CLng(2 ^ thisKeySetting.FirstBit)) = 2 ^ thisKeySetting.FirstBit Then
                StrKeyValue(thisKeySetting.SecondIndex) = ToPaddedHex(hexToLong(StrKeyValue(thisKeySetting.SecondIndex)) Or CLng(2 ^ thisKeySetting.FirstBit))
            Else
                StrKeyValue(thisKeySetting.SecondIndex) = ToPaddedHex(hexToLong(StrKeyValue(thisKeySetting.SecondIndex)) And Not CLng(2 ^ thisKeySetting.FirstBit))
            End If
        End Sub

        ''' <summary>
        ''' Calculates a 16-bit CRC checksum using a simple XOR crc scan for a string
        ''' </summary>
        ''' <param name="strpassword">Pass the string entry to CRC check</param>
        ''' <param name="last_result">Pass an optional starting value for the checksum value</param>
        ''' <returns>Long The CRC XOR checksum value for the string</returns>
        ''' <remarks></remarks>
        Private Function getCRC32Checksum(ByVal strpassword As String, Optional ByVal last_result As Long = 0) As Long
            Dim z As Long
            Dim x As Integer
            Dim y As Integer
            Dim hex_pass(strpassword.Length * 2 - 1) As Byte
            Dim rt_byte() As Byte
            Dim Result As Long = 0

            Try
                y = 0
                rt_byte = System.Text.Encoding.Default.GetBytes(strpassword)
                For x = 0 To rt_byte.Length - 1
                    hex_pass(y) = rt_byte(x)
                    hex_pass(y + 1) = 0
                    y = y + 2
                Next
                Result = last_result
                For x = LBound(hex_pass) To UBound(hex_pass)
                    For y = 0 To 7
                        z = ((Result And &H8000) = &H8000) Xor ((hex_pass(x) And CLng(2 ^ y)) = 2 ^ y)
                        Result = (Result And &H7FFF) * 2
                        If z Then
                            Result = Result Xor &H1021
                        End If
                    Next
                Next
            Catch ex As Exception
            End Try
            getCRC32Checksum = Result
        End Function

        Friend Function ToPaddedHex(ByVal lngValue As Long, Optional ByVal strPrefix As String = "") As String
            Dim bytes(4) As Byte
            bytes = System.Text.Encoding.Default.GetBytes(lngValue.ToString())
            ToPaddedHex = strPrefix
            Dim n As Integer
            For n = 3 To bytes.Length Step -1
                If Len(Hex(bytes(n))) = 1 Then
                    ToPaddedHex = ToPaddedHex & EmbeddedStringTable.GetString(8962) & Hex(bytes(n)).ToLower(PrintHelpers.Culture)
                Else
                    ToPaddedHex &= Hex(bytes(n)).ToLower(PrintHelpers.Culture)
                End If
            Next
            ToPaddedHex = New String(System.Text.Encoding.Default.GetChars(bytes))
        End Function

        Friend Function IsExecutableTampered(ByVal strPath As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Two bit positions inside the key trunks that are adjusted when a key is read
        ''' </summary>
        Friend Structure BitAddress
            Friend FirstIndex As Byte
            Friend FirstBit As Byte
            Friend SecondIndex As Byte
            Friend SecondBit As Byte
        End Structure

        Friend Enum KeyPart As Integer
            Product = 0
            Days = 1
            Seats = 2
            Checksum = 3
            Signature = 4
        End Enum

        Friend Enum KeyField As Integer
            Name = 0
            Value = 1
            Flags = 2
            Extra = 3
            Tail = 4
        End Enum
    End Class

    Friend Class ProcedureInfo
        Friend Name As String
        Friend Kind As PrintHelpers.SectionKind
        Friend Key As String
        Friend Command As Long
        Friend LineCount As Long
        Friend StartLine As Long
        Friend EndLine As Long
        Friend BodyLine As Long
    End Class

End Namespace
