Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Drives the program's main form as a user would: its click handlers, its controls, and the
''' message boxes it shows, which are answered Yes and recorded.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Public ReadOnly Form As SmaFingerDemo.frmSmaFingerTester
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly m_oAnswer As New Timer With {.Interval = 100}

    Public Sub New()
        AddHandler m_oAnswer.Tick, AddressOf AnswerMessageBoxes
        m_oAnswer.Start()
        Form = New SmaFingerDemo.frmSmaFingerTester
        Form.Show()
        Application.DoEvents()
    End Sub

    Private Sub AnswerMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each oBox In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Dim oText = oBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Messages.Add(CStr(oText.GetValue(oBox)))
            oBox.DialogResult = DialogResult.Yes
        Next
    End Sub

    Public Function Control(Of T As Windows.Forms.Control)(ByVal szName As String) As T
        Return CType(Form.Controls.Find(szName, True).Single(), T)
    End Function

    Public ReadOnly Property Result As String
        Get
            Return Control(Of TextBox)("txtResult").Text
        End Get
    End Property

    ''' <summary>
    ''' Runs a button's click handler, hidden buttons included.
    ''' </summary>
    Public Sub Click(ByVal szHandler As String)
        Form.GetType().GetMethod(szHandler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {Nothing, EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Picks the port in the port box and presses Connect.
    ''' </summary>
    Public Sub Connect(ByVal szPort As String)
        Control(Of ComboBox)("cboCommport").Text = szPort
        Click("cmdConnect_Click")
    End Sub

    ''' <summary>
    ''' Lets the form's timers and dialogs run until the condition holds or the time is up.
    ''' </summary>
    Public Function WaitFor(ByVal oCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30) As Boolean
        Dim oWatch = Diagnostics.Stopwatch.StartNew()
        Do Until oCondition() OrElse oWatch.Elapsed.TotalSeconds > iSeconds
            Threading.Thread.Sleep(20)
            Application.DoEvents()
        Loop
        Return oCondition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oAnswer.Stop()
        Form.m_oSFReader.PortOpen = False
        Form.m_oMFReader.MFReader.CommPort.PortOpen = False
        Form.Dispose()
    End Sub
End Class
