''' <summary>
''' Builds and parses one fingerprint record as a byte buffer: type, action, finger number, a
''' two-byte data size, then the template bytes. Each property setter writes its value straight into
''' FPBuffer at the offset named in FP_INDEX, so the buffer is always the serialized record and
''' callers read it through FPBuffer. FingerSize must be set before FingerDatas copies template
''' bytes, because only FingerSize reallocates the buffer to header plus data. FingerDatas raises
''' the size itself when its array is longer. fillBuffer runs the same setters in header order to
''' load a record from received bytes.
''' </summary>
Public Class FingerprintData

    ''' <summary>
    ''' Starts as the 5-byte header only; FingerSize replaces it with a longer array that keeps
    ''' these first five bytes.
    ''' </summary>
    Private m_bFPBuffer(4) As Byte
    Private m_bType As Byte
    Private m_bAction As Byte
    Private m_bFingerNO As Byte
    Private m_iFingerDataSize As Integer
    Private m_bFingerDatas() As Byte
    ''' <summary>
    ''' Byte offsets inside FPBuffer; FingerData is 5 because the size occupies offsets 3 and 4.
    ''' </summary>
    Private Enum FP_INDEX As Integer
        Type = 0
        Action = 1
        FingerNO = 2
        FingerSize = 3
        FingerData = 5
    End Enum
#Region "Public Value"
    Public Enum FPType As Byte
        FP_TYPE_SF500
        FP_TYPE_SF600
        None_FP_Type = 255
    End Enum

    Public Enum FPAction As Byte
        FPAct_EOB
        FPAct_CARDONLY
        FPAct_CARD_FINGER
        FPAct_ADD_FINGER = &HA0
        FPAct_DELETE_FINGER = &HD0
        FPAct_DELETE_ALL_FINGERs = &HD1
        FPAct_MANAGER_ADD_USER = &HE0
        FPAct_MANAGER_REMOVE_USER = &HE1
        FPAct_CONFIGURE_CARD = &HCF
        None_FP_Action = 255
    End Enum

    Public Enum FPNoNum As Byte
        LEFT_THUMBER
        LEFT_INDEXFINGER
        LEFT_MIDDLEFINGER
        LEFT_RINGFINGER
        LEFT_LITTLEFINGER
        RIGHT_THUMBER
        RIGHT_INDEXFINGER
        RIGHT_MIDDLEFINGER
        RIGHT_RINGFINGER
        RIGHT_LITTLEFINGER
    End Enum
#End Region

#Region "Read Only"
    Public ReadOnly Property FPBuffer() As Byte()
        Get
            Return m_bFPBuffer
        End Get
    End Property
#End Region

