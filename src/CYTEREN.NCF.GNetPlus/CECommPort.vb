Imports Microsoft.Win32
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' CE communication port class<div lang="zh-tw">CE通訊埠類別</div>
''' </summary>
''' <remarks></remarks>
Public Class CECommPort
    Inherits clsCommPort
    ''' <summary>
    ''' WithEvents is required for the Handles clauses below to bind.
    ''' </summary>
    Private WithEvents m_oWinMsg As New clsWinMsg  ' master form used to receive messages.
    Private m_szPortClass() As String
    Public EnumExternalCommPort As Boolean = False
    Private m_bSkipListPorts As Boolean = False
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As Message) Handles m_oWinMsg.WindowProc
        If (oMsg.Msg = clsWinMsg.WM_GNET_EVENT) Then
            Dim iCommEvent As ICommunicationPort.CommEventConstants = oMsg.WParam.ToInt32
            Me.doCommAnalyze(iCommEvent)
        End If
    End Sub

    Private Sub m_oWinMsg_DeviceChange(ByVal szDevice As String, ByVal iAction As clsWinMsg.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        ' Only COM devices are reported; other device names are ignored.
        If (Mid(szDevice, 1, 3) = "COM") Then
            Dim p As Int32, szDevName As String
            szDevName = szDevice.Replace(":", "")
            ' For example, "COM3:" becomes "COM3", which gives 3.
            p = Convert.ToInt32(szDevName.Substring(3))
            If (iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEARRIVAL) Then
                RaiseOnPort(ICommunicationPort.CommPortEventConstants.comEvPlugin, CShort(p))
            ElseIf (iAction = clsWinMsg.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE) Then
                ' The port is closed only when the removed device is the one currently open.
                ' The event raised tells the two cases apart.
                If (Me.PortOpen And (Me.CommPort = CShort(p))) Then
                    Me.PortOpen = False
                    RaiseOnPort(ICommunicationPort.CommPortEventConstants.comEvRemoveClosed, CShort(p))
                Else
                    RaiseOnPort(ICommunicationPort.CommPortEventConstants.comEvRemove, CShort(p))
                End If
            End If
        End If
    End Sub
    Public Overrides Property CommPort() As Short
        Get
            Dim nCommPort As Short = -1
            Dim szCommTemp As String
            szCommTemp = m_oSerialPort.PortName
            If (szCommTemp.Substring(0, 3) = "COM") Then
                szCommTemp = szCommTemp.Replace(":", "")
                ' For example, "COM4:" gives 4. A name not starting with "COM" leaves -1.
                nCommPort = Convert.ToInt16(szCommTemp.Substring(3))
            End If
            Return nCommPort
        End Get
        Set(ByVal Value As Short)
            Dim bCanChangePort As Boolean = True
            If (m_oSerialPort.IsOpen) Then
                m_oSerialPort.Close()
                ' The new name is applied only if the port actually closed; otherwise the old
                ' name is kept.
                bCanChangePort = Not m_oSerialPort.IsOpen
            End If
            If (bCanChangePort) Then
                ' For example, 3 becomes "COM3:".
                m_oSerialPort.PortName = Format(Value, "COM0:")
            End If
        End Set
    End Property
    Protected Overrides Sub PostEvent(ByVal iCommEvent As CYTEREN.NCF.ICommunicationPort.CommEventConstants)
        Dim oMsg As Message
        oMsg.HWnd = Me.m_oWinMsg.Hwnd
        oMsg.Msg = clsWinMsg.WM_GNET_EVENT
        ' The event code rides in WParam. PostMessage only queues it, so doCommAnalyze runs
        ' later on the thread that owns the message window, not inside the caller.
        oMsg.WParam = New IntPtr(iCommEvent)
        MessageWindow.PostMessage(oMsg)
    End Sub
    Public Overrides Property PortName() As String
        Get
            Return m_oSerialPort.PortName
        End Get
        Set(ByVal value As String)
            ' Callers pass the name without the colon, for example "COM3"; the name the getter
            ' gives back, with its colon, is taken as well.
            value = value.TrimEnd(":"c) & ":"
            If (m_oSerialPort.IsOpen) Then
                Try
                    m_oSerialPort.Close()
                Catch ex As Exception
                    ' A failed close is only logged, and the new name is still assigned.
                    Debug.WriteLine("CECommPort change PortName SerialPort can't Close : " & ex.Message)
                End Try
            End If
            m_oSerialPort.PortName = value
        End Set
    End Property
    Public Overrides Function NumOfPorts(ByVal PortFilter As String) As Integer
        Dim rk As RegistryKey                    'Registry key
        Dim rkDriver As RegistryKey              'Registry key
        Dim i As Integer, j As Integer, k As Integer, iStart As Integer
        Dim sSub() As String, sDriverKey As String  'String INF
        Dim sPortName As String
        Dim nNewPort As Short, bAddNewPort As Boolean 'port to be added
        Dim bEnumOriginalListProt As Boolean = False
        Dim sPortListInf As String = ""
        Dim sPortListBuildin As String = ""
        Dim sNewPortFilter As String = ""
        ReDim m_szPortClass(256)
        PortFilter &= "" 'avoid PortFilter is null
        If (PortFilter.Length = 0) Then
            ' With no filter, EnumExternalCommPort turns on exclusion of the BuiltIn group.
            If (EnumExternalCommPort) Then sNewPortFilter = "!BuiltIn" Else sNewPortFilter = ""
        Else
            sNewPortFilter = PortFilter
        End If
        ' Entries are separated by ';'. A leading '!' excludes a driver group; any other entry
        ' includes one. For example, "Serial;!BuiltIn" gives sPortListInf ";Serial;" and
        ' sPortListBuildin ";!BuiltIn;".
        Dim sFilter() As String = Split(sNewPortFilter, ";")
        Dim Folder As String
        For i = 0 To sFilter.Length - 1
            If (Left(sFilter(i), 1) = "!") Then
                sPortListBuildin &= ";" & sFilter(i)
            ElseIf (sFilter(i).Length > 0) Then
                sPortListInf &= ";" & sFilter(i)
            End If
        Next

        If (sPortListInf.Length > 0) Then
            sPortListInf &= ";"
            bEnumOriginalListProt = True
        End If
        If (sPortListBuildin.Length > 0) Then
            sPortListBuildin &= ";"
            bEnumOriginalListProt = True
        End If

        m_iPortsCount = 0 ' No COM Ports

        ' Look for active devices that match the class ID
        rk = Registry.LocalMachine.CreateSubKey("Drivers\Active")
        sSub = rk.GetSubKeyNames()
        For i = 0 To sSub.Length - 1
            rkDriver = rk.CreateSubKey(sSub(i)) 'Open driver subkey
            Try
                ' A missing value makes GetValue return Nothing, so ToString throws. The
                ' driver is then skipped through the Nothing check below.
                sPortName = rkDriver.GetValue("Name").ToString '"COMx:"
                sDriverKey = rkDriver.GetValue("Key").ToString
            Catch ex As Exception
                sPortName = Nothing
                sDriverKey = Nothing
            End Try
            If (sPortName Is Nothing) Or (sDriverKey Is Nothing) Then
                'No DLL Address
            Else
                Folder = ""
                k = 0
                ' Folder is the second segment of the driver's Key path. For
                ' "Drivers\BuiltIn\Serial", j = 8 and k = 16, so Substring(8, 7) gives
                ' "BuiltIn". With fewer than two backslashes, Folder stays "".
                j = InStr(sDriverKey, "\")
                If (j <> -1) Then
                    iStart = j + 1
                    k = InStr(iStart, sDriverKey, "\")
                    If (k > j) Then Folder = sDriverKey.Substring(j, k - j - 1)
                End If
                'Find Folder
                bAddNewPort = False
                If (sPortName.Substring(0, 3) = "COM") Then
                    If (bEnumOriginalListProt) Then
                        ' Matching is a case-insensitive substring search for the folder
                        ' within the list, not an exact comparison of entries. Exclusion is
                        ' checked first; only when nothing excludes the port do the include
                        ' entries decide.
                        If ((sPortListBuildin.Length = 0) Or (InStr(sPortListBuildin, "!" & Folder, CompareMethod.Text) <= 0)) Then
                            If (sPortListInf.Length > 0) Then
                                bAddNewPort = Convert.ToBoolean(InStr(sPortListInf, Folder, CompareMethod.Text) > 0)
                            Else
                                bAddNewPort = True
                            End If
                        End If
                    Else
                        bAddNewPort = True
                    End If
                End If
                'AddNewPort
                sPortName = sPortName.Replace(":", "")
                nNewPort = Convert.ToInt16(sPortName.Substring(3))
                If (bAddNewPort) Then
                    m_nPorts(m_iPortsCount) = nNewPort
                    m_iPortsCount += 1
                End If
                ' m_szPortClass has indexes 0 to 256. Only port numbers 1 to 256 are recorded,
                ' whether or not the port passed the filter.
                If (nNewPort > 0 And nNewPort <= 256) Then
                    m_szPortClass(nNewPort) = Folder
                End If
            End If
            rkDriver.Close()
        Next

        rk.Close()
        'Sort Com port(COMx)
        If (m_iPortsCount > 0) Then
            ' Exchange sort leaves the ports in ascending number order.
            For i = 0 To m_iPortsCount - 1
                For j = i + 1 To m_iPortsCount - 1
                    If (m_nPorts(i) > m_nPorts(j)) Then
                        nNewPort = m_nPorts(i)
                        m_nPorts(i) = m_nPorts(j)
                        m_nPorts(j) = nNewPort
                    End If
                Next
            Next
            ' Marks the list as fresh so the next EnumCommPort(0) reuses it instead of
            ' scanning the registry again.
            m_bSkipListPorts = True 'The EnumCommPort(0) call the NumOfPorts will shift list from m_nPorts() 
        End If
        Return m_iPortsCount
    End Function
    Public Overrides Function EnumCommPortNum(ByVal Index As Integer, _
                        ByVal PortFilter As String) As Short
        Dim nRet As Short = 0
        If (Index = 0) Then
            If (Not m_bSkipListPorts) Then NumOfPorts(PortFilter)
        End If
        ' An out-of-range Index returns 0 rather than throwing.
        If (Index < m_iPortsCount) Then
            nRet = m_nPorts(Index)
        End If
        Return nRet
    End Function

    Public Overrides Function EnumCommPort(ByVal Index As Integer, _
                        ByVal PortFilter As String) As String
        Dim sPort As String = ""
        If (Index = 0) Then
            If (Not m_bSkipListPorts) Then NumOfPorts(PortFilter)
            ' Clearing the flag here means every later Index 0 call rescans. EnumCommPortNum
            ' never clears it, so it keeps reusing the list until EnumCommPort(0) runs.
            m_bSkipListPorts = False 'if index=0 then call numofPort(bSkipListPort=true) then clear bSkipListPorts=false
        End If
        If (Index < m_iPortsCount) Then
            ' For example, 5 gives "COM5", with no trailing colon.
            sPort = Format(m_nPorts(Index), "COM0")
        End If
        Return sPort
    End Function
    ''' <summary>
    ''' Get CommPort<div lang="zh-tw">取得通訊埠類別</div>
    ''' </summary>
    ''' <param name="iCommPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CommPortClass(ByVal iCommPort As Int32) As String
        Dim szRet As String = ""
        Select Case iCommPort
            ' Ports outside 1 to 256 return "". For example, 2 becomes "COM2:".
            Case 1 To 256
                szRet = CommPortClass(Format(iCommPort, "COM0:"))
        End Select
        Return szRet
    End Function
    Public Overrides Function CommPortClass(ByVal szCommPort As String) As String
        Dim i As Int32, j As Int32
        Dim rk As RegistryKey                    'Registry key
        Dim rkDriver As RegistryKey              'Registry key
        Dim k As Integer, iStart As Integer
        Dim szPortName As String, sDriverKey As String  'String INF
        Dim sSub() As String
        Dim sFolder As String = ""
        ' Registry Name values end with ':', so the colon is added before the exact comparison
        ' below.
        If (InStr(szCommPort, ":") <= 0) Then szCommPort &= ":"
        ' Refreshes the cached list when its count differs from what the framework reports.
        ' The lookup below reads the registry directly either way.
        If (m_iPortsCount <> System.IO.Ports.SerialPort.GetPortNames.Length) Then
            NumOfPorts()
        End If
        ' Look for active devices that match the class ID
        rk = Registry.LocalMachine.CreateSubKey("Drivers\Active")
        sSub = rk.GetSubKeyNames()
        For i = 0 To sSub.Length - 1
            rkDriver = rk.CreateSubKey(sSub(i)) 'Open driver subkey
            Try
                szPortName = rkDriver.GetValue("Name").ToString '"COMx:"
                sDriverKey = rkDriver.GetValue("Key").ToString
            Catch ex As Exception
                szPortName = Nothing
                sDriverKey = Nothing
            End Try
            If (szPortName Is Nothing) Or (sDriverKey Is Nothing) Then
                'No DLL Address
            Else
                If (szPortName = szCommPort) Then
                    sFolder = ""
                    k = 0
                    j = InStr(sDriverKey, "\")
                    If (j <> -1) Then
                        iStart = j + 1
                        k = InStr(iStart, sDriverKey, "\")
                        If (k > j) Then sFolder = sDriverKey.Substring(j, k - j - 1)
                    End If
                    Return sFolder
                End If
            End If
        Next
        Return ""
    End Function

    ' Message class provides a mechanism to receive messages from the underlying OS.
    ' Events are raised for each message that is received.
    Private Class clsWinMsg
        Inherits MessageWindow

        ' *****
        ' **** These are command to control the window.   They are used by the class and should generally not be 
        ' used on form that uses this class. Defined are
        ' *****
#Region "WM const Id"
        Public Const WM_USER As Integer = &H400
        '**** CommPort Event(Other Error)
        Public Const WM_GNET_EVENT As Integer = WM_USER + 1

        Private Const WM_DEVICECHANGE As Integer = &H219

        Private Const DBT_DEVTYP_OEM As Integer = &H0
        Private Const DBT_DEVTYP_DEVNODE As Integer = &H1
        Private Const DBT_DEVTYP_VOLUME As Integer = &H2
        Private Const DBT_DEVTYP_PORT As Integer = &H3
        Private Const DBT_DEVTYP_NET As Integer = &H4


        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001
        Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002
        Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        Private Const DBT_DEVICETYPESPECIFIC As Integer = &H8005

        ''' <summary>
        ''' Only the two actions forwarded by WndProc are exposed to the outer class.
        ''' </summary>
        Public Enum DeviceChangeConstants As Integer
            DBT_DEVICEARRIVAL = &H8000
            DBT_DEVICEREMOVECOMPLETE = &H8004
        End Enum

