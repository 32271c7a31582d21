Imports System.Drawing
Imports System.Threading

''' <summary>
''' Message window opened by modMessage.ShowMessage, one per message. The caller sets the p_
''' members, then ShowDialog shows the window and returns when it closes.
''' </summary>
Friend Class frmMSGctrl
    Inherits Form

    Private Const AUTOCLOSEMS As Integer = 5000

    ''' <summary>
    ''' Mono's WinForms crashes or hangs when windows are built and painted on several threads at
    ''' once, so every message window lives on this one thread, which runs for the process.
    ''' </summary>
    Private Shared m_ctlUiThread As Control
    Private Shared ReadOnly m_evtUiReady As New ManualResetEvent(False)

    Public p_Title As String
    Public p_Message As String
    Public p_Type As MessageType
    Public p_bAutoClose As Boolean

    Private WithEvents m_tmrClose As New System.Windows.Forms.Timer With {.Interval = AUTOCLOSEMS}
    Private ReadOnly m_evtClosed As New ManualResetEvent(False)

    ''' <summary>
    ''' Starts the message windows' thread the first time it is needed.
    ''' </summary>
    Private Shared Function ctlUiThread() As Control
        SyncLock m_evtUiReady
            If IsNothing(m_ctlUiThread) Then
                Dim ctlUi As New Control
                Dim thUi As New Thread(Sub()
                                           ctlUi.CreateControl()
                                           m_evtUiReady.Set()
                                           Application.Run()
                                       End Sub)
                thUi.IsBackground = True
                thUi.Start()
                m_evtUiReady.WaitOne()
                m_ctlUiThread = ctlUi
            End If
            Return m_ctlUiThread
        End SyncLock
    End Function

    ''' <summary>
    ''' Shows the window on the message windows' thread and blocks the calling thread until the
    ''' window is closed, as a dialog does.
    ''' </summary>
    Public Shadows Function ShowDialog() As DialogResult
        ctlUiThread().BeginInvoke(New MethodInvoker(AddressOf Show))
        m_evtClosed.WaitOne()
        Return DialogResult
    End Function

    Public Sub New()
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(420, 140)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Text = p_Title
        Dim lblMessage As New Label With {.Text = p_Message, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        Controls.Add(lblMessage)
        ' Each type has its own look.
        Select Case p_Type
            Case MessageType.RedAlert
                BackColor = Color.Red
                ForeColor = Color.White
            Case MessageType.YellowTheme
                BackColor = Color.Yellow
            Case MessageType.Warning
                BackColor = Color.Orange
            Case MessageType.Notice
                BackColor = Color.LightSteelBlue
            Case MessageType.Information
                BackColor = Color.White
        End Select
        MyBase.OnLoad(e)
        m_tmrClose.Enabled = p_bAutoClose
    End Sub

    Private Sub m_tmrClose_Tick(sender As Object, e As EventArgs) Handles m_tmrClose.Tick
        Close()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        m_tmrClose.Dispose()
        MyBase.OnFormClosed(e)
        m_evtClosed.Set()
    End Sub

End Class