#Region "Property"
    Public Property Type() As FPType
        Get
            Return CType(m_bType, FPType)
        End Get
        Set(ByVal value As FPType)
            ' Only the two known types reach the buffer; any other value marks the property as
            ' None_FP_Type but leaves the type byte already in FPBuffer unchanged, which is how
            ' fillBuffer detects bad input.
            Select Case value
                Case FPType.FP_TYPE_SF500, FPType.FP_TYPE_SF600
                    m_bType = value
                    m_bFPBuffer(FP_INDEX.Type) = m_bType
                Case Else
                    m_bType = FPType.None_FP_Type
            End Select
        End Set
    End Property

    Public Property Action() As FPAction
        Get
            Return CType(m_bAction, FPAction)
        End Get
        Set(ByVal value As FPAction)
            ' Same rule as Type: an unlisted value sets None_FP_Action without touching FPBuffer.
            Select Case value
                Case FPAction.FPAct_ADD_FINGER, FPAction.FPAct_CARD_FINGER, FPAction.FPAct_CARDONLY,
                    FPAction.FPAct_DELETE_ALL_FINGERs, FPAction.FPAct_DELETE_FINGER, FPAction.FPAct_EOB,
                    FPAction.FPAct_MANAGER_ADD_USER, FPAction.FPAct_MANAGER_REMOVE_USER, FPAction.FPAct_CONFIGURE_CARD
                    m_bAction = value
                    m_bFPBuffer(FP_INDEX.Action) = m_bAction
                Case Else
                    m_bAction = FPAction.None_FP_Action
            End Select
        End Set
    End Property

    Public Property FingerNO() As FPNoNum
        Get
            Return CType(m_bFingerNO, FPNoNum)
        End Get
        Set(ByVal value As FPNoNum)
            ' No range check, so any byte is stored and read back as an FPNoNum, even outside the
            ' ten named fingers.
            m_bFingerNO = value
            m_bFPBuffer(FP_INDEX.FingerNO) = m_bFingerNO
        End Set
    End Property

    Public Property FingerSize() As Integer
        Get
            Return m_iFingerDataSize
        End Get
        Set(ByVal value As Integer)
            Dim iLength As Integer

            m_iFingerDataSize = value
            ' Only the low two bytes of the Integer, in machine byte order, go into the header, so
            ' a size above 65535 keeps just its low 16 bits there.
            System.Array.Copy(BitConverter.GetBytes(m_iFingerDataSize), 0, m_bFPBuffer, FP_INDEX.FingerSize, 2)

            ' Type 1 + Action 1 + NO. 1 + FingerSize 2 
            iLength = value + FP_INDEX.FingerData - 1

            ' Example: value 10 gives iLength 14, and this VB upper bound makes a 15-byte array, 5
            ' header bytes plus 10 data bytes; only the header is copied over, so earlier template
            ' bytes are dropped.
            Dim bTempBuffer(iLength) As Byte
            System.Array.Copy(m_bFPBuffer, 0, bTempBuffer, 0, FP_INDEX.FingerData)
            m_bFPBuffer = bTempBuffer
        End Set
    End Property

    Public WriteOnly Property FingerDatas() As Byte()
        Set(ByVal bValue() As Byte)
            m_bFingerDatas = bValue
            ' Grows the buffer only when the array is longer than the current size; otherwise
            ' FingerSize bytes are copied, so the array must hold at least that many.
            If m_iFingerDataSize < bValue.Length Then
                FingerSize = bValue.Length()
            End If
            System.Array.Copy(m_bFingerDatas, 0, m_bFPBuffer, FP_INDEX.FingerData, m_iFingerDataSize)
        End Set
    End Property
#End Region

#Region "Sub Methods"

    ''' <summary>
    ''' Returns False at the first unknown type or action and skips the remaining fields; input
    ''' shorter than 4 bytes changes nothing and still returns True.
    ''' </summary>
    Public Function fillBuffer(ByRef bValue As Byte()) As Boolean
        Dim res As Boolean = True
        If bValue.Length >= 4 Then
            ' Setting Type
            Type = CType(bValue(FP_INDEX.Type), FPType)
            If Type = FPType.None_FP_Type Then
                res = False
            End If

            If res Then
                'Setting Action
                Action = CType(bValue(FP_INDEX.Action), FPAction)
                If Action = FPAction.None_FP_Action Then
                    res = False
                End If
            End If

            If res Then
                FingerNO = bValue(FP_INDEX.FingerNO)
                ' Example: bytes 0, &HA0, 1, 3, 0 followed by three template bytes parse as SF500,
                ' add finger, LEFT_INDEXFINGER and size 3, and those three bytes then fill offsets
                ' 5 to 7.
                FingerSize = BitConverter.ToUInt16(bValue, FP_INDEX.FingerSize)
                If FingerSize > 0 Then
                    Dim bData(FingerSize - 1) As Byte
                    System.Array.Copy(bValue, FP_INDEX.FingerData, bData, 0, FingerSize)
                    FingerDatas = bData
                End If
            End If
        End If
        Return res
    End Function
#End Region
End Class
