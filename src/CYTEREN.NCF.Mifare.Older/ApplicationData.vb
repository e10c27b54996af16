' Packs a card holder's surname, given name, sex code and a block of user bytes into one
' application byte buffer, and parses such a buffer back into those fields. Each property setter
' stores its field and calls createBuffer, which re-encodes all four fields from scratch. Setting
' Buffer runs saveData, which walks the records and updates the fields. UserDataEx shares the user
' bytes with an InterfaceConverter for format conversion.
Imports System.Text

Public Class ApplicationData

    Public Enum APP_INDEX As Byte
        Surname = 0
        Given_Name = 1
        Sex = 2
        UserData = 3
    End Enum

    Public Enum SEX_ENUM As Byte
        None = 0
        Male = 1
        Female = 2
    End Enum

    ''' <summary>
    ''' Records sit back to back: a header byte, the field bytes, then a zero byte; the header's top
    ''' two bits hold the APP_INDEX and its low six bits the field length plus one.
    ''' </summary>
    Private m_bAPPBuffer() As Byte
    Private m_szSurname As String
    Private m_bSurname() As Byte
    Private m_szGivenName As String
    Private m_bGivenName() As Byte
    Private m_bSex As Byte
    Private m_bUserData() As Byte
    Private m_oEncode As New ASCIIEncoding

    Public Property Buffer() As Byte()
        Get
            Buffer = m_bAPPBuffer
        End Get
        Set(ByVal Value As Byte())
            m_bAPPBuffer = Value
            saveData()
        End Set
    End Property

    Private Sub createBuffer()
        Dim i As Integer
        Dim bBuf() As Byte = Nothing
        Dim bTmp() As Byte
        Dim iIndex As APP_INDEX
        Dim iLen As Integer

        ReDim bBuf(-1)
        ReDim bTmp(-1)

        '再取得Surname
        If m_szSurname = ("") Then
            ' Also reached for Nothing, since VB string comparison treats Nothing as empty; an
            ' empty array means no record is written.
            ReDim m_bSurname(-1)
        Else
            m_bSurname = m_oEncode.GetBytes(m_szSurname)
        End If

        If m_szGivenName = ("") Then
            ReDim m_bGivenName(-1)
        Else
            m_bGivenName = m_oEncode.GetBytes(m_szGivenName)
        End If

        bTmp = m_bSurname

        For i = 0 To 3
            ' Index runs 3, 0, 1, 2, so records go out as UserData, Surname, Given_Name, Sex.
            iIndex = CType(((3 + i) Mod 4), APP_INDEX)

            Select Case iIndex
                Case APP_INDEX.Surname
                    bTmp = m_bSurname

                Case APP_INDEX.Given_Name
                    bTmp = m_bGivenName

                Case APP_INDEX.Sex
                    ' Sex is always one byte, so its record is written even for None.
                    ReDim bTmp(0)
                    bTmp(0) = m_bSex

                Case APP_INDEX.UserData
                    bTmp = m_bUserData

            End Select

            If bTmp IsNot Nothing AndAlso bTmp.Length > 0 Then
                iLen = bBuf.Length
                ' Grows by data length plus two bytes: header, data, and a last byte left zero as
                ' the terminator saveData searches for. Example: surname "LI" appends 03 'L' 'I'
                ' 00; Sex Male appends 82 01 00.
                ReDim Preserve bBuf(iLen + bTmp.Length + 1)
                bBuf(iLen) = CByte(((iIndex * &H40) And &HC0) + (bTmp.Length + 1))
                Array.Copy(bTmp, 0, bBuf, iLen + 1, bTmp.Length)
            End If
        Next

        m_bAPPBuffer = bBuf
    End Sub

    ''' <summary>
    ''' Reads records until a header with length zero; a record ends at the first zero byte at or
    ''' after header + length. Fields with no record keep their previous values.
    ''' </summary>
    Private Sub saveData()
        Dim i As Integer
        Dim bBuf() As Byte
        Dim iIndex As APP_INDEX
        Dim iSize As Integer
        Dim iEnd As Integer
        Dim iNext As Integer

        If m_bAPPBuffer.Length > 0 Then
            For i = 0 To m_bAPPBuffer.Length - 1
                iSize = (m_bAPPBuffer(i) And &H3F)
                iIndex = CByte((m_bAPPBuffer(i) And &HC0) / &H40)

                If iSize = 0 Then
                    Exit For
                End If

                ' If no zero byte follows, nothing is stored and the next byte is read as a
                ' header.
                For iEnd = i + iSize To m_bAPPBuffer.Length - 1
                    If m_bAPPBuffer(iEnd) = 0 Then
                        iSize = iEnd - i
                        iNext = i + iSize

                        If iSize > 1 Then
                            ReDim bBuf(iSize - 2)
                            Array.Copy(m_bAPPBuffer, i + 1, bBuf, 0, iSize - 1)

                            Select Case iIndex
                                Case APP_INDEX.UserData
                                    m_bUserData = bBuf

                                Case APP_INDEX.Surname
                                    m_szSurname = m_oEncode.GetString(bBuf)

                                Case APP_INDEX.Given_Name
                                    m_szGivenName = m_oEncode.GetString(bBuf)

                                Case APP_INDEX.Sex
                                    m_bSex = bBuf(0)

                            End Select
                        End If

                        ' Moves i to the terminator; Next then steps to the following header.
                        ' Example: header 82 at 4 gives terminator 6, next header 7.
                        i = iNext
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    Private m_oUserData As InterfaceConverter
    Public Property UserDataEx() As InterfaceConverter
        Get
            ' Refreshes the converter with the current user bytes before handing it out.
            m_oUserData.Buffer = m_bUserData
            UserDataEx = m_oUserData
        End Get
        Set(ByVal Value As InterfaceConverter)
            m_oUserData = Value
            ' Goes through UserData so the application buffer is rebuilt.
            UserData = Value.Buffer
        End Set
    End Property

    Public Property UserData() As Byte()
        Get
            UserData = m_bUserData
        End Get
        Set(ByVal Value As Byte())
            m_bUserData = Value
            createBuffer()
        End Set
    End Property

    Public Overloads Property Surname() As String
        Get
            Surname = m_szSurname
        End Get
        Set(ByVal Value As String)
            m_szSurname = Value
            createBuffer()
        End Set
    End Property

    Public Overloads Property GivenName() As String
        Get
            GivenName = m_szGivenName
        End Get
        Set(ByVal Value As String)
            m_szGivenName = Value
            createBuffer()
        End Set
    End Property

    Public Overloads Property Sex() As SEX_ENUM
        Get
            Sex = m_bSex
        End Get
        Set(ByVal Value As SEX_ENUM)
            m_bSex = Value
            createBuffer()
        End Set
    End Property

    Public Sub New()
        ' m_bUserData is still Nothing here; the converter gets data when UserDataEx is read.
        m_oUserData = New InterfaceConverter(m_bUserData)
    End Sub
End Class
