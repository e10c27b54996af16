' Converts a card's user data bytes to and from four forms: Wiegand bit fields, an ABA track 2
' decimal number, raw hex and ASCII text. Each set...Value method replaces the byte array and
' records its form in DataInterface. getString renders the bytes in whichever form DataInterface
' names. Assigning Buffer or passing bytes to the constructor leaves the form unchanged, so it
' stays Wiegand until changed. Wiegand fields are packed least significant bit first by SaveBits
' and read back by GetBits, using the widths from setWGSetting. Track 2 numbers are stored as
' little-endian binary and converted through the digit-string routines Hex2Dec and Dec2Hex.
Imports System.Convert
<DebuggerNonUserCode()> _
Public Class InterfaceConverter
    Public Enum InterfaceNUM
        Wiegand = 0
        ABA_TK2
        RAW_DATA
        ASCII_CODE
    End Enum
    Private m_bUserData() As Byte
    Private m_iDataInterface As InterfaceNUM
    ''' <summary>
    ''' These three widths are in bits, and the fields are laid out one after another in the order
    ''' user, site, system.
    ''' </summary>
    Private m_iWGUserBit As Decimal
    Private m_iWGSiteBit As Decimal
    Private m_iWGSysBit As Decimal
    ''' <summary>
    ''' In auto mode each track 2 read overwrites this with the digit count of the decoded number.
    ''' </summary>
    Private m_iTK2CodeSize As Integer
    Private m_bTK2AutoSize As Boolean
    Private m_oEncode As System.Text.ASCIIEncoding


    Public Property Buffer() As Byte()
        Get
            Return m_bUserData
        End Get
        Set(ByVal Value As Byte())
            m_bUserData = Value
        End Set
    End Property

    Public Property DataInterface() As InterfaceNUM
        Get
            Return m_iDataInterface
        End Get
        Set(ByVal Value As InterfaceNUM)
            m_iDataInterface = Value
        End Set
    End Property

    ' WiegandBit Operation
    Public Sub setWGSetting(ByVal iUserBit As Integer, ByVal iSiteBit As Integer, ByVal iSysBit As Integer)
        m_iWGUserBit = CDec(iUserBit)
        m_iWGSiteBit = CDec(iSiteBit)
        m_iWGSysBit = CDec(iSysBit)
    End Sub
    Public Sub getWGSetting(ByRef iUserBit As Integer, ByRef iSiteBit As Integer, ByRef iSysBit As Integer)
        iUserBit = System.Convert.ToInt32(m_iWGUserBit)
        iSiteBit = System.Convert.ToInt32(m_iWGSiteBit)
        iSysBit = System.Convert.ToInt32(m_iWGSysBit)
    End Sub

    'TK2 Operation
    Public Property TK2CodeSize() As Integer
        Get
            Return m_iTK2CodeSize
        End Get
        Set(ByVal Value As Integer)
            ' Zero or a negative value switches to auto sizing and leaves the stored size as it
            ' was.
            If Value > 0 Then
                m_iTK2CodeSize = Value
                m_bTK2AutoSize = False
            Else
                m_bTK2AutoSize = True
            End If
        End Set
    End Property

    Public Function getString() As String
        Dim lStart As Integer
        Dim lEnd As Integer
        Dim szTagVal As String = ""
        Select Case m_iDataInterface
            Case InterfaceNUM.Wiegand
                lStart = 0
                ' In bits, as lStart is; a converter without data gives "".
                lEnd = If(m_bUserData Is Nothing, 0, m_bUserData.Length * 8)
                If lEnd > 0 Then
                    szTagVal = CStr(GetBits(m_bUserData, lStart, CLng(m_iWGUserBit)))
                    ' Later parts are added only while bits remain. With widths 16, 8 and 8 and
                    ' bytes E8 03 05, the result is "1000-5", because no bits are left for the
                    ' system part.
                    If lEnd > lStart Then
                        szTagVal &= "-" & CStr(GetBits(m_bUserData, lStart, CLng(m_iWGSiteBit)))
                    End If
                    If lEnd > lStart Then
                        szTagVal &= "-" & CStr(GetBits(m_bUserData, lStart, CLng(m_iWGSysBit)))
                    End If
                End If
            Case InterfaceNUM.ABA_TK2
                ' Stored least significant byte first, as getTk2Value reads it.
                Dim bBuffer() As Byte = CType(m_bUserData.Clone(), Byte())
                System.Array.Reverse(bBuffer)
                szTagVal = Hex2Dec(bBuffer)
                If m_bTK2AutoSize Then
                    m_iTK2CodeSize = szTagVal.Length
                Else
                    ' Right keeps the last digits, and keeps the whole string if it is shorter.
                    ' 4605 with size 2 gives "05", while getTk2Value would give 5.
                    szTagVal = Right(szTagVal, m_iTK2CodeSize)
                End If
            Case InterfaceNUM.RAW_DATA
                ' Gives plain hex digits, such as "0A1B" for {&H0A, &H1B}, which
                ' setRawValue(String) accepts back.
                szTagVal = Replace(System.BitConverter.ToString(m_bUserData), "-", "")
            Case InterfaceNUM.ASCII_CODE
                getAsciiValue(szTagVal)
        End Select
        Return szTagVal
    End Function
    Public Sub getWiegandValue(ByRef iUserValue As Decimal, Optional ByRef iSiteValue As Decimal = 0, Optional ByRef iSysValue As Decimal = 0)
        Dim lStart As Integer
        Dim lEnd As Integer
        iUserValue = 0
        iSiteValue = 0
        iSysValue = 0
        lStart = 0
        ' In bits, as lStart is: the site and system fields are read while bits are left.
        lEnd = m_bUserData.Length * 8
        If lEnd > 0 Then
            iUserValue = GetBits(m_bUserData, lStart, CLng(m_iWGUserBit))
            If lEnd > lStart Then
                iSiteValue = GetBits(m_bUserData, lStart, CLng(m_iWGSiteBit))
            End If
            If lEnd > lStart Then
                iSysValue = GetBits(m_bUserData, lStart, CLng(m_iWGSysBit))
            End If
        End If
    End Sub
    Public Sub setWiegandValue(ByVal iUserValue As Decimal, Optional ByVal iSiteValue As Decimal = 0, Optional ByVal iSysValue As Decimal = 0)
        Dim lLen As Integer
        ' A 384-bit work area. SaveBits only sets bits by ORing them in, so the array must start
        ' zeroed.
        ReDim m_bUserData(47)
        lLen = 0
        SaveBits(m_bUserData, lLen, iUserValue, CLng(m_iWGUserBit))
        SaveBits(m_bUserData, lLen, iSiteValue, CLng(m_iWGSiteBit))
        SaveBits(m_bUserData, lLen, iSysValue, CLng(m_iWGSysBit))
        ' Trims to whole bytes. 26 bits gives Round(2.65) = 3, so 4 bytes are kept; 24 bits gives
        ' Round(2.4) = 2, so 3 bytes are kept.
        ReDim Preserve m_bUserData(CInt(System.Math.Round(lLen / 8 - 0.6, 0)))
        m_iDataInterface = InterfaceNUM.Wiegand
    End Sub

    Public Sub getTk2Value(ByRef iTK2Value As Decimal)

        Dim bBuffer() As Byte = CType(m_bUserData.Clone(), Byte())
        Dim szTK2 As String

        System.Array.Reverse(bBuffer)
        szTK2 = Hex2Dec(bBuffer)
        If m_bTK2AutoSize Then
            m_iTK2CodeSize = szTK2.Length
        Else
            szTK2 = Right(szTK2, m_iTK2CodeSize)
        End If
        ' Converting to Decimal drops the leading zeros that Right can leave.
        iTK2Value = CDec(szTK2)
    End Sub
    Public Sub setTk2Value(ByVal iTK2Value As Decimal)
        Dim bBuffer() As Byte
        Dim szHex As String = Dec2Hex(iTK2Value)
        ' 4660 becomes hex 1234 and bytes {&H12, &H34}, which are stored as {&H34, &H12}. An odd
        ' digit count is padded to whole bytes: 300 is hex 12C, read as 012C.
        bBuffer = HexToBytes(New String("0"c, Len(szHex) Mod 2) & szHex)
        System.Array.Reverse(bBuffer)
        m_bUserData = bBuffer
        m_iDataInterface = InterfaceNUM.ABA_TK2
    End Sub

    Public Sub getAsciiValue(ByRef szValue As String)
        szValue = m_oEncode.GetString(m_bUserData, 0, m_bUserData.Length)
    End Sub
    Public Sub setAsciiValue(ByVal szValue As String)
        m_bUserData = m_oEncode.GetBytes(szValue)
        m_iDataInterface = InterfaceNUM.ASCII_CODE
    End Sub

    Public Sub getRawValue(ByRef bValue() As Byte)
        bValue = m_bUserData
    End Sub
    Public Sub setRawValue(ByVal bValue() As Byte)
        m_bUserData = bValue
        m_iDataInterface = InterfaceNUM.RAW_DATA
    End Sub
    Public Sub setRawValue(ByVal bValue As String)
        ' Separators are only removed, and bytes are then taken two digits at a time from the
        ' joined text, so "A-1B" becomes {&HA1, &H0B}.
        If bValue.IndexOf("-") > 0 Then
            bValue = Replace(bValue, "-", " ")
        End If
        m_bUserData = HexToBytes(bValue)
        m_iDataInterface = InterfaceNUM.RAW_DATA
    End Sub
    ''' <summary>
    ''' Byte 0 becomes the most significant pair of hex digits.
    ''' </summary>
    Private Function Hex2Dec(ByVal num() As Byte) As String
        Return Hex2Dec(Replace(System.BitConverter.ToString(num), "-", ""))
    End Function
    ''' <summary>
    ''' Divides the hex digit string by 10 again and again. Each pass's remainder is the next
    ''' decimal digit, added on the left, and the quotient, without leading zeros, becomes the next
    ''' input. "1234" gives remainder 0 and quotient "1D2", and the result ends as "4660". All zeros
    ''' gives "0".
    ''' </summary>
    Private Function Hex2Dec(ByVal num As String) As String
        Dim dec As String
        Dim i As Integer
        dec = ""
        Dim tmp As String = ""
        Dim j As Integer
        Dim lVal As Long
        Dim x As Integer
        Do While Len(num) > 0
            j = Len(num)
            For i = 0 To j - 1
                lVal = lVal * 16 + Val("&h" & Mid(num, i + 1, 1))
                x = CInt(lVal \ 10)
                lVal = lVal Mod 10
                If Len(tmp) > 0 Or x > 0 Then
                    ' The carry is below 10, so each quotient digit is at most 15 and fits in one
                    ' hex digit.
                    tmp = tmp & Hex(x)
                End If
            Next
            num = tmp
            tmp = ""
            dec = CStr(Chr(lVal + Asc("0"))) & dec
            lVal = 0
        Loop
        Return dec
    End Function


    ''' <summary>
    ''' Reads lCount bits starting at bit lOffset, with bit 0 being the lowest bit of byte 0. Result
    ''' bit i is the i-th bit read. lOffset is moved past the bits read, which is how callers step
    ''' from one field to the next.
    ''' </summary>
    Private Function GetBits(ByRef bData() As Byte, ByRef lOffset As Long, ByVal lCount As Long) As Decimal
        On Error GoTo E1
        Dim lTemp As Long
        Dim lbit As Long
        Dim lbyte As Long
        lbyte = CLng(Int(lOffset / 8))
        lbit = lOffset - lbyte * 8
        Dim dTemp As Decimal
        dTemp = 0
        For lTemp = 0 To lCount - 1
            If (bData(CInt(lbyte)) And 2 ^ lbit) <> 0 Then
                dTemp = dTemp + CDec(2 ^ lTemp)
            End If
            lbit = lbit + 1
            If lbit >= 8 Then
                lbyte = lbyte + 1
                lbit = 0
            End If
        Next
        lOffset = lbyte * 8 + lbit
E0:
        GetBits = dTemp
        Exit Function
E1:
        ' Reading past the end of a non-empty array keeps the bits already gathered and leaves
        ' lOffset at the end of the data. Reading {&HFF} for 12 bits returns 255 with lOffset 8.
        ' Other errors return 0.
        If Err.Number = 9 And lbyte > 0 Then
            lOffset = lbyte * 8 + lbit
        Else
            dTemp = 0
        End If
        Resume E0
    End Function

    ''' <summary>
    ''' Writes the low lCount bits of lValue, least significant first, from bit lOffset, and drops
    ''' higher bits. On an error it stops, and the remaining bits and lOffset are left as they were.
    ''' </summary>
    Private Sub SaveBits(ByRef bData() As Byte, ByRef lOffset As Long, ByVal lValue As Decimal, ByVal lCount As Long)
        On Error GoTo E1
        Dim lbit As Long
        Dim lbyte As Long
        Dim lTemp As Long
        lbyte = CLng(Int(lOffset / 8))
        lbit = lOffset - lbyte * 8
        Dim iTemp As Object
        For lTemp = 0 To lCount - 1
            ' Int rounds down, so the value differs from twice its half exactly when the lowest
            ' bit is 1.
            iTemp = Int(lValue / 2)

            If lValue <> iTemp * 2 Then
                bData(CInt(lbyte)) = CByte(bData(CInt(lbyte)) Or 2 ^ lbit)
            End If
            lValue = iTemp
            lbit = lbit + 1
            If lbit >= 8 Then
                lbyte += 1
                lbit = 0
            End If
        Next
        lOffset = lbyte * 8 + lbit
E0:
        Exit Sub
E1:
        Resume E0
    End Sub

    Private Function Dec2Hex(ByVal num As Decimal) As String
        Return Dec2Hex(CStr(num))
    End Function
    ''' <summary>
    ''' Base conversion the other way: decimal digits are divided by 16 in each pass. The carry is
    ''' below 16, so quotient digits stay below 10. 300 gives remainders C, 2 and 1, which makes
    ''' "12C".
    ''' </summary>
    Private Function Dec2Hex(ByVal num As String) As String
        Dim szHex As String
        Dim i As Integer
        szHex = ""
        Dim tmp As String = ""
        Dim j As Integer
        Dim lVal As Long
        Dim x As Integer
        Do While Len(num) > 0
            j = Len(num)
            For i = 0 To j - 1
                lVal = lVal * 10 + Val(Mid(num, i + 1, 1))
                x = CInt(lVal \ 16)
                lVal = lVal Mod 16
                If Len(tmp) > 0 Or x > 0 Then
                    tmp = tmp & CStr(x)
                End If
            Next
            num = tmp
            tmp = ""
            szHex = Hex(lVal) & szHex
            lVal = 0
        Loop
        Return szHex
    End Function
    Private Function HexToBytes(ByVal szHex As String) As Byte()
        Dim lLen As Long
        Dim lTemp As Long
        Dim bData() As Byte
        szHex = Replace(szHex, " ", CStr(Nothing))
        lLen = Len(szHex)
        If lLen > 0 Then
            ' Rounds up, so an odd digit count gets a last byte made from its final single digit:
            ' "ABC" gives {&HAB, &H0C}.
            ReDim bData(CInt(Int(lLen / 2 + 0.5) - 1))
            For lTemp = 1 To lLen Step 2
                bData(CInt((lTemp - 1) / 2)) = CByte(Val("&H" & Mid(szHex, lTemp, 2)))
            Next
        Else
            ReDim bData(-1)
        End If
        Return bData
    End Function
    Public Sub New(ByRef bData() As Byte)
        m_oEncode = New System.Text.ASCIIEncoding
        ' TK2CodeSize starts at 0, which means auto sizing.
        m_bTK2AutoSize = True
        ' Stores the caller's array itself, so later changes to those bytes are seen here.
        m_bUserData = bData
    End Sub

End Class
