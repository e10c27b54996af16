''' <summary>
''' Keeps a card holder's surname, given name, sex code and user data bytes, and packs them into one
''' byte buffer of tagged fields. Each property setter stores its value and calls createBuffer,
''' which re-encodes all four fields into a new buffer. Setting Buffer runs saveData instead, which
''' parses the bytes back into the fields and keeps the buffer exactly as given. Each field is a
''' header byte followed by its data and a zero byte. The header's top two bits hold the APP_INDEX
''' tag and its low six bits hold the data length plus one. User data can also be read and written
''' through an InterfaceConverter that the class keeps.
''' </summary>
<DebuggerNonUserCode()> _
Public Class ApplicationData
    ''' <summary>
    ''' These values are the tags stored in the top two bits of a header byte, so only tags 0 to 3
    ''' can be represented.
    ''' </summary>
    Public Enum APP_INDEX As Byte
        Surname = 0
        Given_Name
        Sex
        UserData

    End Enum
    Public Enum SEX_ENUM As Byte
        None = 0
        Male
        Female
    End Enum

    Private m_bAPPBuffer() As Byte
    Private m_szSurname As String
    Private m_bSurname() As Byte
    Private m_szGivenName As String
    Private m_bGivenName() As Byte
    ''' <summary>
    ''' Holds the raw byte, so a value read from a buffer is kept even when it is not a SEX_ENUM
    ''' member.
    ''' </summary>
    Private m_bSex As Byte
    Private m_bUserData() As Byte
    Private m_oEncode As System.Text.ASCIIEncoding
    ''' <summary>
    ''' UserDataEx hands out this same converter and overwrites its Buffer from m_bUserData on each
    ''' read.
    ''' </summary>
    Private m_oUserData As InterfaceConverter
    Public Property Buffer() As Byte()
        Get
            Return m_bAPPBuffer
        End Get
        Set(ByVal value As Byte())
            m_bAPPBuffer = value
            saveData()
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds the whole buffer from the current fields. For example, Surname "AB" with Sex Male
    ''' and no other data gives 03 41 42 00 82 01 00.
    ''' </summary>
    Private Sub createBuffer()
        Dim bBuffer() As Byte = Nothing
        Dim bTemp() As Byte
        ReDim bBuffer(-1)
        ReDim bTemp(-1)

        Dim eIndex As APP_INDEX
        Dim lTemp As Integer
        Dim lBufferSize As Integer
        ' A Nothing or empty string gives an empty array, so that field is left out of the buffer.
        If m_szSurname = "" Then
            ReDim m_bSurname(-1)
        Else
            m_bSurname = m_oEncode.GetBytes(m_szSurname)
        End If
        If m_szGivenName = "" Then
            ReDim m_bGivenName(-1)
        Else
            m_bGivenName = m_oEncode.GetBytes(m_szGivenName)
        End If

        bTemp = m_bSurname
        For lTemp = 0 To 3
            ' As lTemp runs from 0 to 3, the index runs 3, 0, 1, 2, so fields are written in the
            ' order UserData, Surname, Given_Name, Sex.
            eIndex = CType((3 + lTemp) Mod 4, APP_INDEX)
            Select Case CByte(eIndex)
                Case APP_INDEX.Surname
                    bTemp = m_bSurname
                Case APP_INDEX.Given_Name
                    bTemp = m_bGivenName
                Case APP_INDEX.Sex
                    ' Sex is always one byte long, so its field is written even when it is None.
                    ReDim bTemp(0)
                    bTemp(0) = m_bSex
                Case APP_INDEX.UserData
                    bTemp = m_bUserData
            End Select
            If bTemp IsNot Nothing AndAlso bTemp.Length > 0 Then
                lBufferSize = bBuffer.Length
                ' The new upper bound makes the array grow by data length plus two: one header
                ' byte and one trailing byte that stays 0 and ends the field.
                ReDim Preserve bBuffer(lBufferSize + bTemp.Length + 1)
                ' The count includes the header byte, so Sex gives 2 and the header is 2*64+2 =
                ' &H82. Six bits hold counts up to 63.
                bBuffer(lBufferSize) = CByte(((eIndex * 64) And &HC0) + CByte(bTemp.Length + 1))
                System.Array.Copy(bTemp, 0, bBuffer, lBufferSize + 1, bTemp.Length)
            End If
        Next
        m_bAPPBuffer = bBuffer
    End Sub
    ''' <summary>
    ''' Reads fields until a header with a zero count appears, so zero padding after the last field
    ''' is ignored.
    ''' </summary>
    Private Sub saveData()

        Dim lCount As Integer
        Dim lLen As Integer
        Dim lEnd As Integer
        Dim eIndex As APP_INDEX
        Dim lTemp As Integer
        Dim bTemp() As Byte

        If m_bAPPBuffer.Length > 0 Then
            For lCount = 0 To m_bAPPBuffer.Length - 1
                lLen = CInt(m_bAPPBuffer(lCount) And &H3F)
                eIndex = CByte((m_bAPPBuffer(lCount) And &HC0) / 64)
                If lLen = 0 Then
                    Exit Sub
                End If
                ' The search starts at the declared end and the field ends at the next zero byte.
                ' For 82 00 00 the search finds the terminator, and the data is {00} (Sex None)
                ' rather than an empty field.
                For lTemp = lCount + lLen To m_bAPPBuffer.Length - 1
                    If m_bAPPBuffer(lTemp) = 0 Then
                        ' Processing data
                        lLen = lTemp - lCount
                        lEnd = lCount + lLen
                        ' A field with no data bytes is skipped, and any field missing from the
                        ' buffer keeps its previous value.
                        If lLen > 1 Then
                            ReDim bTemp(lLen - 2)
                            System.Array.Copy(m_bAPPBuffer, lCount + 1, bTemp, 0, lLen - 1)
                            Select Case CByte(eIndex)
                                Case APP_INDEX.UserData
                                    m_bUserData = bTemp
                                Case APP_INDEX.Surname
                                    m_szSurname = m_oEncode.GetString(bTemp)
                                Case APP_INDEX.Given_Name
                                    m_szGivenName = m_oEncode.GetString(bTemp)
                                Case APP_INDEX.Sex
                                    m_bSex = bTemp(0)
                            End Select
                        End If
                        ' Points at the terminator, so the outer Next moves on to the following
                        ' header byte.
                        lCount = lEnd
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub
    Public Property UserDataEx() As InterfaceConverter
        Get
            m_oUserData.Buffer = m_bUserData
            Return m_oUserData
        End Get
        Set(ByVal Value As InterfaceConverter)
            m_oUserData = Value
            ' Goes through UserData so the buffer is re-encoded. Changes made to the converter's
            ' bytes reach this object only through this setter.
            UserData = Value.Buffer
        End Set
    End Property
    Public Property UserData() As Byte()
        Get
            Return m_bUserData
        End Get
        Set(ByVal Value As Byte())
            m_bUserData = Value
            createBuffer()
        End Set
    End Property
    Public Property Surname() As String
        Get
            Return m_szSurname
        End Get
        Set(ByVal Value As String)
            m_szSurname = Value
            createBuffer()
        End Set
    End Property
    Public Property GivenName() As String
        Get
            Return m_szGivenName
        End Get
        Set(ByVal Value As String)
            m_szGivenName = Value
            createBuffer()
        End Set
    End Property
    Public Property Sex() As SEX_ENUM
        Get
            Return CType(m_bSex, SEX_ENUM)
        End Get
        Set(ByVal Value As SEX_ENUM)
            m_bSex = CByte(Value)
            createBuffer()
        End Set
    End Property
    Public Sub New()
        m_oEncode = New System.Text.ASCIIEncoding
        ' m_bUserData is still Nothing here, so the converter starts with no bytes.
        m_oUserData = New InterfaceConverter(m_bUserData)
    End Sub
End Class
