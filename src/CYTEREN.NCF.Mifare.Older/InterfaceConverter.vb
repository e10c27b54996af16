' Holds a card's user data bytes and converts them to and from four forms: Wiegand fields packed
' least significant bit first, a track 2 number stored as a little-endian binary integer, raw hex,
' and ASCII text. Each set method writes m_bUserData and records the matching DataInterface;
' getString formats the bytes by DataInterface, while each get method reads its own form
' regardless of it. Wiegand field widths come from setWGSetting and are needed before packing or
' unpacking. Decimal and hex are converted as digit strings by long division, so track 2 byte
' strings of any length can be shown in decimal.
Imports System.Text

Public Class InterfaceConverter

    Enum InterfaceNUM
        Wiegand 'Wiegand Interface
        ABA_TK2         'ABA track ® 2 Interface
        RAW_DATA
        ASCII_CODE
    End Enum

    Private m_bUserData() As Byte


    Private m_iDataInterface As InterfaceNUM

    ''' <summary>
    ''' Bit widths of the user, site and system Wiegand fields, which follow each other in that
    ''' order.
    ''' </summary>
    Private m_iWGUserBit As Decimal
    Private m_iWGSiteBit As Decimal
    Private m_iWGSysBit As Decimal

    ''' <summary>
    ''' Digits kept by track 2 output; in auto mode it is overwritten with the length of the last
    ''' converted number.
    ''' </summary>
    Private m_iTK2CodeSize As Integer
    Private m_bTK2AutoSize As Boolean

    Private m_oEncode As New ASCIIEncoding

    Public Property Buffer() As Byte()
        Get
            Buffer = m_bUserData
        End Get
        Set(ByVal Value As Byte())
            m_bUserData = Value
        End Set
    End Property

    Public Property DataInterface() As InterfaceNUM
        Get
            DataInterface = m_iDataInterface
        End Get
        Set(ByVal iInterface As InterfaceNUM)
            m_iDataInterface = iInterface
        End Set
    End Property

    Public Sub setWGSetting(ByVal iUserBit As Integer, ByVal iSiteBit As Integer, ByVal iSysBit As Integer)
        m_iWGUserBit = iUserBit
        m_iWGSiteBit = iSiteBit
        m_iWGSysBit = iSysBit
    End Sub

    Public Sub getWGSetting(ByRef iUserBit As Integer, ByRef iSiteBit As Integer, ByRef iSysBit As Integer)
        iUserBit = m_iWGUserBit
        iSiteBit = m_iWGSiteBit
        iSysBit = m_iWGSysBit
    End Sub

    Public Property TK2CodeSize() As Integer
        Get
            TK2CodeSize = m_iTK2CodeSize
        End Get
        Set(ByVal iSize As Integer)
            ' Zero or negative switches to auto sizing and leaves the stored size in place.
            If iSize > 0 Then
                m_iTK2CodeSize = iSize
                m_bTK2AutoSize = False
            Else
                m_bTK2AutoSize = True
            End If
        End Set
    End Property

    Public Function getString() As String
        Dim szData As String
        Dim iBufLen As Integer

        Dim iStart As Integer

        szData = ("")

        Select Case m_iDataInterface
            Case InterfaceNUM.Wiegand
                iStart = 0
                ' In bits, as iStart is; a converter without data gives "".
                iBufLen = If(m_bUserData Is Nothing, 0, m_bUserData.Length * 8)

                If iBufLen > 0 Then
                    ' Fields are read in turn from a running bit offset. Example: widths 16, 8, 0
                    ' and bytes 34 12 05 give user 4660 and site 5; all 24 bits are then used, so
                    ' the system field is left out and the result is "4660-5".
                    szData = CStr(GetBits(m_bUserData, iStart, m_iWGUserBit))

                    If iBufLen > iStart Then
                        szData += "-" + CStr(GetBits(m_bUserData, iStart, m_iWGSiteBit))
                    End If

                    If iBufLen > iStart Then
                        szData += "-" + CStr(GetBits(m_bUserData, iStart, m_iWGSysBit))
                    End If
                End If

            Case InterfaceNUM.ABA_TK2
                ' Stored least significant byte first, as getTk2Value reads it.
                Dim bTmp() As Byte = CType(m_bUserData.Clone(), Byte())
                Array.Reverse(bTmp)
                szData = Hex2Dec(bTmp)
                If m_bTK2AutoSize = True Then
                    m_iTK2CodeSize = szData.Length
                Else
                    ' Right keeps the last digits without padding: "300" with a code size of 2
                    ' gives "00", with 5 stays "300".
                    szData = Right(szData, m_iTK2CodeSize)
                End If

            Case InterfaceNUM.RAW_DATA
                ' Upper-case hex pairs with the dashes removed, e.g. bytes 01 2C give "012C".
                szData = Replace(BitConverter.ToString(m_bUserData), "-", "")

            Case InterfaceNUM.ASCII_CODE
                getAsciiValue(szData)

        End Select

        getString = szData
    End Function

    Public Sub getWiegandValue(ByRef iUserValue As Decimal, _
                                Optional ByRef iSiteValue As Decimal = 0, _
                                Optional ByRef iSysValue As Decimal = 0)
        Dim iBufLen As Integer
        Dim iStart As Integer

        iUserValue = 0
        iSiteValue = 0
        iSysValue = 0

        iStart = 0
        ' In bits, as iStart is: the site and system fields are read while bits are left.
        iBufLen = m_bUserData.Length * 8

        If iBufLen > 0 Then
            iUserValue = GetBits(m_bUserData, iStart, m_iWGUserBit)

            If iBufLen > iStart Then
                iSiteValue = GetBits(m_bUserData, iStart, m_iWGSiteBit)
            End If

            If iBufLen > iStart Then
                iSysValue = GetBits(m_bUserData, iStart, m_iWGSysBit)
            End If
        End If
    End Sub

    Public Sub setWiegandValue(ByVal iUserValue As Decimal, _
                                Optional ByVal iSiteValue As Decimal = 0, _
                                Optional ByVal iSysValue As Decimal = 0)
        Dim iStart As Integer

        ' 48 zeroed bytes (384 bits) for SaveBits to OR the fields into, since it only sets bits.
        ReDim m_bUserData(47)

        iStart = 0

        SaveBits(m_bUserData, iStart, iUserValue, m_iWGUserBit)
        SaveBits(m_bUserData, iStart, iSiteValue, m_iWGSiteBit)
        SaveBits(m_bUserData, iStart, iSysValue, m_iWGSysBit)
        ' Trims to whole bytes covering the bits written: iStart/8 - 0.6 rounds to the byte count
        ' minus one, e.g. 26 bits gives 2.65, upper bound 3, four bytes; 24 bits gives 2.4, three
        ' bytes.
        ReDim Preserve m_bUserData(iStart / 8 - 0.6)

        m_iDataInterface = InterfaceNUM.Wiegand
    End Sub

    Public Sub getTk2Value(ByRef iTK2Value As Decimal)
        Dim szTmp As String
        Dim bTmp() As Byte

        bTmp = CType(m_bUserData.Clone(), Byte())
        Array.Reverse(bTmp)

        szTmp = Hex2Dec(bTmp)
        If m_bTK2AutoSize = True Then
            m_iTK2CodeSize = szTmp.Length
        Else
            szTmp = Right(szTmp, m_iTK2CodeSize)
        End If
        ' The digit string is converted to Decimal on assignment.
        iTK2Value = szTmp
    End Sub

    Public Sub setTk2Value(ByVal iTK2Value As Decimal)
        Dim bTmp() As Byte

        Dim szHex As String = Dec2Hex(iTK2Value)
        ' An odd digit count is padded to whole bytes: 300 is hex 12C, read as 012C.
        bTmp = HexToBytes(New String("0"c, Len(szHex) Mod 2) & szHex)
        ' Least significant byte first, as getString and getTk2Value expect: 300 becomes 2C 01.
        Array.Reverse(bTmp)
        m_bUserData = bTmp

        m_iDataInterface = InterfaceNUM.ABA_TK2
    End Sub

    Public Sub getAsciiValue(ByRef szValue As String)
        ' ASCIIEncoding decodes bytes above 127 as '?'.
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
        ' Dashes, as in BitConverter.ToString output, become spaces, which HexToBytes strips.
        If bValue.IndexOf("-") > 0 Then
            bValue = Replace(bValue, "-", " ")
        End If
        m_bUserData = HexToBytes(bValue)
        m_iDataInterface = InterfaceNUM.RAW_DATA
    End Sub

    Private Function Hex2Dec(ByVal num As Byte()) As String
        Return Hex2Dec(Replace(BitConverter.ToString(num), "-", ""))
    End Function

    ''' <summary>
    ''' Repeatedly divides the hex digit string by 10: each pass carries the remainder through the
    ''' digits, collects the quotient digits without leading zeros as the next number, and prepends
    ''' the final remainder as a decimal digit. Example "12C": quotients 1E then 3, remainders 0, 0,
    ''' 3, giving "300". Empty input gives "".
    ''' </summary>
    Private Function Hex2Dec(ByVal num As String) As String
        Dim i As Integer
        Dim szDec As String = ""
        Dim iLen As Integer
        Dim szTmp As String = ""
        Dim lResult As Long

        Do While Len(num) > 0
            iLen = Len(num)
            For i = 0 To iLen - 1
                lResult = (lResult * 16) + Val("&h" + Mid(num, i + 1, 1))
                If Len(szTmp) > 0 Or Int(lResult / 10) > 0 Then
                    szTmp += Hex(Int(lResult / 10))
                End If
                lResult = lResult Mod 10
            Next
            num = szTmp
            szTmp = ""
            szDec = Chr(lResult + 48) + szDec
            lResult = 0
        Loop
        Return szDec
    End Function

    ''' <summary>
    ''' Reads lCount bits from bit lOffset, bit 0 of each byte first, into a value whose bit i is
    ''' the i-th bit read, and advances lOffset past them.
    ''' </summary>
    Private Function GetBits(ByRef bData() As Byte, ByRef lOffset As Long, ByVal lCount As Long) As Decimal
        On Error GoTo EndFunction

        Dim i As Long

        Dim bOutByte As Long

        Dim bOutBit As Long

        bOutByte = Int(lOffset / 8)
        bOutBit = lOffset Mod 8

        GetBits = 0
        For i = 0 To lCount - 1
            If (bData(bOutByte) And 2 ^ bOutBit) Then
                GetBits += (2 ^ i)
            End If

            bOutBit += 1
            If bOutBit >= 8 Then
                bOutByte += 1
                bOutBit = 0
            End If
        Next

        lOffset = bOutByte * 8 + bOutBit

