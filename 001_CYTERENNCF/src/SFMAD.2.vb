Imports CYTEREN.NCF.MIFARE
Imports CYTEREN.NCF.MADConsts

''' <summary>
''' 磁卡的載入器，繼承MAD類別
''' </summary>
''' <remarks></remarks>
Public Class SFMAD
    Inherits MAD

    Private iAppSector As Int32     '應用密鑰扇區
    Private szAppUserKey As String  '應用使用密鑰
    Private szAppAdminKey As String '應用管理密鑰
    Private szMadAdminKey As String 'MAD管理密鑰
    Private szAppAID As String      '指定AID
    Private m_oReader As MifareReader

    Public Property AppSectorCount() As Integer
        Set(ByVal value As Integer)
            ' Zero or negative counts are ignored.
            If value > 0 Then
                iAppSector = value
            End If
        End Set
        Get
            Return iAppSector
        End Get
    End Property

    Public WriteOnly Property AppUserKey() As String
        Set(ByVal value As String)
            ' Only a 12-digit hex string, which is a 6-byte key, is accepted. Any other value is
            ' ignored silently and the previous key is kept.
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

    Public WriteOnly Property MadAdminKey() As String
        Set(ByVal value As String)
            If Len(value) = 12 AndAlso IsNumeric("&H" & value) Then
                szMadAdminKey = value
                ' The same key is also passed on to the MAD base class.
                Me.madSetAdminKey(value, "")
            End If
        End Set
    End Property

    Public Property AppAID() As String
        Set(ByVal value As String)
            ' Only a 4-character AID is stored. Other lengths leave the previous AID unchanged.
            If value.Length = 4 Then
                szAppAID = value
            End If
        End Set
        Get
            Return szAppAID
        End Get
    End Property

    Public ReadOnly Property MFReader() As MifareReader
        Get
            Return Me.m_oReader
        End Get
    End Property
    Public Function AutoScan(Optional ByVal szFilter As String = "", Optional ByRef szCommport As String = "") As Boolean
        Dim bCheck As Boolean
        Dim tempQueue As New List(Of String)
        Dim tempQueue2 As List(Of String)
        Dim i, r As Int32
        Dim bReplyVersion As Boolean = False
        Dim bPortFound As Boolean = False
        Dim result As Boolean
        Dim tempPort As String
        Dim speeds() As Integer
        Dim filters() As String
        Dim singleSPFilter As String
        Dim oCommPort As clsCommPort

        tempQueue2 = New List(Of String) '宣告兩個集合做為資料的暫停區

        '設定可能的速度
        ReDim speeds(0)
        speeds(0) = 19200

        '處理過濾字串
        singleSPFilter = szFilter & ","
        filters = singleSPFilter.Split(","c)

        '正式找Port
        tempPort = ""
        oCommPort = Me.m_oReader.CommPort


        '把所有符合過濾的清單先列出來排入佇列,如有重複port只收最前面不重複的
        For i = 0 To oCommPort.NumOfPorts - 1
            tempPort = oCommPort.EnumCommPort(i)
            If tempPort <> "" Then tempQueue2.Add(tempPort & "," & oCommPort.CommPortClass(tempPort))
        Next
        '經過類型排序過濾後,儲存回到tempQueue
        For i = 0 To filters.Length - 1
            ' Each queued entry is "port,class", so index 0 is the port name and index 1 is the
            ' class.
            For Each xPort As String In tempQueue2
                Dim strClass As String

                strClass = xPort.Split(","c)(1)
                tempPort = xPort.Split(","c)(0)

                ' An empty filter accepts every port still queued. The "," appended to szFilter
                ' always leaves a trailing empty entry, so ports rejected by every named filter
                ' are still tried last.
                If filters(i) = "" Then
                    bCheck = True
                Else
                    '不是空值才檢查類別與Port
                    Select Case filters(i).Substring(1, 1)  '類型
                        Case "c"    'Class
                            bCheck = (strClass = filters(i).Substring(2))
                        Case "p"    'Port Name
                            bCheck = (tempPort = "COM" & filters(i).Substring(2))
                    End Select
                    If filters(i).Substring(0, 1) = "!" Then
                        bCheck = (Not bCheck)
                    End If
                    '此時如果bCheck=true表示這個PORT符合過濾器的需求, =false就不符合
                End If

                If bCheck Then
                    '符合過濾器,設定可能的速度做測試
                    For r = LBound(speeds) To UBound(speeds)
                        ' The speed must be set before checkPort opens the port.
                        oCommPort.Settings = CStr(speeds(r))
                        RaiseEvent OnMessage(0, "Search...Check " & tempPort & " by " & CStr(speeds(r)))
                        bReplyVersion = checkPort(tempPort)

                        If bReplyVersion Then
                            bPortFound = True
                            Exit For
                        End If
                    Next r
                Else
                    '不符合過濾器,重新放入到tempQueue2
                    tempQueue.Add(tempPort & "," & strClass)
                End If

                If bPortFound Then Exit For

            Next xPort
            If bPortFound Then
                '有找到讀卡機,指定屬性然後離開
                szCommport = tempPort
                result = True
                Exit For
            Else
                '把暫存的tempQueue2覆蓋tempQueue
                tempQueue2 = tempQueue
                tempQueue = New List(Of String)
            End If
        Next i
        oCommPort = Nothing
        Return result
    End Function

    Private Function checkPort(ByVal szPort As String) As Boolean
        Dim bResult As Boolean = False
        Dim strVersion As String
        Dim oCommPort As clsCommPort


        oCommPort = Me.m_oReader.CommPort
        oCommPort.PortName = szPort
        oCommPort.PortOpen = True

        '如果有開啟則處理
        If oCommPort.PortOpen Then
            '檢查Reader
            If Me.m_oReader.Polling(0) <> -1 Then
                '可以收到寫卡機
                strVersion = Me.m_oReader.GetVersion()
                Select Case True
                    Case InStr(strVersion, "PGM0487") > 0
                        m_szModal = "PCR310/PRW106"
                        bResult = True
                    Case InStr(strVersion, "PGM-T0487") > 0
                        m_szModal = "PCR310/PRW106"
                        bResult = True
                End Select
            End If
        End If
        '檢查後檢視bResult決定要關閉然後下一個Port
        If bResult = False Then
            oCommPort.PortOpen = False
        End If

        oCommPort = Nothing

        Return bResult
    End Function
    Public Event OnMessage(ByVal iProgress As Int64, ByVal szInfo As String)

    Public Function readFPBlock() As Byte()
        Dim bResult As Boolean = False
        Dim bValue() As Byte = Nothing

        m_oReader.mfAddTryKey(SFMAD.DEFAULT_SFP_ADMIN_KEY)
        bResult = madGetDATA(SFMAD.DEFAULT_SFP_AID, bValue, 0, 0)
        ' This removes every try key, not only the one added above, so keys added earlier by a
        ' caller are cleared as well.
        m_oReader.mfRemoveAllTryKey()

        Return bValue
    End Function
    Public Function readAPPBlock(Optional ByVal szAppAID As String = "4703") As Byte()
        Dim bResult As Boolean
        Dim bValue() As Byte = Nothing

        m_oReader.mfAddTryKey(Me.szAppAdminKey)
        bResult = madGetDATA(szAppAID, bValue, 0, 0)
        m_oReader.mfRemoveAllTryKey()

        Return bValue
    End Function
    Enum AssignCode
        APP_AID = 0
        FP_AID = 1
        CT_AID = 2
    End Enum
    Public Function AssignAID(ByVal iAIDCode As AssignCode, Optional ByVal szAID As String = "", Optional ByVal szKeyAdmin As String = "FFFFFFFFFFFF", Optional ByVal iSectorCount As Int32 = 1) As Boolean
        Dim iResult As Int32 = 0
        Select Case iAIDCode
            Case SFMAD.AssignCode.APP_AID
                iResult = Me.madAssignAID(Me.szAppAID, iAppSector, Me.szAppAdminKey, Me.szAppUserKey, _
                                          3, 3, 3, 6)
            Case SFMAD.AssignCode.FP_AID
                iResult = Me.madAssignAID(SFMAD.DEFAULT_SFP_AID, 324, 1280, _
                                          SFMAD.DEFAULT_SFP_ADMIN_KEY, SFMAD.DEFAULT_SFP_APP_KEY, _
                                          3, 3, 3, 6)
            Case SFMAD.AssignCode.CT_AID
                ' With no AID given, nothing is written to the card and the result is False.
                If szAID <> "" Then
                    iResult = Me.madAssignAID(szAID, iSectorCount, szKeyAdmin, szKeyAdmin, 6, 6, 6, 6)
                End If
        End Select

        ' Only a positive result from madAssignAID counts as success.
        Return iResult > 0
    End Function
    Public Function writeAPPBlock(ByVal bValue() As Byte) As Boolean
        Dim bResult As Boolean = False

        m_oReader.mfAddTryKey(Me.szAppAdminKey)
        bResult = madSetData(Me.szAppAID, bValue, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()

        Return bResult
    End Function
    Public Function writeAPPBlock(ByVal oAppData As ApplicationData) As Boolean
        Dim bResult As Boolean = False

        m_oReader.mfAddTryKey(Me.szAppAdminKey)
        bResult = madSetData(Me.szAppAID, oAppData.Buffer, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()

        Return bResult
    End Function
    Public Function writeFPBlock(ByVal bValue() As Byte) As Boolean
        Dim bResult As Boolean = False

        m_oReader.mfAddTryKey(SFMAD.DEFAULT_SFP_ADMIN_KEY)
        bResult = madSetData(SFMAD.DEFAULT_SFP_AID, bValue, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()

        Return bResult
    End Function
    Public Function writeFPBlock(ByVal oFPData As FingerprintData) As Boolean
        Dim oFPDatas() As FingerprintData

        ReDim oFPDatas(0)
        oFPDatas(0) = oFPData

        Return writeFPBlock(oFPDatas)
    End Function
    Public Function writeFPBlock(ByVal oFPData() As FingerprintData) As Boolean
        Dim bResult As Boolean = False
        Dim full_bvalue() As Byte
        Dim orig_len As Integer
        Dim arr_len As Integer
        Dim i As Integer

        m_oReader.mfAddTryKey(SFMAD.DEFAULT_SFP_ADMIN_KEY)

        ' This starts as a zero-length array so that Length is 0 for the first append.
        ReDim full_bvalue(-1)
        For i = 0 To oFPData.Length - 1
            ' An entry that is Nothing or has no buffer counts as length 0 and is skipped.
            Try
                arr_len = oFPData(i).FPBuffer.Length
            Catch ex As Exception
                arr_len = 0
            End Try
            If arr_len > 0 Then
                orig_len = full_bvalue.Length
                ' Buffers are joined in array order. For example, buffers of 3 and 5 bytes give 8
                ' bytes, with the second starting at offset 3. If every buffer is empty, a
                ' zero-length array is written.
                ReDim Preserve full_bvalue(orig_len + arr_len - 1)
                Array.Copy(oFPData(i).FPBuffer, 0, full_bvalue, orig_len, arr_len)
            End If
        Next

        bResult = madSetData(SFMAD.DEFAULT_SFP_AID, full_bvalue, 0, 0, False)
        m_oReader.mfRemoveAllTryKey()


        Return bResult
    End Function

    Public Overrides Function madFormat(Optional ByRef iState As Int32 = 0, Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        Dim oReader As MifareReader
        Dim intState As Int32

        ' All three known admin keys are offered, so sectors protected by any of them can be
        ' formatted.
        oReader = Me.m_oReader
        oReader.mfAddTryKey(SFMAD.DEFAULT_SFP_ADMIN_KEY)
        oReader.mfAddTryKey(Me.szAppAdminKey)
        oReader.mfAddTryKey(Me.szMadAdminKey)
        intState = 0
        bResult = MyBase.madFormat(intState, bForce, reserveSecNum, reserveAID)
        oReader.mfRemoveAllTryKey()
        oReader = Nothing

        Return bResult
    End Function
    Public Overrides Function madFormatEx(Optional ByVal bForce As Boolean = True, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        Dim oReader As MifareReader

        oReader = Me.m_oReader
        oReader.mfAddTryKey(SFMAD.DEFAULT_SFP_ADMIN_KEY)
        oReader.mfAddTryKey(Me.szAppAdminKey)
        oReader.mfAddTryKey(Me.szMadAdminKey)
        bResult = MyBase.madFormatEx(bForce, reserveSecNum, reserveAID)

        '判斷是否為CT版本,此版本會在指定格式化之後自動指派AID在MAD上,因此不需要再次指派
        If bResult Then
            If Me.AppAID <> SFMAD.DEFAULT_CT_MAD_AID Then
                bResult = Me.AssignAID(SFMAD.AssignCode.APP_AID)
            End If
        End If

        '指派指紋區扇區
        If bResult Then bResult = Me.AssignAID(SFMAD.AssignCode.FP_AID)

        ' This also clears keys that madFormatTry added before calling in.
        oReader.mfRemoveAllTryKey()
        oReader = Nothing

        Return bResult
    End Function
    Public Function madFormatTry(ByVal szTryKeys() As String, Optional ByVal reserveSecNum As Integer = -1, Optional ByVal reserveAID As String = "0001") As Boolean
        Dim bResult As Boolean
        Dim szKey As String

        With Me.m_oReader
            For Each szKey In szTryKeys
                .mfAddTryKey(szKey)
            Next
        End With

        ' bForce is False here, unlike the default for a direct call.
        bResult = Me.madFormatEx(False, reserveSecNum, reserveAID)

        If Not bResult Then
            ' Raised only on failure. The keys already added have been cleared by madFormatEx.
            RaiseEvent OnTryKey(szTryKeys)
        End If

        Return bResult
    End Function
    Public Event OnTryKey(ByRef szTryKeys() As String)

End Class
