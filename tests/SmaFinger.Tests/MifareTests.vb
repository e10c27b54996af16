Imports CYTEREN.NCF
Imports Xunit

''' <summary>
''' Drives SFMAD against the device started as "MifareReaderStandIn": format, directory layout,
''' block access by key, card events and a card file kept between runs. Each test opens its own
''' SFMAD objects and closes their ports before the device is disposed.
''' </summary>
Public Class MifareTests
    ''' <summary>
    ''' Fixed port for the AutoScan test, whose scan from an empty start has to find the device
    ''' here.
    ''' </summary>
    Private Const MIFARE_PORT As Integer = 47012
    ''' <summary>
    ''' MAD admin key for the directory; the application sector is written with key B set to
    ''' APP_ADMIN_KEY and read with key A set to APP_USER_KEY, as
    ''' Blocks_AreGuardedByKeysAndAccessBits checks.
    ''' </summary>
    Private Const MAD_ADMIN_KEY As String = "FFFFFFFFFFF0"
    Private Const APP_ADMIN_KEY As String = "FFFFFFFFFFF1"
    Private Const APP_USER_KEY As String = "FFFFFFFFFFF2"

    ''' <summary>
    ''' Shared with LibraryTests: opens a port on the device's name and returns the SFMAD without
    ''' selecting a card, so callers select one or call madInitial themselves.
    ''' </summary>
    Friend Shared Function Open(ByVal oDevice As DeviceStandIn) As SFMAD
        Dim oMAD As New SFMAD
        oMAD.MFReader.CommPort.PortName = oDevice.PortName
        oMAD.MFReader.CommPort.PortOpen = True
        Return oMAD
    End Function

    ''' <summary>
    ''' Formats the card and assigns the AIDs as the program's Format button does.
    ''' </summary>
    Private Shared Function Format(ByVal oMAD As SFMAD) As List(Of Integer)
        Dim oProgress As New List(Of Integer)
        ' Only "Format" messages are kept; their third argument is the progress value, which the
        ' format test needs to end at 100 after more than ten steps.
        AddHandler oMAD.OnMessages, Sub(t, szMessage, i) If szMessage = "Format" Then oProgress.Add(i)
        oMAD.MadAdminKey = MAD_ADMIN_KEY
        oMAD.AppAdminKey = APP_ADMIN_KEY
        oMAD.AppUserKey = APP_USER_KEY
        ' &H126F is 4719, so the application AID string is "4719"; the directory later holds it as
        ' the bytes &H19, &H47, the digits taken as hex, low byte first.
        oMAD.AppAID = CStr(&H126F)
        ' The card has to select as a 1K card; the sector numbers and sizes asserted in these
        ' tests follow that layout.
        Assert.Equal(MifareCard.CardTypeConstants.MIFARE_1K, CType(oMAD.MFReader.mfSelectCardEx(), MifareCard.CardTypeConstants))
        oMAD.MFReader.mfAddTryKey("FFFFFFFFFFF2")
        Assert.True(oMAD.madFormat(0, True, -1, "0001"))
        ' The three assignments give, in this order, the AIDs "4719", "1000" and "4839", the order
        ' madEnumAID lists them in.
        Assert.True(oMAD.AssignAID(SFMAD.AssignCode.APP_AID, "", "FFFFFFFFFFFF", 1))
        Assert.True(oMAD.AssignAID(SFMAD.AssignCode.CT_AID, "1000", "FFFFFFFFFFF2", 1))
        Assert.True(oMAD.AssignAID(SFMAD.AssignCode.FP_AID, "", "FFFFFFFFFFFF", 1))
        Return oProgress
    End Function

    <Fact>
    Public Sub AutoScan_FindsTheReaderAndReportsTheCardComingAndGoing()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "", MIFARE_PORT)
            Dim oMAD As New SFMAD
            Dim szPort As String = ""
            Assert.True(oMAD.AutoScan("", szPort))
            Assert.Equal(oDevice.PortName, szPort)
            ' &H400 comes back while the card is on the reader and 0 once it is removed.
            Assert.Equal(&H400, oMAD.MFReader.mfRequestEx(0))
            Dim oEvents As New List(Of MifareReader.iCARD_EVENTS)
            AddHandler oMAD.OnCardEvent, Sub(e) oEvents.Add(e)
            ' With auto mode on, card events arrive through the message loop, so DoEvents is
            ' pumped after each change before the events are checked.
            Assert.True(oMAD.MFReader.mfAutoMode(True))
            oDevice.Say("remove")
            Windows.Forms.Application.DoEvents()
            Assert.Equal(0, oMAD.MFReader.mfRequestEx(0))
            oDevice.Say("put")
            Windows.Forms.Application.DoEvents()
            ' The events have to come in the order of the changes: the removal first, then the
            ' card coming back.
            Assert.Equal("iCardRemove,iCardPresent", String.Join(",", oEvents))
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub Format_WritesTheDirectoryWithItsCrcAndAssignsTheAIDs()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "")
            Dim oMAD = Open(oDevice)
            Dim oProgress = Format(oMAD)
            Assert.Equal(100, oProgress.Last())
            Assert.True(oProgress.Count > 10)
            Dim iFree As Integer
            Assert.Equal({"4719", "1000", "4839"}, oMAD.madEnumAID(iFree))
            ' Sectors 1 and 2 hold "4719" and "1000", and sectors 3 to 15 go to "4839": 13 sectors
            ' of three 16-byte data blocks give 13 * 48 bytes, and no sector is left free.
            Assert.Equal(0, iFree)
            Assert.Equal(13 * 48, oMAD.madGetAIDSize("4839"))

            ' The directory in sector 0, blocks 1 and 2: a CRC8, the info byte, then two bytes per
            ' sector, low byte first.
            Dim bDirectory() As Byte = Nothing
            ' The last argument is the offset in the array, so block 1 lands at 0 and block 2 at
            ' 16, giving the 32 directory bytes.
            Assert.True(oMAD.MFReader.mfReadEx(0, 1, bDirectory, -1, 0))
            Assert.True(oMAD.MFReader.mfReadEx(0, 2, bDirectory, -1, 16))
            ' The CRC8 covers the 31 bytes from offset 1 and is checked against byte 0.
            Assert.Equal(MAD.madCRC8(bDirectory, 31, 1), CInt(bDirectory(0)))
            ' Bytes 2 to 5 are sector 1's entry &H4719 and sector 2's entry &H1000; bytes 30 and
            ' 31 are sector 15's entry &H4839.
            Assert.Equal({&H19, &H47, &H0, &H10}, bDirectory.Skip(2).Take(4).Select(Function(b) CInt(b)).ToArray())
            Assert.Equal({&H39, &H48}, bDirectory.Skip(30).Take(2).Select(Function(b) CInt(b)).ToArray())
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub CardIssue_WritesFingerprintAndApplicationBlocksThatReadBack()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "")
            Dim oMAD = Open(oDevice)
            Format(oMAD)
            ' 404 bytes are more than one 48-byte sector holds, so the template has to be spread
            ' over several sectors.
            Dim bTemplate = Enumerable.Range(0, 404).Select(Function(i) CByte(i And &HFF)).ToArray()
            Dim oFPData As New FingerprintData
            oFPData.Type = FingerprintData.FPType.FP_TYPE_SF600
            oFPData.Action = FingerprintData.FPAction.FPAct_ADD_FINGER
            oFPData.FingerNO = FingerprintData.FPNoNum.LEFT_THUMBER
            oFPData.FingerSize = bTemplate.Length
            oFPData.FingerDatas = bTemplate
            Assert.True(oMAD.writeFPBlock(oFPData))

            Dim oApp As New ApplicationData
            Dim oConvert As InterfaceConverter = oApp.UserDataEx
            oConvert.setWGSetting(16, 8, 0)
            oConvert.setWiegandValue(12345, 100, 0)
            oApp.UserDataEx = oConvert
            Assert.True(oMAD.writeAPPBlock(oApp))

            ' A separate SFMAD reads back with only the application admin key set, after selecting
            ' the card and loading the directory.
            Dim oRead = Open(oDevice)
            oRead.AppAdminKey = APP_ADMIN_KEY
            oRead.MFReader.mfSelectCardEx()
            oRead.madInitial(True)
            Dim bFP = oRead.readFPBlock()
            ' The blocks read may run past the written data, so only as many leading bytes as were
            ' written are compared.
            Assert.Equal(oFPData.FPBuffer, bFP.Take(oFPData.FPBuffer.Length).ToArray())
            Dim bApp = oRead.readAPPBlock("4719")
            Assert.Equal(oApp.Buffer, bApp.Take(oApp.Buffer.Length).ToArray())
            oRead.MFReader.CommPort.PortOpen = False
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub Blocks_AreGuardedByKeysAndAccessBits()
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "")
            Dim oMAD = Open(oDevice)
            Format(oMAD)
            Dim oReader = oMAD.MFReader
            Dim bData() As Byte = {18, 52, 86, 120, 144}
            Dim bRead() As Byte = Nothing
            ' Sector 1 holds the application: key A reads, only key B writes.
            Assert.True(oReader.mfWriteEx(1, MifareCard.KeyTypeConstants.KEY_B, APP_ADMIN_KEY, 0, bData, -1, 0))
            Assert.True(oReader.mfReadEx(1, MifareCard.KeyTypeConstants.KEY_A, APP_USER_KEY, 0, bRead, -1, 0))
            Assert.Equal(bData, bRead.Take(5).ToArray())
            Assert.False(oReader.mfWriteEx(1, MifareCard.KeyTypeConstants.KEY_A, APP_USER_KEY, 0, bData, -1, 0))
            Assert.False(oReader.mfReadEx(1, MifareCard.KeyTypeConstants.KEY_A, "000000000000", 0, bRead, -1, 0))
            Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_MF_ERR_04, CType(oReader.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))

            ' With no key named, the try keys find the one that may write.
            Dim oFresh = Open(oDevice)
            oFresh.MFReader.mfSelectCardEx()
            ' With no key named, the write fails while there are no try keys and succeeds once
            ' APP_ADMIN_KEY is among them.
            Assert.False(oFresh.MFReader.mfWriteEx(1, 1, bData, -1, 0))
            oFresh.MFReader.mfAddTryKey("000000000000")
            oFresh.MFReader.mfAddTryKey(APP_ADMIN_KEY)
            Assert.True(oFresh.MFReader.mfWriteEx(1, 1, bData, -1, 0))

            ' After the card is removed, the write fails with IDS_MF_ERR_31.
            oDevice.Say("remove")
            Assert.False(oFresh.MFReader.mfWriteEx(1, 2, bData, -1, 0))
            Assert.Equal(GNetPlusProtocol.GNetErrorConstants.IDS_MF_ERR_31, CType(oFresh.MFReader.GNetErrorCode(), GNetPlusProtocol.GNetErrorConstants))
            oFresh.MFReader.CommPort.PortOpen = False
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub IsFormatted_ReadsTheDirectoryOfACardKeptBetweenRuns()
        ' GetTempFileName creates the file; deleting it leaves a path with no file behind it, so
        ' the first device run starts from a card that has no directory.
        Dim szCard = IO.Path.GetTempFileName()
        IO.File.Delete(szCard)
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "--card " & szCard)
            Dim oMAD = Open(oDevice)
            Assert.True(oMAD.MFReader.mfRequestEx(0) <> 0)
            oMAD.madInitial(False)
            Assert.False(oMAD.madIsMAD)
            ' The card is formatted in the first run, and the second run opens the same card file.
            Format(oMAD)
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
        Using oDevice As New DeviceStandIn("MifareReaderStandIn", "--card " & szCard)
            ' Without the MAD admin key the directory is read all the same.
            Dim oReadOnly = Open(oDevice)
            Assert.True(oReadOnly.madInitial(False))
            Assert.Equal({"4719", "1000", "4839"}, oReadOnly.madEnumAID(0))
            oReadOnly.MFReader.CommPort.PortOpen = False
            Dim oMAD = Open(oDevice)
            oMAD.MadAdminKey = MAD_ADMIN_KEY
            Assert.True(oMAD.MFReader.mfRequestEx(0) <> 0)
            oMAD.madInitial(False)
            ' Only this object has the MAD admin key, and madIsMAD is True for it; the sector
            ' layout has also survived, as the same 13 * 48 size shows.
            Assert.True(oMAD.madIsMAD)
            Assert.Equal({"4719", "1000", "4839"}, oMAD.madEnumAID(0))
            Assert.Equal(13 * 48, oMAD.madGetAIDSize("4839"))
            oMAD.MFReader.CommPort.PortOpen = False
        End Using
        IO.File.Delete(szCard)
        ' A MAD over a closed port finds no card and throws nothing.
        Assert.False(New SFMAD().madIsMAD)
    End Sub
End Class
