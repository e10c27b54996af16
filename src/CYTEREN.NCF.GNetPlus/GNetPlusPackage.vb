Option Explicit On
Option Strict On
Imports System.Text

''' <summary>
''' Function codes that a device sends on its own, outside the reply to a Query.
''' </summary>
Public Enum gnppcQueryFuncCommand As Byte
    gnpp_FuncTransfer = &H12
End Enum

''' <summary>
''' One GNetPlus frame, or a plain byte buffer read from LBound on.
''' Frame layout:
'''   SOH(&amp;H01) Address QueryFunc Length Data(Length bytes) CRC16-High CRC16-Low
''' The CRC16 (polynomial &amp;HA001, start &amp;HFFFF) covers Address, QueryFunc, Length and Data.
''' A reply's QueryFunc is &amp;H06 (ACK) or &amp;H1B for success, &amp;H15 (NAK) with the device's
''' error code as data, or &amp;H12 for an unsolicited transfer packet.
''' </summary>
Public Class GNetPlusPackage
    Private Const SOH As Byte = &H1
    Private Const HEADER_SIZE As Integer = 4
    Private m_bBuffer() As Byte = New Byte() {}
    Private m_iLBound As Integer = 0
    Private m_bAddress As Byte
    Private m_bQueryFunc As Byte
    Private m_bDatas() As Byte = New Byte() {}
    Private m_bLostByte As Boolean

    ''' <summary>
    ''' True once the frame is complete (set by the receiver for replies).
    ''' </summary>
    Public bReceived As Boolean
    ''' <summary>
    ''' True when the last complete frame passed its CRC16.
    ''' </summary>
    Public bCheckSum As Boolean
    Public Tag As String

    Public Property Address() As Byte
        Get
            Return m_bAddress
        End Get
        Set(ByVal Value As Byte)
            m_bAddress = Value
            m_BuildFrame()
        End Set
    End Property

    Public Property QueryFunc() As Byte
        Get
            Return m_bQueryFunc
        End Get
        Set(ByVal Value As Byte)
            m_bQueryFunc = Value
            m_BuildFrame()
        End Set
    End Property

    ''' <summary>
    ''' The data part of the frame; Nothing sets no data. At most 255 bytes are kept.
    ''' </summary>
    Public Property Datas() As Byte()
        Get
            Return m_bDatas
        End Get
        Set(ByVal Value As Byte())
            If Value Is Nothing Then
                m_bDatas = New Byte() {}
            Else
                m_bDatas = New Byte(Math.Min(Value.Length, 255) - 1) {}
                Array.Copy(Value, m_bDatas, m_bDatas.Length)
            End If
            m_BuildFrame()
        End Set
    End Property

    Public ReadOnly Property DataLength() As Integer
        Get
            Return m_bDatas.Length
        End Get
    End Property

    ''' <summary>
    ''' True when the last getData asked for more bytes than the frame holds.
    ''' </summary>
    Public ReadOnly Property LostByte() As Boolean
        Get
            Return m_bLostByte
        End Get
    End Property

    Public Shared Function CRC16(ByVal bBuffer() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Integer
        Dim iCRC As Integer = &HFFFF
        For i As Integer = iStart To iStart + iLength - 1
            iCRC = iCRC Xor bBuffer(i)
            For j As Integer = 0 To 7
                If (iCRC And 1) <> 0 Then
                    iCRC = (iCRC >> 1) Xor &HA001
                Else
                    iCRC >>= 1
                End If
            Next
        Next
        Return iCRC
    End Function

    Private Sub m_BuildFrame()
        Dim iLen As Integer = m_bDatas.Length
        Dim iCRC As Integer
        m_bBuffer = New Byte(HEADER_SIZE + iLen + 2 - 1) {}
        m_iLBound = 0
        m_bBuffer(0) = SOH
        m_bBuffer(1) = m_bAddress
        m_bBuffer(2) = m_bQueryFunc
        m_bBuffer(3) = CByte(iLen)
        Array.Copy(m_bDatas, 0, m_bBuffer, HEADER_SIZE, iLen)
        iCRC = CRC16(m_bBuffer, 1, HEADER_SIZE - 1 + iLen)
        m_bBuffer(HEADER_SIZE + iLen) = CByte(iCRC >> 8)
        m_bBuffer(HEADER_SIZE + iLen + 1) = CByte(iCRC And &HFF)
    End Sub

    ''' <summary>
    ''' The frame size its header announces, or -1 while the header is incomplete.
    ''' </summary>
    Private Function m_iFrameSize() As Integer
        If GetSize() < HEADER_SIZE Then Return -1
        Return HEADER_SIZE + m_bBuffer(m_iLBound + 3) + 2
    End Function

    Public ReadOnly Property IsFullSize() As Boolean
        Get
            Dim iSize As Integer = m_iFrameSize()
            Return iSize > 0 AndAlso GetSize() >= iSize
        End Get
    End Property

    ''' <summary>
    ''' Parses the buffer as a frame: takes its fields and checks its CRC16.
    ''' </summary>
    Private Function m_bParse() As Boolean
        Dim iLen As Integer
        Dim iCRC As Integer
        bCheckSum = False
        If m_bBuffer(m_iLBound) <> SOH OrElse Not IsFullSize Then Return False
        iLen = m_bBuffer(m_iLBound + 3)
        m_bAddress = m_bBuffer(m_iLBound + 1)
        m_bQueryFunc = m_bBuffer(m_iLBound + 2)
        m_bDatas = New Byte(iLen - 1) {}
        Array.Copy(m_bBuffer, m_iLBound + HEADER_SIZE, m_bDatas, 0, iLen)
        iCRC = CRC16(m_bBuffer, m_iLBound + 1, HEADER_SIZE - 1 + iLen)
        bCheckSum = (m_bBuffer(m_iLBound + HEADER_SIZE + iLen) = CByte(iCRC >> 8)) AndAlso
                    (m_bBuffer(m_iLBound + HEADER_SIZE + iLen + 1) = CByte(iCRC And &HFF))
        Return bCheckSum
    End Function

    ''' <summary>
    ''' Adds one received byte; True when it completes a frame that passes its check.
    ''' </summary>
    Public Function GNetPlusAppend(ByVal bValue As Byte) As Boolean
        If IsFullSize Then Return False
        Append(bValue)
        If IsFullSize Then Return m_bParse()
        Return False
    End Function

    ''' <summary>
    ''' Fills the package with received bytes (after the ones it holds when bAppend is True);
    ''' True when they make a whole frame that passes its check.
    ''' </summary>
    Public Function GNetPlusFill(ByVal bBuffer() As Byte, ByVal bAppend As Boolean) As Boolean
        If Not bAppend Then ClearPackage()
        Append(bBuffer)
        If IsFullSize Then Return m_bParse()
        Return False
    End Function

    ''' <summary>
    ''' The bytes held from LBound on: the whole frame for a frame.
    ''' </summary>
    Public Function getBuffer() As Byte()
        Dim bResult(GetSize() - 1) As Byte
        Array.Copy(m_bBuffer, m_iLBound, bResult, 0, bResult.Length)
        Return bResult
    End Function

    Public Function getData(ByRef Value As Byte) As Boolean
        m_bLostByte = m_bDatas.Length < 1
        If m_bLostByte Then Return False
        Value = m_bDatas(0)
        Return True
    End Function

    ''' <summary>
    ''' Copies iLength data bytes (-1: all) into Value from index iStart on; Value is made or
    ''' grown when it is Nothing or too small.
    ''' </summary>
    Public Function getData(ByRef Value() As Byte, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = -1) As Boolean
        If iLength = -1 Then iLength = m_bDatas.Length
        m_bLostByte = iLength > m_bDatas.Length
        If m_bLostByte Then Return False
        If iLength = 0 Then Return True
        If Value Is Nothing Then
            ReDim Value(iStart + iLength - 1)
        ElseIf Value.Length < iStart + iLength Then
            ReDim Preserve Value(iStart + iLength - 1)
        End If
        Array.Copy(m_bDatas, 0, Value, iStart, iLength)
        Return True
    End Function

    ''' <summary>
    ''' Reads up to two data bytes, the first as the high byte when bMSBFirst.
    ''' </summary>
    Public Function getData(ByRef Value As Short, ByVal bMSBFirst As Boolean) As Boolean
        Dim lValue As Long
        If Not m_bGetNumber(lValue, 2, bMSBFirst) Then Return False
        Value = CShort(If(lValue > Short.MaxValue, lValue - &H10000L, lValue))
        Return True
    End Function

    Public Function getData(ByRef Value As Integer, ByVal bMSBFirst As Boolean) As Boolean
        Dim lValue As Long
        If Not m_bGetNumber(lValue, 4, bMSBFirst) Then Return False
        Value = CInt(If(lValue > Integer.MaxValue, lValue - &H100000000L, lValue))
        Return True
    End Function

    Private Function m_bGetNumber(ByRef lValue As Long, ByVal iSize As Integer, ByVal bMSBFirst As Boolean) As Boolean
        Dim iCount As Integer = Math.Min(iSize, m_bDatas.Length)
        m_bLostByte = iCount = 0
        If m_bLostByte Then Return False
        lValue = 0
        For i As Integer = 0 To iCount - 1
            If bMSBFirst Then
                lValue = (lValue << 8) Or m_bDatas(i)
            Else
                lValue = lValue Or (CLng(m_bDatas(i)) << (8 * i))
            End If
        Next
        Return True
    End Function

    Public Function getData(ByRef Value As String) As Boolean
        m_bLostByte = False
        Value = Encoding.ASCII.GetString(m_bDatas)
        Return True
    End Function

    Public Function getData(ByRef Value As DateTime) As Boolean
        m_bLostByte = m_bDatas.Length < 7
        If m_bLostByte Then Return False
        Try
            Value = New DateTime(2000 + m_bDatas(0), m_bDatas(1), m_bDatas(2), m_bDatas(3), m_bDatas(4), m_bDatas(5))
        Catch ex As ArgumentException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Date and time as 7 bytes: year - 2000, month, day, hour, minute, second, day of week.
    ''' </summary>
    Public Shared Function GNetDateConvert(ByVal dtValue As DateTime) As Byte()
        Return New Byte() {CByte(dtValue.Year - 2000), CByte(dtValue.Month), CByte(dtValue.Day),
                           CByte(dtValue.Hour), CByte(dtValue.Minute), CByte(dtValue.Second),
                           CByte(dtValue.DayOfWeek)}
    End Function

    Public Sub AllocMem(ByVal iSize As Integer)
        m_bBuffer = New Byte(iSize - 1) {}
        m_iLBound = 0
    End Sub

    Public Sub Append(ByVal bValue As Byte)
        ReDim Preserve m_bBuffer(m_bBuffer.Length)
        m_bBuffer(m_bBuffer.Length - 1) = bValue
    End Sub

    Public Sub Append(ByVal bValue() As Byte, Optional ByVal iStart As Integer = 0, Optional ByVal iLength As Integer = -1)
        If bValue Is Nothing Then Return
        If iLength = -1 Then iLength = bValue.Length - iStart
        Dim iOld As Integer = m_bBuffer.Length
        ReDim Preserve m_bBuffer(iOld + iLength - 1)
        Array.Copy(bValue, iStart, m_bBuffer, iOld, iLength)
    End Sub

    ''' <summary>
    ''' The whole storage array; the held bytes start at LBound.
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Return m_bBuffer
        End Get
        Set(ByVal Value As Byte())
            If Value Is Nothing Then Value = New Byte() {}
            m_bBuffer = Value
            If m_iLBound > m_bBuffer.Length Then m_iLBound = m_bBuffer.Length
        End Set
    End Property

    Public ReadOnly Property LBound() As Integer
        Get
            Return m_iLBound
        End Get
    End Property

    Public Function GetSize() As Integer
        Return m_bBuffer.Length - m_iLBound
    End Function

    ''' <summary>
    ''' Drops iCount bytes from the front.
    ''' </summary>
    Public Sub DumpBuffer(ByVal iCount As Integer)
        m_iLBound = Math.Min(m_iLBound + iCount, m_bBuffer.Length)
    End Sub

    ''' <summary>
    ''' Copies the held bytes into Value; leaves Nothing when none are held.
    ''' </summary>
    Public Sub CopyTo(ByRef Value() As Byte)
        If GetSize() = 0 Then Return
        Value = getBuffer()
    End Sub

    ''' <summary>
    ''' Copies iLength held bytes into Value from index iStart on.
    ''' </summary>
    Public Sub CopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer)
        iLength = Math.Min(iLength, GetSize())
        If Value Is Nothing Then
            ReDim Value(iStart + iLength - 1)
        ElseIf Value.Length < iStart + iLength Then
            ReDim Preserve Value(iStart + iLength - 1)
        End If
        Array.Copy(m_bBuffer, m_iLBound, Value, iStart, iLength)
    End Sub

    Public Sub Clear()
        m_bBuffer = New Byte() {}
        m_iLBound = 0
    End Sub

    Public Sub ClearPackage()
        Clear()
        m_bAddress = 0
        m_bQueryFunc = 0
        m_bDatas = New Byte() {}
        bCheckSum = False
        m_bLostByte = False
    End Sub
End Class
