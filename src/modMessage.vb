Imports System.Threading
Module modMessage

    Private ReadOnly synContext As New SynchronizationContext

    Public Enum MessageType
        Warning
        Information
        Notice
        RedAlert
        YellowTheme
    End Enum

    ''' <summary>
    '''     Chiama la funzione Handle_ShowMessage con i dovuti parametri
    ''' </summary>
    ''' <param name="sMessage">Il corps del messaggio</param>
    ''' <param name="sTitle">Il titolo della finestra</param>
    ''' <param name="msgType">Il tipo di messaggio da visualizzare</param>
    ''' <param name="bAutoClose">Specifica alla finestra di chiudersi automaticamente</param>
    Public Sub ShowMessage(ByVal sMessage As String, ByVal sTitle As String, ByVal msgType As MessageType, ByVal bAutoClose As Boolean)
        ' Each message gets its own new thread, so ShowDialog does not block the caller. The
        ' thread is a foreground thread by default, so the process stays alive until the dialog
        ' closes.
        Dim oTh As New Thread(Sub() Handle_ShowMessage(sMessage, sTitle, msgType, bAutoClose))
        oTh.Start()
    End Sub

    ''' <summary>
    '''     Crea un istanza di frmMSGctrl, imposta i parametri e lo visualizza
    ''' </summary>
    ''' <param name="sMessage">Il corps del messaggio</param>
    ''' <param name="sTitle">Il titolo della finestra</param>
    ''' <param name="msgType">Il tipo di messaggio da visualizzare</param>
    ''' <param name="bAutoClose">Specifica alla finestra di chiudersi automaticamente</param>
    Private Sub Handle_ShowMessage(sMessage As String, sTitle As String, ByVal msgType As MessageType, ByVal bAutoClose As Boolean)

        Dim MyNewMessage As New frmMSGctrl

        MyNewMessage.p_Title = sTitle
        MyNewMessage.p_Message = sMessage
        MyNewMessage.p_Type = msgType
        MyNewMessage.p_bAutoClose = bAutoClose

        ' ShowDialog runs the message loop on this thread, and the thread ends when the window
        ' closes.
        MyNewMessage.ShowDialog()

    End Sub

End Module
