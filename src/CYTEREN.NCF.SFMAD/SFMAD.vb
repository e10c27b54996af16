' Drives a Mifare card reader on top of MAD: AutoScan finds the serial port of a supported reader,
' and the read, write, assign and format methods then act on the card's application and
' fingerprint directory entries. Each card operation registers the keys it needs with the reader's
' try-key list, calls the MAD base routine, and then clears that whole list, so keys never carry
' over between calls. The application AID, sector count and keys set through the properties are
' shared by writeAPPBlock, AssignAID and the format methods and should be set before calling them.
' Progress and key failures are reported through OnMessage and OnTryKey.
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Public Class SFMAD
    Inherits MAD
    ' Class Mifare Application Directory For Standard Converge

#Region "安全存取控制設定"
    Public Property AppSectorCount() As Integer
        Get
            Return iAppSector
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative counts are ignored and the previous value stays.
            If value > 0 Then
                iAppSector = value
            End If
        End Set
    End Property

    Public WriteOnly Property AppUserKey() As String

        Set(ByVal value As String)
            ' Accepts exactly 12 hexadecimal characters, the six bytes of a Mifare key; anything
            ' else, including Nothing, leaves the stored key unchanged.
            If Len(value) = 12 AndAlso IsNumeric("&H" & value) Then
                szAppUserKey = value
            End If
        End Set
    End Property

    Public WriteOnly Property AppAdminKey() As String
        Set(ByVal value As String)
            If Len(value) = 12 AndAlso IsNumeric("&H" & value) Then
                szAppAdminKey = value
            End If
        End Set
    End Property

    'Default CT Mad Admin Key
    Public WriteOnly Property MadAdminKey() As String
        Set(ByVal value As String)
            If Len(value) = 12 AndAlso IsNumeric("&H" & value) Then
                szMadAdminKey = value
                ' Besides keeping the key for the format methods, this passes it to madSetAdminKey
                ' with an empty second argument.
                madSetAdminKey(value, "")
            End If
        End Set
    End Property
