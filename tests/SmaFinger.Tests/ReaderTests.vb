Imports CYTEREN
Imports Xunit

''' <summary>
''' Runs SFReader against a device started as "SmaFingerReader" with a model, a finger on the
''' sensor, a password or bus XIDs; Say changes the finger while a test runs.
''' </summary>
Public Class ReaderTests
    ''' <summary>
    ''' AutoScan starts from Any for type and modal, fills both by reference and leaves the port
    ''' open on success, so the reader returned is ready for commands.
    ''' </summary>
    Private Shared Function Connect(ByVal oDevice As DeviceStandIn) As SFReader
        Dim oReader As New SFReader
        Dim iType = SFReader.MachineTypeConstants.Any
        Dim iModal = SFReader.ReaderModal.Any
        Assert.True(oReader.AutoScan(iType, iModal, oDevice.PortName, True))
        Return oReader
    End Function

    ''' <summary>
    ''' EnrollFinger fills in both a FID and the template; the callers only use the template.
    ''' </summary>
    Private Shared Function Enroll(ByVal oReader As SFReader) As Byte()
        Dim iFID As Integer
        Dim bTemplate() As Byte = Nothing
        Assert.True(oReader.EnrollFinger(iFID, bTemplate))
        Return bTemplate
    End Function

    <Fact>
    Public Sub AutoScan_FindsTheReaderOnItsTcpPortAndReadsItsInfo()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--model PGM-T0726P")
            Dim oReader As New SFReader
            Dim iType = SFReader.MachineTypeConstants.Any
            Dim iModal = SFReader.ReaderModal.Any
            ' "--model PGM-T0726P" comes back as type Programer and modal SF500, named "SF500P",
            ' with a BIO timeout of 6000 and templates up to 512 bytes.
            Assert.True(oReader.AutoScan(iType, iModal, oDevice.PortName, True))
            Assert.Equal(SFReader.MachineTypeConstants.Programer, iType)
            Assert.Equal(SFReader.ReaderModal.SF500, iModal)
            Assert.Equal("SF500P", oReader.MachineModalStr())
            Assert.Equal(6000, oReader.BIOTimeout)
            Assert.Equal(512, oReader.MaxTemplateSize)
            oReader.PortOpen = False
        End Using
        Dim oNone As New SFReader
        ' No reader answers on this TCP address, so AutoScan fails and the port is left closed.
        Assert.False(oNone.AutoScan(-1, -1, "TCP:127.0.0.1:1", True))
        Assert.False(oNone.PortOpen)
    End Sub

    <Fact>
    Public Sub EnrollVerifyIdentify_CompareTheFingerOnTheSensor()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--finger alice")
            Dim oReader = Connect(oDevice)
            Dim szMessages As New List(Of String)
            AddHandler oReader.OnMessage, Sub(iCode, szMessage) szMessages.Add(szMessage)
            ' Deleting 65535 clears the store, which the finger count of 1 asserted below relies
            ' on.
            oReader.Delete(65535)
            Dim bTemplate = Enroll(oReader)
            ' The template starts with a little-endian Int32 of 300, the length of the data after
            ' those four bytes: 4 + 300 = 304.
            Assert.Equal(304, bTemplate.Length)
            Assert.Equal(300, BitConverter.ToInt32(bTemplate, 0))
            ' Enrolment asks for the finger several times, and the third prompt arrives through
            ' OnMessage.
            Assert.Contains("Put finger 3rd time", szMessages)
            Assert.True(oReader.VerifyFinger(bTemplate))

            ' StoreFinger puts the template into the reader and returns its FID; Identify(False)
            ' with the same finger on the sensor then finds that FID.
            Dim iFID = oReader.StoreFinger(bTemplate)
            Assert.True(iFID > 0)
            Assert.Equal(iFID, oReader.Identify(False))
            Assert.True(oReader.VerifyFinger(iFID))
            Assert.Equal(1, oReader.GetFingerCount())

            ' With a different finger on the sensor, verification fails with -1053 and Identify
            ' returns -1.
            oDevice.Say("finger bob")
            Assert.False(oReader.VerifyFinger(bTemplate))
            Assert.Equal(-1053, oReader.GNetErrorCode())
            Assert.Equal(-1, oReader.Identify(False))
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub StoreWithUserData_ReadsBackUserDataAndTemplate_ThenDeletes()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--model PGM-T0726 --finger carol")
            Dim oReader = Connect(oDevice)
            oReader.Delete(65535)
            Dim bTemplate = Enroll(oReader)
            ' The user data is the four little-endian bytes of 10056932; FindFID looks a finger up
            ' by finger number and these bytes.
            Dim bUserData = BitConverter.GetBytes(10056932)
            Dim iFID = oReader.AppendFinger(bTemplate, 1, bUserData, "carol")
            Assert.True(iFID > 0)
            Dim bFingerNo As Byte
            Dim bRead() As Byte = Nothing
            ' GetUserData returns the stored user data and a finger number of 2 for the finger
            ' appended as 1.
            Assert.True(oReader.GetUserData(iFID, bFingerNo, bRead))
            Assert.Equal(bUserData, bRead)
            Assert.Equal(2, bFingerNo)
            Assert.Equal(iFID, oReader.FindFID(1, bUserData))
            ' A second store of the same finger and user replaces the first, user data and all.
            Assert.Equal(iFID, oReader.AppendFinger(bTemplate, 1, bUserData))
            Assert.Equal(iFID, oReader.FindFID(1, bUserData))

            Dim bTemplateBack() As Byte = Nothing
            Assert.True(oReader.GetFingerTmp(iFID, bTemplateBack))
            Assert.Equal(bTemplate, bTemplateBack)

            ' After the deletion, a second Delete and GetFingerTmp of the same FID both fail.
            Assert.True(oReader.Delete(iFID))
            Assert.Equal(0, oReader.GetFingerCount())
            Assert.False(oReader.Delete(iFID))
            Assert.False(oReader.GetFingerTmp(iFID, bTemplateBack))
            Assert.True(oReader.Buzzer(2, 3, 2700))
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub NewStorePath_LogsInAndChecksUserRecords()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--model PGM-T1133 --finger dave")
            Dim oReader = Connect(oDevice)
            ' With the PGM-T1133 model, NewStoreFingerFunc is on once AutoScan has logged in, and
            ' AppendFinger then keeps user records.
            Assert.True(oReader.NewStoreFingerFunc)
            oReader.Delete(65535)
            Dim bTemplate = Enroll(oReader)
            Dim bUserData = BitConverter.GetBytes(10056932)
            Dim iFID = oReader.AppendFinger(bTemplate, 1, bUserData, "dave")
            Dim iSecond = oReader.AppendFinger(bTemplate, 2, bUserData, "dave")
            ' Two fingers of one user get increasing FIDs; GetUserIndex gives user index 1 with a
            ' finger count of 2, and FindFIDEx finds each FID by its finger number.
            Assert.True(iFID > 0 AndAlso iSecond > iFID)
            Dim iCount As Integer
            Assert.Equal(1, oReader.GetUserIndex(bUserData, iCount))
            Assert.Equal(2, iCount)
            Assert.Equal(iFID, oReader.FindFIDEx(1, bUserData, True, True))
            Assert.Equal(iSecond, oReader.FindFIDEx(2, bUserData, True, True))
            Dim bRead() As Byte = Nothing
            Dim szName As String = Nothing
            ' GetUserDataEx by user index 1 returns the user data and a name that begins with the
            ' one stored.
            Assert.True(oReader.GetUserDataEx(bRead, szName, 1))
            Assert.Equal(bUserData, bRead)
            Assert.StartsWith("dave", szName)
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub Login_RefusedWhenTheOperatorGivesUp()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--model PGM-T1133 --password secret")
            ' The password prompt is answered with Cancel as soon as it opens.
            Dim oCloser As New Windows.Forms.Timer With {.Interval = 200}
            ' A Windows Forms timer ticks only while a message loop runs, here the one of the
            ' prompt opened during AutoScan; setting DialogResult on a form shown modally closes
            ' it.
            AddHandler oCloser.Tick, Sub()
                                         For Each oForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                             oForm.DialogResult = Windows.Forms.DialogResult.Cancel
                                         Next
                                     End Sub
            oCloser.Start()
            Dim oReader As New SFReader
            Assert.False(oReader.AutoScan(-1, -1, oDevice.PortName, True))
            oCloser.Stop()
            ' After the refused login, NewStoreFingerFunc stays off.
            Assert.False(oReader.NewStoreFingerFunc)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_StopsAnEnrollWaitingForAFinger()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--finger none")
            Dim oReader = Connect(oDevice)
            ' The cancel is sent from inside the message raised while the reader waits for a
            ' finger, so EnrollFinger ends with IDS_GNET_ERR_USERCANCEL.
            AddHandler oReader.OnMessage, Sub(iCode, szMessage)
                                              If szMessage = "No finger detected" Then oReader.SF500Cancel()
                                          End Sub
            Dim iFID As Integer
            Dim bTemplate() As Byte = Nothing
            Assert.False(oReader.EnrollFinger(iFID, bTemplate))
            Assert.Equal(CYTEREN.NCF.GNetPlusProtocol.GNetErrorConstants.IDS_GNET_ERR_USERCANCEL, CType(oReader.GNetErrorCode(), CYTEREN.NCF.GNetPlusProtocol.GNetErrorConstants))
            ' The reader takes commands again once its answer to the cancel is in.
            Threading.Thread.Sleep(300)
            Windows.Forms.Application.DoEvents()
            Assert.NotEqual(-1S, oReader.Polling())
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub Bus_ReadersGetAddressesByXidAndAnswerPolls()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--xids 3,4 --finger erin")
            Dim oReader As New SFReader
            oReader.PortName = oDevice.PortName
            oReader.PortOpen = True
            ' SetSlaveAddr gives bus address 1 to XID 3 and address 2 to XID 4; no reader has XID
            ' 9, so that call fails.
            Assert.True(oReader.SetSlaveAddr(1, New Byte() {0, 0, 0, 3}))
            Assert.True(oReader.SetSlaveAddr(2, New Byte() {0, 0, 0, 4}))
            Assert.False(oReader.SetSlaveAddr(3, New Byte() {0, 0, 0, 9}))
            ' Touching the reader with XID 4, now address 2, gives it one buffered entry.
            oDevice.Say("touch 4 erin")

            Dim oReply As New SFReader.PollingReply
            oReader.ActiveAddress = 0
            ' ActiveAddress 0 polls every reader; after the wait and DoEvents both replies are in,
            ' and byte 2 of each is its buffer count: 0 for address 1, 1 for address 2.
            Assert.True(oReader.Polling(oReply, 0))
            Threading.Thread.Sleep(200)
            Windows.Forms.Application.DoEvents()
            Assert.Equal(2, oReader.GetReplyValuesCount())
            Dim bData() As Byte = Nothing
            Dim oCounts As New Dictionary(Of Integer, Integer)
            For i = 0 To 1
                Assert.True(oReader.GetReplyValues(i, bData))
                oCounts(oReader.GetReplyAddress(i)) = bData(2)
            Next
            Assert.Equal(0, oCounts(1))
            Assert.Equal(1, oCounts(2))

            ' Reading from address 2 returns its one buffered entry, starting &HFF, &HFF; a second
            ' read finds nothing.
            oReader.ActiveAddress = 2
            Assert.True(oReader.GetBufferData(bData))
            Assert.Equal(New Byte() {&HFF, &HFF}, bData.Take(2).ToArray())
            Assert.False(oReader.GetBufferData(bData))
            oReader.PortOpen = False
        End Using
    End Sub

    <Fact>
    Public Sub OlderReaderClass_EnrollsStoresIdentifiesAndDeletes()
        Using oDevice As New DeviceStandIn("SmaFingerReader", "--model PGM-T0726 --finger frank")
            ' The NCF SFReader goes through the same steps with its own AutoScan, which takes no
            ' fourth argument, and closes through CommPort.
            Dim oReader As New CYTEREN.NCF.SFReader
            Assert.True(oReader.AutoScan(-1, -1, oDevice.PortName))
            Dim iFID As Integer
            Dim bTemplate() As Byte = Nothing
            Assert.True(oReader.EnrollFinger(iFID, bTemplate))
            iFID = oReader.StoreFinger(bTemplate)
            Assert.True(iFID > 0)
            Assert.Equal(iFID, oReader.Identify(False))
            Assert.True(oReader.Delete(iFID))
            Assert.Equal(-1, oReader.Identify(False))

            Dim bUserData = BitConverter.GetBytes(10056932)
            iFID = oReader.AppendFinger(bTemplate, 1, bUserData)
            ' Appending the same finger with the same user data again returns the existing FID.
            Assert.Equal(iFID, oReader.AppendFinger(bTemplate, 1, bUserData))
            Assert.Equal(iFID, oReader.FindFID(1, bUserData))
            oReader.CommPort.PortOpen = False
        End Using
    End Sub
End Class
