Imports System.Drawing
Imports System.Threading

''' <summary>
''' Message window opened by modMessage.ShowMessage, one per message. The caller sets the p_
''' members, then ShowDialog shows the window and returns when it closes. Mono's WinForms crashes or
''' hangs when windows are built or painted on several threads at once, so every message window is
''' built and shown on one thread that they all share, which runs for the life of the process.
''' </summary>
Friend Class frmMSGctrl

    Private Const AUTOCLOSEMS As Integer = 5000

    Private Shared m_ctlUiThread As Control
    Private Shared ReadOnly m_objUiLock As New Object

    Public p_Title As String
    Public p_Message As String
    Public p_Type As MessageType
    Public p_bAutoClose As Boolean

    ''' <summary>
    ''' Starts the message windows' thread the first time it is needed.
    ''' </summary>
    Private Shared Function ctlUiThread() As Control
        SyncLock m_objUiLock
            If IsNothing(m_ctlUiThread) Then
                Dim evtReady As New ManualResetEvent(False)
                Dim thUi As New Thread(Sub()
                                           m_ctlUiThread = New Control
                                           m_ctlUiThread.CreateControl()
                                           evtReady.Set()
                                           Application.Run()
                                       End Sub)
                thUi.IsBackground = True
                thUi.Start()
                evtReady.WaitOne()
            End If
            Return m_ctlUiThread
        End SyncLock
    End Function

    ''' <summary>
    ''' Shows the window and blocks the calling thread until it is closed, as a dialog does.
    ''' </summary>
    Public Function ShowDialog() As DialogResult
        Dim evtClosed As New ManualResetEvent(False)
        Dim frmMessage As Form = Nothing
        ctlUiThread().BeginInvoke(New MethodInvoker(Sub()
                                                        frmMessage = frmNewWindow()
                                                        AddHandler frmMessage.FormClosed, Sub() evtClosed.Set()
                                                        frmMessage.Show()
                                                    End Sub))
        evtClosed.WaitOne()
        Return frmMessage.DialogResult
    End Function

    Private Function frmNewWindow() As Form
        Dim frmMessage As New Form With {.Text = p_Title, .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False,
            .ClientSize = New Size(420, 140)}
        frmMessage.Controls.Add(New Label With {.Text = p_Message, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        ' Each type has its own look.
        Select Case p_Type
            Case MessageType.RedAlert
                frmMessage.BackColor = Color.Red
                frmMessage.ForeColor = Color.White
            Case MessageType.YellowTheme
                frmMessage.BackColor = Color.Yellow
            Case MessageType.Warning
                frmMessage.BackColor = Color.Orange
            Case MessageType.Notice
                frmMessage.BackColor = Color.LightSteelBlue
            Case MessageType.Information
                frmMessage.BackColor = Color.White
        End Select
        If p_bAutoClose Then
            Dim tmrClose As New System.Windows.Forms.Timer With {.Interval = AUTOCLOSEMS, .Enabled = True}
            AddHandler tmrClose.Tick, Sub() frmMessage.Close()
            AddHandler frmMessage.FormClosed, Sub() tmrClose.Dispose()
        End If
        Return frmMessage
    End Function

End Class