#End Region
        Public Event WindowProc(ByRef oMsg As Message)
        Public Event DeviceChange(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)

        Protected Overrides Sub WndProc(ByRef oMsg As Message)
            Dim bCallbase As Boolean = True
            ' handle certain Windows messages here.
            Select Case oMsg.Msg
                Case WM_DEVICECHANGE
                    Select Case oMsg.WParam.ToInt32
                        Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE
                            ' The broadcast header is three 32-bit fields (12 bytes) followed
                            ' by the port name. Only those first seven name characters are
                            ' ever read.
                            Dim vDevBC As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(oMsg.LParam, GetType(DEV_BROADCAST_PORT))
                            Dim tDevBCPort As DEV_BROADCAST_PORT = CType(vDevBC, DEV_BROADCAST_PORT)
                            If (tDevBCPort.DBCP_DeviceType = DBT_DEVTYP_PORT) Then
                                Dim szDev As String
                                Dim szChar As Char
                                ' A name is read only when DBCP_Size exceeds 14. Reading stops
                                ' at the first null character, or once 11 + i is no longer
                                ' below DBCP_Size. When nothing is read, szDev stays unset.
                                If tDevBCPort.DBCP_Size > 14 Then
                                    For i As Integer = 1 To 7
                                        If 11 + i < tDevBCPort.DBCP_Size Then
                                            szChar = Choose(i, tDevBCPort.DBCP_Name, tDevBCPort.DBCP_Name2, tDevBCPort.DBCP_Name3, tDevBCPort.DBCP_Name4, tDevBCPort.DBCP_Name5, tDevBCPort.DBCP_Name6, tDevBCPort.DBCP_Name7)
                                            If szChar = ChrW(0) Then
                                                Exit For
                                            Else
                                                szDev &= szChar
                                            End If
                                        Else
                                            Exit For
                                        End If
                                    Next
                                End If
                                Select Case oMsg.WParam.ToInt32
                                    Case DBT_DEVICEARRIVAL
                                        RaiseEvent DeviceChange(szDev, DeviceChangeConstants.DBT_DEVICEARRIVAL)
                                    Case DBT_DEVICEREMOVECOMPLETE
                                        RaiseEvent DeviceChange(szDev, DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE)
                                End Select
                            End If
                    End Select
            End Select
            ' Raised for every message, including device changes, after DeviceChange has
            ' fired.
            RaiseEvent WindowProc(oMsg)
            ' call the base implementation if necessary.
            ' The base implementation, returns all unprocessed messages to Windows for default processing.
            ' However, once it is called the CE (or framework) may queue additional notifications.
            ' Therefore, after it returns, classes should not try to
            ' use any incoming information that may not reflect the current state.
            ' In other words do not get variables like Me.Height or Me.Top here.  do get i.e. info, devicename etc from wParam and lParam in here.
            If (oMsg.Msg <> WM_GNET_EVENT) Then MyBase.WndProc(oMsg)
        End Sub



        'DEV_BROADCAST_PORT
        Private Structure DEV_BROADCAST_PORT
            ''' <summary>
            ''' Sequential layout must match the native header: three 32-bit fields, then 16-bit
            ''' characters.
            ''' </summary>
            Dim DBCP_Size As Integer ' [in] Port device's size
            Dim DBCP_DeviceType As Integer ' [in] Port device type
            Dim DBCP_Reserved As Integer ' [in] Reserved for future use
            Dim DBCP_Name As Char ' [in] The structure can be dynamically ' allocated or declared with a ' static array PN_MAX in size. The ' driver name must be NULL-terminated.
            ' The SDK's broadcast.h file declares ' this member as an array of one character.
            ' We extend the array to the maximum size to make allocation ' and accessing strings easier.............
            Dim DBCP_Name2, DBCP_Name3, DBCP_Name4, DBCP_Name5, DBCP_Name6, DBCP_Name7 As Char
        End Structure

    End Class
End Class
