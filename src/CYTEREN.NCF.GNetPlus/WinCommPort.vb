' Manages a serial port for a Windows Forms host. It converts between port numbers and "COMn"
' names, and it lists COM ports from the registry "Drivers\Active" key with include and exclude
' filters by port class. It also looks up device descriptions under the serenum service. PostEvent
' only records an event and raises a flag. A 1 ms Forms timer then passes the event to
' doCommAnalyze on the UI thread, so only the last event posted before a tick is analysed. Calling
' EnumCommPort or EnumCommPortNum with index 0 refreshes the inherited m_nPorts/m_iPortsCount list
' unless NumOfPorts has just filled it.
Imports Microsoft.Win32
Public Class WinCommPort
    Inherits clsCommPort

    ''' <summary>
    ''' Polls g_bStartCommand so that events raised by PostEvent are handled on the thread that runs
    ''' the form's message loop.
    ''' </summary>
    Private WithEvents commandTimer As System.Windows.Forms.Timer
    Private g_iCommEvent As ICommunicationPort.CommEventConstants
    Private g_bStartCommand As Boolean

    ''' <summary>
    ''' Port class keyed by port number, valid for indexes 1 to 256, filled by NumOfPorts.
    ''' </summary>
    Private m_szPortClass() As String
    ''' <summary>
    ''' When true and no filter is given, NumOfPorts uses "!BuiltIn" to exclude ports of class
    ''' BuiltIn.
    ''' </summary>
    Public EnumExternalCommPort As Boolean
    ''' <summary>
    ''' Set when NumOfPorts found at least one port, so the next index-0 enumeration reuses that
    ''' list instead of rescanning.
    ''' </summary>
    Private m_bSkipListPorts As Boolean

    Public Overrides Property CommPort() As Short
        Get
            Dim szPortName As String
            Dim iCommPort As Short = -1
            szPortName = m_oSerialPort.PortName()
            ' "COM12" yields 12. Any name not starting with "COM" yields -1.
            If szPortName.Substring(0, 3) = "COM" Then
                iCommPort = System.Convert.ToInt16(szPortName.Substring(3))
            End If
            Return iCommPort
        End Get
        Set(ByVal Value As Short)
            Dim bSetPortName As Boolean
            bSetPortName = True
            ' An open port is closed before renaming. The name changes only if the close
            ' succeeded, and the port is left closed.
            If m_oSerialPort.IsOpen() Then
                m_oSerialPort.Close()
                bSetPortName = Not (m_oSerialPort.IsOpen)
            End If
            If bSetPortName Then
                ' The "COM0" format keeps C, O and M as literal text, so 5 becomes "COM5" and 12
                ' becomes "COM12".
                m_oSerialPort.PortName = Format(Value, "COM0")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only stores the event for commandTimer_Tick. A second call before the next tick overwrites
    ''' the first event.
    ''' </summary>
    Protected Overrides Sub PostEvent(ByVal iCommEvent As ICommunicationPort.CommEventConstants)
        g_iCommEvent = iCommEvent
        g_bStartCommand = True
    End Sub

    Public Overrides Property PortName() As String
        Get
            Return m_oSerialPort.PortName
        End Get
        Set(ByVal Value As String)
            If (m_oSerialPort.IsOpen) Then
                ' Close errors are ignored and the new name is assigned regardless.
                Try
                    m_oSerialPort.Close()
                Catch ex As Exception

                End Try
            End If
            m_oSerialPort.PortName = Value
        End Set
    End Property

    ''' <summary>
    ''' PortFilter is a semicolon list of port classes, where entries starting with "!" are
    ''' excluded. For example, "USB;!BuiltIn" gives an include list of ";USB;" and an exclude list
    ''' of ";!BuiltIn;". A port's class is the text between the first and second backslash of its
    ''' registry "Key" value.
    ''' </summary>
    Public Overrides Function NumOfPorts(ByVal PortFilter As String) As Integer
        Dim bAcceptPort As Boolean
        Dim bPortFilter As Boolean = False
        Dim iFound As Integer
        Dim i As Integer
        Dim j As Integer
        Dim nPort As Short
        Dim sKeyBase As String = ""
        Dim sPortFilterExtra As String = ""
        Dim sPortClass As String
        Dim sPortFilterExclude As String = ""

        Dim oComDevices As RegistryKey
        Dim oComDevice As RegistryKey
        Dim sPortName As String
        Dim sKey As String


        ' Initialize m_szPortClass variable.
        ReDim m_szPortClass(256)

        ' Redefine dependent variables.
        PortFilter = PortFilter & ""

        ' Scan for devices.
        If PortFilter.Length = 0 Then
            If EnumExternalCommPort Then
                sKeyBase = "!BuiltIn"
            Else
                sKeyBase = ""
            End If
        Else
            sKeyBase = PortFilter
        End If
        Dim szFilters() As String
        Dim K As Integer

        szFilters = Split(sKeyBase, ";")
        For K = 0 To szFilters.Length - 1
            If Left(szFilters(K), 1) = "!" Then
                sPortFilterExclude = sPortFilterExclude & ";" & szFilters(K)
            ElseIf szFilters(K).Length > 0 Then
                sPortFilterExtra = sPortFilterExtra & ";" & szFilters(K)
            End If
        Next K
        If sPortFilterExtra.Length > 0 Then
            sPortFilterExtra = sPortFilterExtra & ";"
            bPortFilter = True
        End If
        If sPortFilterExclude.Length > 0 Then
            sPortFilterExclude = sPortFilterExclude & ";"
            bPortFilter = True
        End If

        m_iPortsCount = 0
        ' CreateSubKey opens the key, or creates it when absent, so a missing key still yields an
        ' empty loop.
        oComDevices = Registry.LocalMachine.CreateSubKey("Drivers\Active")

        szFilters = oComDevices.GetSubKeyNames()
        For K = 0 To szFilters.Length - 1
            oComDevice = oComDevices.CreateSubKey(szFilters(K))
            ' Entries without a Name or Key value are skipped.
            Try
                sPortName = oComDevice.GetValue("Name").ToString
                sKey = oComDevice.GetValue("Key").ToString
            Catch ex As Exception
                sPortName = Nothing
                sKey = Nothing
            End Try
            If Not ((sPortName Is Nothing) Or (sKey Is Nothing)) Then
                sPortClass = ""
                ' InStr is 1-based and Substring is 0-based. For Key "Drivers\USB\Serial", iFound
                ' is 8 and j is 12, and Substring(8, 3) gives "USB".
                iFound = InStr(sKey, "\")
                If iFound <> -1 Then
                    j = InStr(iFound + 1, sKey, "\")
                    If (j > iFound) Then
                        sPortClass = sKey.Substring(iFound, j - iFound - 1)
                    End If
                End If
                bAcceptPort = False
                If (sPortName.Substring(0, 3) = "COM") Then
                    If (bPortFilter) Then
                        ' With filters active, a port is accepted only if its class is not in the
                        ' exclude list and the include list is non-empty and contains the class.
                        If (sPortFilterExclude.Length = 0) Or (InStr(sPortFilterExclude, "!" & sPortClass, CompareMethod.Text) <= 0) Then
                            If (sPortFilterExtra.Length > 0) Then
                                bAcceptPort = (InStr(sPortFilterExtra, sPortClass, CompareMethod.Text) > 0)
                            End If
                        End If
                    Else
                        bAcceptPort = True
                    End If
                End If

                ' Removes a trailing colon so that "COM3:" parses as 3.
                sPortName = sPortName.Replace(":", "")
                nPort = System.Convert.ToInt16(sPortName.Substring(3))
                If (bAcceptPort) Then
                    m_nPorts(m_iPortsCount) = nPort
                    m_iPortsCount += 1
                End If
                ' The class is recorded for every COM entry in range, including ports the filter
                ' rejected.
                If (nPort > 0) And (nPort <= 256) Then
                    m_szPortClass(nPort) = sPortClass
                End If
            End If
            oComDevice.Close()
        Next K
        oComDevices.Close()


        ' Sort the ports.
        If (m_iPortsCount > 0) Then
            ' Exchange sort into ascending port-number order.
            For i = 0 To m_iPortsCount - 1
                For j = i + 1 To m_iPortsCount - 1
                    If (m_nPorts(i) > m_nPorts(j)) Then
                        nPort = m_nPorts(i)
                        m_nPorts(i) = m_nPorts(j)
                        m_nPorts(j) = nPort
                    End If
                Next j
            Next i
            m_bSkipListPorts = True
        End If

        Return m_iPortsCount
    End Function
    ''' <summary>
    ''' Returns the port number at Index, or 0 past the end. Index 0 rescans unless NumOfPorts has
    ''' just run, and unlike EnumCommPort this does not clear the skip flag.
    ''' </summary>
    Public Overrides Function EnumCommPortNum(ByVal Index As Integer, ByVal PortFilter As String) As Short
        Dim nPort As Short = 0
        If (Index = 0) Then
            If (Not m_bSkipListPorts) Then
                NumOfPorts(PortFilter)
            End If
        End If
        If (Index < m_iPortsCount) Then
            nPort = m_nPorts(Index)
        End If
        Return nPort
    End Function
    Public Overrides Function EnumCommPort(ByVal Index As Integer, ByVal PortFilter As String) As String
        Dim sPortFilter As String = ""
        ' Index 0 rescans if needed, then clears the skip flag so the next index-0 call rescans.
        If (Index = 0) Then
            If (Not m_bSkipListPorts) Then
                NumOfPorts(PortFilter)
            End If
            m_bSkipListPorts = False
        End If
        If (Index < m_iPortsCount) Then
            ' Returns "COMn" for the entry, or "" past the end of the list.
            sPortFilter = Format(m_nPorts(Index), "COM0")
        End If
        Return sPortFilter
    End Function

    Public Overrides Function CommPortClass(ByVal iCommPort As Integer) As String
        Dim szPortClass As String = ""
        ' Numbers outside 1 to 256 give "". Others are formatted as "COMn" and looked up by name.
        Select Case (iCommPort)
            Case 1 To 256
                szPortClass = CommPortClass(Format(iCommPort, "COM0"))
        End Select
        Return szPortClass
    End Function
    ''' <summary>
    ''' Reads the serenum Enum "Count" value, then opens each numbered value's path under
    ''' CurrentControlSet\Enum. It matches the device's PortName to szCommPort and returns its
    ''' DeviceDesc. The last match wins, and "" is returned when nothing matches or reading fails.
    ''' </summary>
    Public Overrides Function CommPortClass(ByVal szCommPort As String) As String
        Dim i As Integer
        Dim K As Integer
        Dim oEnumComDevices As RegistryKey
        Dim oEnumComDevice As RegistryKey
        Dim sEnumPortName As String
        Dim sEnumClassName As String
        Dim sClassName As String = ""

        CommPortClass = ""
        ' Rescans the port list when its size differs from the number of names
        ' SerialPort.GetPortNames reports.
        If m_iPortsCount <> System.IO.Ports.SerialPort.GetPortNames.Length Then NumOfPorts()
        Try

            ' Get the information from the serial device.
            oEnumComDevices = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\serenum\Enum")
            K = CInt(Val(oEnumComDevices.GetValue("Count").ToString))
            For i = 0 To K - 1
                oEnumComDevice = _
                    Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum"). _
                        CreateSubKey(oEnumComDevices.GetValue(CStr(i)).ToString)
                Try
                    sEnumPortName = oEnumComDevice.CreateSubKey("Device Parameters").GetValue("PortName").ToString
                    sEnumClassName = oEnumComDevice.GetValue("DeviceDesc").ToString
                Catch ex As Exception
                    sEnumPortName = Nothing
                    sEnumClassName = Nothing
                End Try
                If Not ((sEnumPortName Is Nothing) Or (sEnumClassName Is Nothing)) Then
                    If sEnumPortName = szCommPort Then
                        sClassName = sEnumClassName
                        CommPortClass = sClassName
                    End If
                End If
            Next i
            ' The class of the last matching entry, or "" when none matched.
            CommPortClass = sClassName

        Catch ex As Exception

        Finally
            ' Runs even after an exception, so a failed lookup returns the class found so far, or
            ' "".
            CommPortClass = sClassName
        End Try
    End Function
    Private Sub commandTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles commandTimer.Tick
        If g_bStartCommand Then
            ' Clearing the flag before analysing ensures each posted event is handled once.
            g_bStartCommand = False
            doCommAnalyze(g_iCommEvent)
        End If
    End Sub
    Public Sub New()
        MyBase.New()
        EnumExternalCommPort = False
        m_bSkipListPorts = False
        g_bStartCommand = False
        ' Enabled from construction with a 1 ms interval, so posted events are handled on the next
        ' Forms timer tick.
        commandTimer = New System.Windows.Forms.Timer
        commandTimer.Enabled = True
        commandTimer.Interval = 1
    End Sub
End Class
