' Holds a list of result values with a success flag, and lets callers fire result and notification
' events through it. Values sit in one Collection, read or written by zero-based position or by
' string key. Accessor errors are printed to the debug output and swallowed, so a failed read
' gives Nothing and a failed write changes nothing.
Option Strict Off
Option Explicit On

Friend Class clsResult
    
    ''' <summary>
    ''' Items are one-based inside the Collection, while callers of Value pass zero-based numbers.
    ''' </summary>
    Private m_collResult As Collection
    Private m_bResult As Boolean
    
    Event OnResult()
    Event OnNotify(ByVal szNotify As String)
    
    Private Sub Class_Initialize_Renamed()
        m_collResult = New Collection
        m_bResult = False
    End Sub
    
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    
    Private Sub Class_Terminate_Renamed()
        m_collResult = Nothing
    End Sub
    
    Public Property Result() As Boolean
        Get
            Result = m_bResult
        End Get
        Set(ByVal Value As Boolean)
            m_bResult = Value
        End Set
    End Property
    
    Public Property Count() As Integer
        Get
            Count = m_collResult.Count
        End Get
        Set(ByVal Value As Integer)
            ' Only zero is acted on, by swapping in a fresh empty collection; other values leave
            ' the items alone.
            If Value = 0 Then
                m_collResult = Nothing
                m_collResult = New Collection
            End If
        End Set
    End Property
    
    Public Property Value(Optional ByVal Index As Object = Nothing) As Object
        Get
            Dim lErr As Integer
            On Error GoTo ErrHandler
            If IsNumeric(Index) Then
                ' Shifts to one-based, so index 2 reads item 3; an index of -1, or of Count and
                ' above, misses the Case range and returns Nothing.
                Index = Index + 1
                Select Case Index
                    Case 1 To m_collResult.Count
                        Value = m_collResult.Item(CInt(Index))
                        ' True only after the handler met error 450 and resumed here, so the read
                        ' is tried once more; a second 450 just prints.
                        If lErr = 450 Then
                            Value = m_collResult.Item(CInt(Index))
                        End If
                End Select
            Else
                Value = m_collResult.Item(Index)
                If lErr = 450 Then
                    Value = m_collResult.Item(Index)
                End If
            End If
ExitProc: 
            Exit Property
ErrHandler: 
            If lErr = 0 And Err.Number = 450 Then
                lErr = Err.Number
                Resume Next
            End If
            System.Diagnostics.Debug.Print("clsResult.Value " & Err.Description & "(" & Err.Number & ")")
            Resume ExitProc
        End Get
        Set(ByVal Value As Object)
            Dim lErr As Boolean
            On Error GoTo ErrHandler
            If IsNumeric(Index) Then
                ' This is the same zero-based shift as the getter. The new value goes in at that
                ' position and the item there is removed, so index 0 replaces item 1. Positions
                ' past Count are ignored.
                Index = Index + 1
                Select Case Index
                    Case 1 To m_collResult.Count
                        m_collResult.Add(Value, , CInt(Index))
                        m_collResult.Remove(CInt(Index) + 1)
                End Select
            Else
                m_collResult.Add(Value, CStr(Index))
            End If
ExitProc: 
            Exit Property
ErrHandler: 
            ' On the first 457 the entry at that position or key is removed and Resume reruns the
            ' Add, so writing an existing key replaces its value; lErr stops looping.
            If Err.Number = 457 And Not lErr Then
                lErr = True
                If IsNumeric(Index) Then
                    m_collResult.Remove(CInt(Index))
                Else
                    m_collResult.Remove(Index)
                End If
                Resume
            End If
            System.Diagnostics.Debug.Print("clsResult.Value " & Err.Description & "(" & Err.Number & ")")
            Resume ExitProc
        End Set
    End Property
    
    ''' <summary>
    ''' Nothing in the class raises these events itself; holders of the object trigger them for
    ''' subscribers.
    ''' </summary>
    Public Sub RaiseResult()
        RaiseEvent OnResult()
    End Sub
    
    Public Sub RaiseNotify(ByVal szNotify As String)
        RaiseEvent OnNotify(szNotify)
    End Sub
    
    Public Sub AddValue(ByRef vValue As Object, Optional ByVal Index As Object = Nothing)
        On Error GoTo ErrHandler
        ' Without an index the value is appended with no key; otherwise the index text becomes its
        ' key.
        If IsNothing(Index) Or IsError(Index) Then
            m_collResult.Add(vValue)
        Else
            m_collResult.Add(vValue, CStr(Index))
        End If
ExitProc: 
        Exit Sub
ErrHandler: 
        System.Diagnostics.Debug.Print("clsResult.Value " & Err.Description & "(" & Err.Number & ")")
        Resume ExitProc
    End Sub
End Class
