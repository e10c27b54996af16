''' <summary>
''' Reassembles GNet-Plus packets from a byte stream that arrives in chunks, keeping state between
''' calls to receiveBuffer so one packet can span several buffers. A 0x01 byte opens a packet; while
''' it is open, each further 0x01 also starts a candidate packet in case the open one fails, and
''' when the open packet fills without success its candidates are checked: full ones are accepted or
''' passed through, and the first unfinished one is resumed as the open packet. Successful
''' transfer-function packets are raised through OnGNetPlusEvent, and other successful packets are
''' stored as replies read through ReplyCount and getReplyData. Bytes that no packet uses are handed
''' back to the caller in the buffer, and clearReplyData drops the stored replies and all parse
''' state.
''' </summary>
Public Class GNetPlusBufferReceiver
    Private Enum OnReceivedConstants
        OnReceived_None
        OnReceived_SOH
        OnReceived_STX
    End Enum

    ''' <summary>
    ''' Raised with the Datas of each successful packet whose QueryFunc is the transfer function;
    ''' such packets are not added to the reply list.
    ''' </summary>
    Public Event OnGNetPlusEvent(ByVal bValue() As Byte)
    ''' <summary>
    ''' The caller's package from the constructor; it takes only the first successful reply, until
    ''' clearReplyData resets its bReceived flag.
    ''' </summary>
    Private m_oReplyPackage As GNetPlusPackage
    ''' <summary>
    ''' The packet currently being assembled, kept across calls while iAction is OnReceived_SOH.
    ''' </summary>
    Private m_oPackage As GNetPlusPackage
    ''' <summary>
    ''' Collects the bytes of one call that belong to no accepted packet; they go back to the caller
    ''' at the end of receiveBuffer.
    ''' </summary>
    Private m_oRxBuffer As GNetPlusPackage
    Private m_oReplyPackages() As GNetPlusPackage

    ''' <summary>
    ''' Candidate packets, one per 0x01 seen inside the open packet, kept parallel with
    ''' iTempStartIndex, which holds each candidate's start position.
    ''' </summary>
    Private oTestPackage() As GNetPlusPackage
    ''' <summary>
    ''' Candidates below this index began before the packet now open and are skipped.
    ''' </summary>
    Private iTestLowIndex As Integer
    Private iAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
    ''' <summary>
    ''' Start position of the open packet, counted from the same origin as iTempStartIndex so their
    ''' difference is a byte count within m_oPackage.
    ''' </summary>
    Private iStartIndex As Integer

    Private iTempStartIndex() As Integer
    ''' <summary>
    ''' Running total of the lengths of earlier buffers, added to each index so positions stay
    ''' comparable across calls.
    ''' </summary>
    Private iLastStartIndex As Integer

    Public Sub New(ByRef oReceiver As GNetPlusPackage)
        m_oReplyPackage = oReceiver
        m_oPackage = New GNetPlusPackage
        m_oReplyPackages = New GNetPlusPackage() {}
        oTestPackage = New GNetPlusPackage() {}
        iTempStartIndex = New Integer() {}
    End Sub

    ''' <summary>
    ''' Returns True if at least one packet completed successfully during this call. On return,
    ''' bBuffer is replaced with the bytes that belong to no accepted packet.
    ''' </summary>
    Public Function receiveBuffer(ByRef bBuffer() As Byte) As Boolean
        Dim iCount As Integer
        Dim bSuccess As Boolean
        Dim bReceived As Boolean = False
        Dim iIndex As Integer
        Dim bCopy() As Byte
        Dim iLen As Integer
        Dim iBufferLength As Integer = bBuffer.Length

        m_oRxBuffer = New GNetPlusPackage
        m_oRxBuffer.Clear()

        For iCount = 0 To bBuffer.Length - 1
            Select Case iAction
                Case OnReceivedConstants.OnReceived_None
                    Select Case bBuffer(iCount)
                        Case &H1
                            iAction = OnReceivedConstants.OnReceived_SOH
                            m_oPackage.ClearPackage()
                            ' Candidates from a packet already finished belong to no packet now.
                            oTestPackage = New GNetPlusPackage() {}
                            iTempStartIndex = New Integer() {}
                            iTestLowIndex = 0
                            bSuccess = m_oPackage.GNetPlusAppend(bBuffer(iCount))
                            iStartIndex = iCount + iLastStartIndex
                        Case &H2
                            m_oRxBuffer.Append(bBuffer(iCount))
                        Case Else
                            m_oRxBuffer.Append(bBuffer(iCount))
                    End Select
                Case OnReceivedConstants.OnReceived_SOH
                    ' A nested 0x01 opens a new candidate and records its position; the loop below
                    ' then appends this same byte to it, so the candidate begins with its own
                    ' 0x01.
                    If bBuffer(iCount) = &H1 Then
                        ReDim Preserve oTestPackage(oTestPackage.Length)
                        ReDim Preserve iTempStartIndex(iTempStartIndex.Length)
                        oTestPackage(oTestPackage.Length - 1) = New GNetPlusPackage
                        iTempStartIndex(iTempStartIndex.Length - 1) = iCount + iLastStartIndex
                    End If
                    bSuccess = m_oPackage.GNetPlusAppend(bBuffer(iCount))
                    If Not bSuccess Then
                        For iIndex = iTestLowIndex To oTestPackage.Length - 1
                            If Not oTestPackage(iIndex).IsFullSize Then
                                ' A candidate's own check waits until the open packet is full;
                                ' it is not the open packet's success.
                                oTestPackage(iIndex).GNetPlusAppend(bBuffer(iCount))
                                If oTestPackage(iIndex).IsFullSize Then
                                    ' Tag holds the highest candidate index that exists now; every
                                    ' candidate above this one's own index started inside it. With
                                    ' candidates 0 to 2 open when candidate 0 fills, its Tag is
                                    ' "2".
                                    oTestPackage(iIndex).Tag = CStr(oTestPackage.Length - 1)
                                End If
                            End If
                        Next
                    End If
                    If bSuccess Then
                        If m_oPackage.QueryFunc = gnppcQueryFuncCommand.gnpp_FuncTransfer Then
                            RaiseEvent OnGNetPlusEvent(m_oPackage.Datas)
                        Else
                            ' Only the first reply is copied into the caller's package; every
                            ' successful reply is also appended to m_oReplyPackages.
                            If Not m_oReplyPackage.bReceived Then
                                m_oReplyPackage.GNetPlusFill(m_oPackage.getBuffer, False)
                                m_oReplyPackage.bCheckSum = True
                                m_oReplyPackage.bReceived = True
                            End If
                            ReDim Preserve m_oReplyPackages(m_oReplyPackages.Length)
                            m_oReplyPackages(m_oReplyPackages.Length - 1) = New GNetPlusPackage
                            m_oReplyPackages(m_oReplyPackages.Length - 1).GNetPlusFill(m_oPackage.getBuffer, False)
                            m_oReplyPackages(m_oReplyPackages.Length - 1).bCheckSum = True
                            m_oReplyPackages(m_oReplyPackages.Length - 1).bReceived = True
                        End If
                        bReceived = True
                    End If
                    ' A full packet that did not succeed hands over to its candidates, taken in
                    ' the order they were opened.
                    If m_oPackage.IsFullSize Then
                        iAction = OnReceivedConstants.OnReceived_None
                        If Not bSuccess Then
                            For iIndex = iTestLowIndex To oTestPackage.Length - 1
                                If iIndex = iTestLowIndex Then
                                    ' Bytes of the failed packet ahead of the first candidate are
                                    ' passed through. For an open packet starting at 8 in a
                                    ' 10-byte buffer and a nested 0x01 at index 2 of the next
                                    ' buffer: 12 - 8 = 4 bytes are copied.
                                    iLen = iTempStartIndex(iIndex) - iStartIndex
                                    ReDim bCopy(iLen - 1)
                                    Array.Copy( _
                                        m_oPackage.Buffer, _
                                        bCopy, _
                                        iLen)
                                    m_oRxBuffer.Append(bCopy)
                                End If
                                If oTestPackage(iIndex).IsFullSize Then
                                    bSuccess = oTestPackage(iIndex).GNetPlusFill(oTestPackage(iIndex).getBuffer, False)
                                    If bSuccess Then
                                        If Not m_oReplyPackage.bReceived Then
                                            m_oReplyPackage.GNetPlusFill(oTestPackage(iIndex).getBuffer, False)
                                            m_oReplyPackage.bCheckSum = True
                                            m_oReplyPackage.bReceived = True
                                        End If
                                        ReDim Preserve m_oReplyPackages(m_oReplyPackages.Length)
                                        m_oReplyPackages(m_oReplyPackages.Length - 1) = New GNetPlusPackage
                                        m_oReplyPackages(m_oReplyPackages.Length - 1).GNetPlusFill(oTestPackage(iIndex).getBuffer, False)
                                        m_oReplyPackages(m_oReplyPackages.Length - 1).bCheckSum = True
                                        m_oReplyPackages(m_oReplyPackages.Length - 1).bReceived = True
                                        bReceived = True
                                        ' Jumps past the candidates that began inside the accepted
                                        ' one; the loop's Next then moves on to the first
                                        ' candidate opened after it.
                                        iIndex = CInt(oTestPackage(iIndex).Tag)
                                    Else
                                        m_oRxBuffer.Append(oTestPackage(iIndex).getBuffer)
                                    End If
                                Else
                                    ' An unfinished candidate becomes the open packet with its
                                    ' bytes and start position; candidates up to its own index no
                                    ' longer count.
                                    iAction = OnReceivedConstants.OnReceived_SOH
                                    m_oPackage.ClearPackage()
                                    m_oPackage.Append(oTestPackage(iIndex).getBuffer)
                                    iStartIndex = iTempStartIndex(iIndex)
                                    iTestLowIndex = iIndex + 1
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Case OnReceivedConstants.OnReceived_STX
                    Select Case bBuffer(iCount)
                        Case &H1
                            iAction = OnReceivedConstants.OnReceived_SOH
                            m_oPackage.ClearPackage()
                            iStartIndex = iCount + iLastStartIndex
                            bSuccess = m_oPackage.GNetPlusAppend(bBuffer(iCount))
                        Case Else
                            m_oRxBuffer.Append(bBuffer(iCount))
                    End Select
            End Select
        Next

        ' The caller's array is dropped and replaced by whatever CopyTo places into it from the
        ' pass-through bytes.
        bBuffer = Nothing
        m_oRxBuffer.CopyTo(bBuffer)
        m_oRxBuffer = Nothing
        If iAction = OnReceivedConstants.OnReceived_None Then
        Else
            ' Positions in the next call follow on from this buffer's, so a nested start there is
            ' measured from the same origin as the open packet's start.
            iLastStartIndex = iLastStartIndex + iBufferLength
            Debug.WriteLine("Received No Finish")
        End If
        ' Assigning to the function name sets the return value, since Visual Basic names are not
        ' case-sensitive.
        ReceiveBuffer = bReceived
    End Function

    Public ReadOnly Property ReplyCount() As Integer
        Get
            Return m_oReplyPackages.Length
        End Get
    End Property
    ''' <summary>
    ''' Resets both the stored replies and the state of any packet still open, so data from before
    ''' the call cannot finish a packet afterwards.
    ''' </summary>
    Public Sub clearReplyData()
        m_oReplyPackages = New GNetPlusPackage() {}
        oTestPackage = New GNetPlusPackage() {}
        iTempStartIndex = New Integer() {}
        iStartIndex = 0
        iTestLowIndex = 0
        iLastStartIndex = 0
        m_oPackage.ClearPackage()
        m_oReplyPackage.bReceived = False
        iAction = OnReceivedConstants.OnReceived_None
    End Sub
    ''' <summary>
    ''' Returns Nothing for an index outside 0 to ReplyCount - 1 instead of throwing.
    ''' </summary>
    Public Function getReplyData(ByVal Index As Integer) As GNetPlusPackage
        getReplyData = Nothing
        If Index >= 0 And Index < m_oReplyPackages.Length Then
            getReplyData = m_oReplyPackages(Index)
        End If
    End Function
End Class