#End Region

    Public Property AppAID() As String
        Get
            Return szAppAID
        End Get
        Set(ByVal value As String)
            ' Any length other than 4, Nothing included, is ignored.
            If Len(value) = 4 Then
                szAppAID = value
            End If
        End Set
    End Property

    Public ReadOnly Property MFReader() As MifareReader
        Get
            Return m_oReader
        End Get
    End Property

    Public Function AutoScan(Optional ByVal szFilter As String = "", Optional ByRef szCommport As String = "") As Boolean
        Dim iBaud As Integer
        Dim iBauds() As Integer
        Dim bMatch As Boolean, bFound As Boolean
        Dim bResult As Boolean = False
        bFound = False
        Dim iCnt As Integer
        Dim szClass As String
        Dim szFilters() As String
        Dim oSkipList As New List(Of String)
        Dim szPort As String
        Dim oPortList As New List(Of String)

        iBauds = New Integer() {19200}
        ' The appended comma leaves an empty last filter that matches every port, so ports skipped
        ' by earlier filters are still tried last. Example: "+cUSB" tries ports of class USB
        ' first, then all remaining ports.
        szFilters = (szFilter & ",").Split(","c)
        szPort = ""
        With m_oReader.CommPort
            For iCnt = 0 To .NumOfPorts() - 1
                szPort = .EnumCommPort(iCnt)
                If szPort <> "" Then
                    ' Entries are kept as "port,class" and split again on each filter pass.
                    oPortList.Add(szPort & "," & .CommPortClass(szPort))
                End If
            Next

            For iCnt = 0 To szFilters.Length - 1
                For Each szPort In oPortList
                    szClass = szPort.Split(","c)(1)
                    szPort = szPort.Split(","c)(0)
                    If szFilters(iCnt) = "" Then
                        bMatch = True
                    Else
                        ' Filter syntax: a leading "!" negates and any other first character keeps
                        ' the match; a second character "c" compares the port class and "p"
                        ' compares the port with "COM" plus the rest, so "!p3" rejects COM3.
                        Select Case szFilters(iCnt).Substring(1, 1)
                            Case "c"
                                bMatch = (szClass = szFilters(iCnt).Substring(2))
                            Case "p"
                                bMatch = (szPort = "COM" & szFilters(iCnt).Substring(2))
                        End Select
                        If szFilters(iCnt).Substring(0, 1) = "!" Then
                            bMatch = Not bMatch
                        End If
                    End If

                    If bMatch Then
                        ' Only 19200 baud is listed, so each matching port is checked once.
                        For iBaud = LBound(iBauds) To UBound(iBauds)
                            .Settings = CStr(iBauds(iBaud))
                            RaiseEvent OnMessage(0, "Search...Check " & szPort & " by " & CStr(iBauds(iBaud)))
                            If checkPort(szPort) Then
                                bFound = True
                                Exit For
                            End If
                        Next
                    Else
                        ' Rejected ports are the only ones the next filter pass looks at.
                        oSkipList.Add(szPort & "," & szClass)
                    End If

                    If bFound Then
                        Exit For
                    End If
                Next

                If bFound Then
                    ' szPort was reduced to the bare port name above, and checkPort leaves this
                    ' port open.
                    szCommport = szPort
                    bResult = True
                    Exit For
                End If

                oPortList = oSkipList
                oSkipList = New List(Of String)
            Next
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Opens szPort and keeps it open only when a card poll does not return -1 and the version
    ''' string contains one of the two firmware tags; m_szModel is set in that case, otherwise the
    ''' port is closed again.
    ''' </summary>
    Private Function checkPort(ByVal szPort As String) As Boolean
        Dim bResult As Boolean = False
        Dim szVersion As String

        With m_oReader.CommPort
            .PortName = szPort
            .PortOpen = True
            If .PortOpen Then
                If m_oReader.Polling(0) <> -1 Then
                    szVersion = m_oReader.GetVersion()
                    Select Case True
                        Case InStr(szVersion, "PGM0487") > 0, InStr(szVersion, "PGM-T0487") > 0
                            m_szModel = "PCR310/PRW106"
                            bResult = True
                    End Select
                End If
            End If

            If Not bResult Then
                .PortOpen = False
            End If
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Uses only the fixed fingerprint admin key, whatever the properties hold; oData starts as
    ''' Nothing and is returned as madGetDATA leaves it.
    ''' </summary>
    Public Overloads Function readFPBlock() As Byte()
        Dim oData() As Byte = Nothing

        m_oReader.mfAddTryKey(DEFAULT_SFP_ADMIN_KEY)
        madGetDATA(DEFAULT_SFP_AID, oData, 0, 0)
        m_oReader.mfRemoveAllTryKey()
        Return oData
    End Function

    ''' <summary>
    ''' The parameter hides the szAppAID field, so without an argument this reads DEFAULT_CT_MAD_AID
    ''' rather than AppAID, while writeAPPBlock always uses the AppAID field.
    ''' </summary>
    Public Overloads Function readAPPBlock(Optional ByVal szAppAID As String = DEFAULT_CT_MAD_AID) As Byte()
        Dim oData() As Byte = Nothing
        m_oReader.mfAddTryKey(szAppAdminKey)
        madGetDATA(szAppAID, oData, 0, 0)
        m_oReader.mfRemoveAllTryKey()
        Return oData
    End Function

    ''' <summary>
    ''' APP_AID uses the AID, sector count and keys from the properties, FP_AID uses the fixed
    ''' fingerprint AID and keys, and CT_AID uses szAID with szKeyAdmin as both keys. An empty szAID
    ''' or any other code leaves iRst at 0, so the result is False.
    ''' </summary>
    Public Function AssignAID(ByVal iAIDCode As AssignCode, Optional ByVal szAID As String = "", Optional ByVal szKeyAdmin As String = MifareCard.DEFAULT_NEWCARD_KEY, Optional ByVal iSectorCount As Integer = 1) As Boolean
        Dim iRst As Integer = 0
        Select Case iAIDCode
            Case AssignCode.APP_AID
                iRst = madAssignAID(szAppAID, iAppSector, szAppAdminKey, szAppUserKey, 3, 3, 3, 6)
            Case AssignCode.FP_AID
                iRst = madAssignAID(DEFAULT_SFP_AID, &H144, &H500, DEFAULT_SFP_ADMIN_KEY, DEFAULT_SFP_APP_KEY, 3, 3, 3, 6)
            Case AssignCode.CT_AID
                If szAID <> "" Then
                    iRst = madAssignAID(szAID, iSectorCount, szKeyAdmin, szKeyAdmin, 6, 6, 6, 6)
                End If
        End Select

        Return iRst > 0
    End Function

    Public Overloads Function writeAPPBlock(ByVal bValue() As Byte) As Boolean
        Dim bResult As Boolean = False
        m_oReader.mfAddTryKey(szAppAdminKey)
        bResult = madSetData(szAppAID, bValue, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()
        Return bResult
    End Function

    Public Overloads Function writeAPPBlock(ByVal oAppData As ApplicationData) As Boolean
        Dim bResult As Boolean = False
        m_oReader.mfAddTryKey(szAppAdminKey)
        bResult = madSetData(szAppAID, oAppData.Buffer, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()
        Return bResult
    End Function

    Public Overloads Function writeFPBlock(ByVal bValue() As Byte) As Boolean
        Dim bResult As Boolean = False
        m_oReader.mfAddTryKey(DEFAULT_SFP_ADMIN_KEY)
        bResult = madSetData(DEFAULT_SFP_AID, bValue, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()
        Return bResult
    End Function


    Public Overloads Function writeFPBlock(ByVal oFPData As FingerprintData) As Boolean
        Dim oDatas(0) As FingerprintData
        oDatas(0) = oFPData

        Return writeFPBlock(oDatas)
    End Function
    ''' <summary>
    ''' Concatenates each record's FPBuffer in array order and writes everything in one call.
    ''' Example: records carrying 3 and 2 template bytes give 8 + 7 = 15 bytes. A Nothing entry
    ''' throws on FPBuffer and is skipped.
    ''' </summary>
    Public Overloads Function writeFPBlock(ByVal oFPData() As FingerprintData) As Boolean
        Dim bResult As Boolean = False
        Dim bWriteDatas() As Byte
        Dim iPos As Integer
        Dim iLen As Integer

        m_oReader.mfAddTryKey(DEFAULT_SFP_ADMIN_KEY)
        bWriteDatas = New Byte() {}
        For iCnt As Integer = 0 To oFPData.Length - 1
            Try
                iLen = oFPData(iCnt).FPBuffer.Length
            Catch ex As Exception
                iLen = 0
            End Try

            If iLen > 0 Then
                iPos = bWriteDatas.Length
                ReDim Preserve bWriteDatas(iPos + iLen - 1)
                System.Array.Copy(oFPData(iCnt).FPBuffer, 0, bWriteDatas, iPos, iLen)
            End If
        Next

        bResult = madSetData(DEFAULT_SFP_AID, bWriteDatas, 0, 0, False)

        m_oReader.mfRemoveAllTryKey()

        Return bResult
    End Function

    Public Overrides Function madFormat(Optional ByRef iState As Integer = 0, Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        With m_oReader
            ' All three admin keys are offered so any of them can open a sector during the base
            ' format.
            .mfAddTryKey(DEFAULT_SFP_ADMIN_KEY)
            .mfAddTryKey(szAppAdminKey)
            .mfAddTryKey(szMadAdminKey)
            bResult = MyBase.madFormat(iState, bForce, reserveSecNum, reserveAID)
            .mfRemoveAllTryKey()
        End With

        Return bResult
    End Function

    Public Overrides Function madFormatEx(Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        With m_oReader
            .mfAddTryKey(DEFAULT_SFP_ADMIN_KEY)
            .mfAddTryKey(szAppAdminKey)
            .mfAddTryKey(szMadAdminKey)
            bResult = MyBase.madFormatEx(bForce, reserveSecNum, reserveAID)
            ' After the base format, the application AID is assigned only when it differs from the
            ' default directory AID, then the fingerprint AID; each step runs only if the previous
            ' one succeeded, while the keys are still registered.
            If bResult AndAlso AppAID <> DEFAULT_CT_MAD_AID Then
                bResult = AssignAID(AssignCode.APP_AID)
            End If
            If bResult Then
                bResult = AssignAID(AssignCode.FP_AID)
            End If
            .mfRemoveAllTryKey()
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Caller keys are added before madFormatEx adds its own, and madFormatEx clears all of them at
    ''' the end; formatting is not forced here, and on failure OnTryKey receives the key array by
    ''' reference.
    ''' </summary>
    Public Function madFormatTry(ByVal szTryKeys() As String, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        With m_oReader
            For Each szKey As String In szTryKeys
                .mfAddTryKey(szKey)
            Next
        End With

        bResult = madFormatEx(False, reserveSecNum, reserveAID)

        If Not bResult Then
            RaiseEvent OnTryKey(szTryKeys)
        End If

        Return bResult
    End Function

    Public Event OnTryKey(ByRef szTryKeys As String())

    ''' <summary>
    ''' AutoScan raises this with key 0 and a progress text naming the port and baud rate being
    ''' checked.
    ''' </summary>
    Public Event OnMessage(ByVal iKey As Long, ByVal oData As Object)
End Class
