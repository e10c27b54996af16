Imports CYTEREN.NCF
Imports Xunit

''' <summary>
''' What a library caller uses beyond the program.
''' </summary>
Public Class LibraryTests
    ''' <summary>
    ''' Turns the protocol's integer error code into the named GNetErrorConstants value, so each
    ''' assertion below compares the last failure of oReader with a named code, not a bare number.
    ''' </summary>
    Private Shared Function ErrorOf(ByVal oProtocol As GNetPlusProtocol) As GNetPlusProtocol.GNetErrorConstants
        Return CType(oProtocol.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants)
    End Function

    <Fact>
    Public Sub GenericCalls_UseTheDevicesClockRecordsAndSensors()
        ' The device is started with "--xids 7", which is why GetXIDNo further down returns the
        ' four bytes 0, 0, 0, 7, most significant byte first.
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--xids 7")
            Dim oReader As New CYTEREN.SFReader
            oReader.PortName = oDevice.PortName
            oReader.PortOpen = True
            oReader.GNetTimeout = 300

            Dim dtSet As New DateTime(2031, 5, 6, 7, 8, 9)
            Assert.True(oReader.SetDateTime(dtSet))
            Dim dtRead As DateTime
            Assert.True(oReader.GetDateTime(dtRead))
            ' The device clock keeps running after SetDateTime, so the read-back only has to fall
            ' within five seconds after the value set, not equal it.
            Assert.InRange((dtRead - dtSet).TotalSeconds, 0, 5)
            ' A refused date makes SetDateTime return False and leaves the reason in the error
            ' code, which is read straight after the failing call.
            Assert.False(oReader.SetDateTime(New DateTime(1999, 12, 31)))
            Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, ErrorOf(oReader))

            ' Records may be added as text or as bytes; an empty byte array is refused with
            ' IDS_GNET_ERR_OUTOFSIZE and is not stored, so the count stays at two.
            Assert.True(oReader.AddRecord("first"))
            Assert.True(oReader.AddRecord(New Byte() {1, 2, 3}))
            Assert.False(oReader.AddRecord(New Byte() {}))
            Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, ErrorOf(oReader))
            Assert.Equal(2, oReader.GetRecordCount())
            Dim szRecord As String = Nothing
            ' GetFirstRecord starts the walk and each GetNextRecord moves one record on; asking
            ' past the second record fails with IDS_MF_ERR_03, which here marks the end of the
            ' records.
            Assert.True(oReader.GetFirstRecord(szRecord))
            Assert.Equal("first", szRecord)
            Dim bRecord() As Byte = Nothing
            Assert.True(oReader.GetNextRecord(bRecord))
            Assert.Equal(New Byte() {1, 2, 3}, bRecord)
            Assert.False(oReader.GetNextRecord())
            Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_MF_ERR_03, ErrorOf(oReader))
            ' EraseRecords brings the count to zero but the records can still be brought back:
            ' RecoverRecords returns the count to the same two.
            Assert.True(oReader.EraseRecords())
            Assert.Equal(0, oReader.GetRecordCount())
            Assert.True(oReader.RecoverRecords())
            Assert.Equal(2, oReader.GetRecordCount())

            Dim bXID() As Byte = Nothing
            Assert.True(oReader.GetXIDNo(bXID))
            Assert.Equal(New Byte() {0, 0, 0, 7}, bXID)
            ' Without the flag Thermometer gives 51 for this device and with it 26, so the flag
            ' changes which reading comes back.
            Assert.Equal(51S, oReader.Thermometer())
            Assert.Equal(26S, oReader.Thermometer(True))
            ' While the devices are set silent Polling returns -1; once silence is lifted it
            ' returns 0 again.
            Assert.True(oReader.SetDevicesSlient(True))
            Assert.Equal(-1S, oReader.Polling())
            Assert.True(oReader.SetDevicesSlient(False))
            Assert.Equal(0S, oReader.Polling())
            Assert.True(oReader.Reset())

            ' The last reply read as each type.
            Assert.StartsWith("PGM-T0695", oReader.GetVersion())
            ' Each GetReplyValue overload reads the start of the same stored reply: from
            ' "PGM-T0695" the Byte is "P" (&H50), the Short takes "P","G" as &H5047 and the
            ' Integer takes "PGM-" as &H50474D2D, so multi-byte values are read most significant
            ' byte first.
            Dim bValue As Byte, sValue As Short, iValue As Integer, szValue As String = Nothing
            Assert.True(oReader.GetReplyValue(bValue) AndAlso oReader.GetReplyValue(sValue) AndAlso oReader.GetReplyValue(iValue) AndAlso oReader.GetReplyValue(szValue))
            Assert.Equal(AscW("P"), CInt(bValue))
            Assert.Equal(&H5047S, sValue)
            Assert.Equal(&H50474D2D, iValue)
            Assert.StartsWith("PGM-T0695", szValue)
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub AsciiData_IsKeptUnderItsApplicationsKeyAndTheAIDRemovable()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "")
            ' MifareTests.Open only opens the port, so the card is selected before madFormat can
            ' reach it.
            Dim oMAD = MifareTests.Open(oDevice)
            oMAD.MFReader.mfSelectCardEx()
            Assert.True(oMAD.madFormat())
            ' Application "1000" is created under the key A1A2A3A4A5A6, the key a second reader
            ' later needs to read its data.
            Assert.True(oMAD.AssignAID(SFMAD.AssignCode.CT_AID, "1000", "A1A2A3A4A5A6", 1))
            Dim szFields() As String = {"Doe", "John", "M", "42"}
            Dim iTypes() As MAD.ASCII_DATA_TYPE = {MAD.ASCII_DATA_TYPE.SURNAME, MAD.ASCII_DATA_TYPE.GIVEN_NAME, MAD.ASCII_DATA_TYPE.SEX, MAD.ASCII_DATA_TYPE.USER_DATA}
            ' madSetACSIIData takes the values and their types as parallel arrays, matched element
            ' by element.
            Assert.True(oMAD.madSetACSIIData("1000", szFields, iTypes))

            ' A second SFMAD on the same device starts with no keys: madInitial(True) loads the
            ' directory, but the data of "1000" stays unreadable until the application's key is
            ' added as a try key.
            Dim oOther = MifareTests.Open(oDevice)
            oOther.madInitial(True)
            Dim szRead() As String = Nothing
            Assert.False(oOther.madGetACSIIData("1000", szRead))
            oOther.MFReader.mfAddTryKey("A1A2A3A4A5A6")
            Assert.True(oOther.madGetACSIIData("1000", szRead))
            Assert.Equal(szFields, szRead)
            ' Naming a type returns only the matching field, as a one-element array.
            Assert.True(oOther.madGetACSIIData("1000", szRead, MAD.ASCII_DATA_TYPE.GIVEN_NAME))
            Assert.Equal({"John"}, szRead)
            ' A record limit writes that many records.
            Assert.True(oMAD.madSetACSIIData("1000", szFields, iTypes, 2))
            ' Only the first two values come back, so the rewrite with a limit of 2 replaced the
            ' four written before rather than adding to them.
            Assert.True(oMAD.madGetACSIIData("1000", szRead))
            Assert.Equal({"Doe", "John"}, szRead)

            Dim iFree As Integer
            ' madEnumAID reports the free count through its ByRef argument; removing "1000" with
            ' its key empties the list and raises that count by one, the space the application
            ' held.
            oMAD.madEnumAID(iFree)
            Assert.True(oMAD.madRemoveAID("1000", "A1A2A3A4A5A6"))
            Assert.Empty(oMAD.madEnumAID(0))
            Dim iFreeAfter As Integer
            oMAD.madEnumAID(iFreeAfter)
            Assert.Equal(iFree + 1, iFreeAfter)
            ' Each SFMAD holds its own port, so both are closed before the device is disposed.
            oOther.MFReader.CommPort.PortOpen = False
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub FormatTry_AsksForKeysUntilTheCardsAdminKeyIsKnown()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "")
            Dim oOwner = MifareTests.Open(oDevice)
            ' The first owner formats the fresh card with this MAD admin key and an empty key
            ' list, so a later format only succeeds for an object that knows FFFFFFFFFFF0.
            oOwner.MadAdminKey = "FFFFFFFFFFF0"
            Assert.True(oOwner.madFormatTry(New String() {}))
            oOwner.MFReader.CommPort.PortOpen = False

            Dim oMAD = MifareTests.Open(oDevice)
            Dim szAsked() As String = Nothing
            ' OnTryKey hands over the keys being tried, by reference; recording them shows that
            ' the list given to madFormatTry is what gets offered.
            AddHandler oMAD.OnTryKey, Sub(ByRef szKeys() As String) szAsked = szKeys
            Assert.False(oMAD.madFormatTry({"000000000000"}))
            Assert.Equal({"000000000000"}, szAsked)
            oMAD.MadAdminKey = "FFFFFFFFFFF0"
            ' Once MadAdminKey matches the key the card was formatted with, the same call succeeds
            ' and the new directory holds only "4839".
            Assert.True(oMAD.madFormatTry({"000000000000"}))
            Assert.Equal({"4839"}, oMAD.madEnumAID(0))
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub Buffers_EncodeAndDecodeWhatTheyHold()
        Dim oApp As New ApplicationData
        oApp.Surname = "Doe"
        oApp.GivenName = "John"
        oApp.Sex = ApplicationData.SEX_ENUM.Male
        ' The converter is changed and then assigned back to UserDataEx so that the buffer carries
        ' the Wiegand values.
        Dim oConvert = oApp.UserDataEx
        oConvert.setWGSetting(16, 8, 0)
        oConvert.setWiegandValue(12345, 100, 0)
        oApp.UserDataEx = oConvert
        Dim oBack As New ApplicationData
        ' Assigning Buffer decodes every field, so oBack is built only from the bytes oApp
        ' produced.
        oBack.Buffer = oApp.Buffer
        Assert.Equal("Doe", oBack.Surname)
        Assert.Equal("John", oBack.GivenName)
        Assert.Equal(ApplicationData.SEX_ENUM.Male, oBack.Sex)
        Dim oWiegand = oBack.UserDataEx
        ' The decoded converter gets the same Wiegand setting as the one written, and under it
        ' 12345 and 100 come back from their fields.
        oWiegand.setWGSetting(16, 8, 0)
        Dim dUser, dSite As Decimal
        oWiegand.getWiegandValue(dUser, dSite)
        Assert.Equal(12345D, dUser)
        Assert.Equal(100D, dSite)

        ' A template of more than 255 bytes keeps its size through the buffer.
        Dim oFP As New FingerprintData
        oFP.Type = FingerprintData.FPType.FP_TYPE_SF600
        oFP.Action = FingerprintData.FPAction.FPAct_ADD_FINGER
        oFP.FingerNO = FingerprintData.FPNoNum.RIGHT_INDEXFINGER
        oFP.FingerSize = 300
        oFP.FingerDatas = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim oFPBack As New FingerprintData
        ' fillBuffer reports success, and re-encoding the decoded object gives back exactly the
        ' bytes it was filled from.
        Assert.True(oFPBack.fillBuffer(oFP.FPBuffer))
        Assert.Equal(300, oFPBack.FingerSize)
        Assert.Equal(oFP.FPBuffer, oFPBack.FPBuffer)
        ' A five-byte buffer beginning with 9 is refused by fillBuffer.
        Assert.False(New FingerprintData().fillBuffer(New Byte() {9, 0, 0, 0, 0}))
    End Sub

    <Fact>
    Public Sub InterfaceConverter_GivesBackTheWiegandAndTrack2ValuesItWasSet()
        ' A new converter sizes track 2 by itself; odd hex digit counts and the stored byte order
        ' read back the same through getTk2Value and getString.
        Dim oConvert As New InterfaceConverter(New Byte() {})
        Dim dTK2 As Decimal
        ' 300 has three digits and 1234567890123 has thirteen; both come back unchanged from
        ' getTk2Value and as their plain decimal text from getString.
        For Each dValue In {300D, 1234567890123D}
            oConvert.setTk2Value(dValue)
            oConvert.getTk2Value(dTK2)
            Assert.Equal(dValue, dTK2)
            Assert.Equal(CStr(dValue), oConvert.getString())
        Next
        ' After the Wiegand setting and values are set, getString on the same converter gives the
        ' Wiegand fields joined by "-" instead of the track 2 value.
        oConvert.setWGSetting(16, 8, 0)
        oConvert.setWiegandValue(12345, 100, 0)
        ' The system field has no bits, and none are left for it, so it is not shown.
        Assert.Equal("12345-100", oConvert.getString())
        ' Application data without user data gives an empty text.
        Assert.Equal("", New ApplicationData().UserDataEx.getString())
    End Sub
End Class