ExitFunction:
        Exit Function

EndFunction:
        ' Reading past the array end raises error 9; past the first byte the bits read so far are
        ' kept and lOffset moves beyond the last bit, so callers' bits-left checks skip later
        ' fields; otherwise the result is 0.
        If Err.Number = 9 And bOutByte > 0 Then lOffset = bOutByte * 8 + bOutBit Else GetBits = 0
        Resume ExitFunction
    End Function

    ''' <summary>
    ''' Writes the low lCount bits of lValue, least significant first, from bit lOffset by ORing
    ''' into bData, and advances lOffset; higher bits of lValue are dropped. Example: 4660 in 16
    ''' bits sets bytes 34 12. Any error ends the call without moving lOffset.
    ''' </summary>
    Private Sub SaveBits(ByRef bData() As Byte, ByRef lOffset As Long, ByVal lValue As Decimal, ByVal lCount As Long)
        On Error GoTo SaveBitsErr

        Dim i As Long

        Dim bOutByte As Long, bOutBit As Long, tmpVal As Object

        bOutByte = Int(lOffset / 8)
        bOutBit = lOffset Mod 8

        For i = 0 To lCount - 1
            tmpVal = Int(lValue / 2)

            If (lValue <> tmpVal * 2) Then bData(bOutByte) = bData(bOutByte) Or 2 ^ bOutBit

            lValue = tmpVal
            bOutBit += 1

            If bOutBit >= 8 Then
                bOutByte += 1
                bOutBit = 0
            End If
        Next
        lOffset = bOutByte * 8 + bOutBit

SaveBitsOk:
        Exit Sub

SaveBitsErr:
        Resume SaveBitsOk
    End Sub

    Private Function Dec2Hex(ByVal num As Decimal) As String
        Return Dec2Hex(CStr(num))
    End Function

    ''' <summary>
    ''' Hex2Dec's long division in reverse: the decimal digits are divided by 16 per pass and each
    ''' remainder is prepended as a hex digit. Example "300": quotient 18 remainder C, then 1
    ''' remainder 2, then remainder 1, giving "12C".
    ''' </summary>
    Private Function Dec2Hex(ByVal num As String) As String
        Dim i As Integer
        Dim szHex As String = ""
        Dim iLen As Integer
        Dim szTmp As String = ""
        Dim lResult As Long

        Do While Len(num) > 0
            iLen = Len(num)
            For i = 0 To iLen - 1
                lResult = (lResult * 10) + Val(Mid(num, i + 1, 1))
                If Len(szTmp) > 0 Or Int(lResult / 16) > 0 Then
                    szTmp += CStr(Int(lResult / 16))
                End If
                lResult = lResult Mod 16
            Next
            num = szTmp
            szTmp = ""
            szHex = Hex(lResult) + szHex
            lResult = 0
        Loop
        Return szHex
    End Function

    Private Function HexToBytes(ByVal szHex As String) As Byte()
        Dim bAry() As Byte
        Dim iStart As Long
        Dim iLenHex As Long

        szHex = Replace(szHex, " ", Nothing)
        iLenHex = Len(szHex)

        If iLenHex > 0 Then
            ' Ceiling of half the digit count; an odd final digit becomes a byte on its own, so
            ' "12C" gives 12 0C.
            ReDim bAry(Int((iLenHex / 2) + 0.5) - 1)
            For iStart = 1 To iLenHex Step 2
                bAry((iStart - 1) / 2) = Val("&H" + Mid(szHex, iStart, 2))
            Next
        Else
            ReDim bAry(-1)
        End If

        HexToBytes = bAry
    End Function

    Public Sub New(ByRef bData() As Byte)
        ' TK2CodeSize starts at 0, which means auto sizing.
        m_bTK2AutoSize = True
        ' Keeps the caller's array itself; VB array assignment copies only the reference.
        m_bUserData = bData
    End Sub
End Class
