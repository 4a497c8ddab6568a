Imports System.Windows.Forms

''' <summary>
''' Modal message boxes for the view models, and a memory flush run after long loops.
''' </summary>
Public Class MyMsg

    ''' <summary>
    ''' Button-set and icon flags, with the values of MsgBoxStyle, under the names the callers use.
    ''' </summary>
    Public Enum FlagType
        OkOnly = 0
        Ok = 0
        eOkOnly = 0
        vbOKOnly = 0
        MsgBoxOKOnly = 0
        MsgBox = 0
        Msg_NONE = 0
        DefaultButton1 = 0
        Critical = 16
        Msg_Critical = 16
        MsgBoxError = 16
        msgError = 16
        eExclamation = 48
        Information = 64
        vbInformation = 64
        mmsgInformation = 64
        msbInfo = 64
        ftAppInfo = 64
        MsgBoxDefaultButton2 = 256
        MsgBoxSetForeground = 65536
    End Enum

    ''' <summary>
    ''' The default button, with the values of MsgBoxStyle.
    ''' </summary>
    Public Enum DefaultButton
        Button1 = 0
        Button_1 = 0
        msbOk = 0
        vbApplicationModal = 0
        Button3 = 512
        DefaultButton3 = 512
    End Enum

    ''' <summary>
    ''' Shows a modal message box and returns the button picked. flags combines FlagType or MsgBoxStyle values
    ''' (buttons, icon, default button); defaultButton adds a default button. The box opens over owner when one
    ''' is given. The other arguments the callers pass (position, texts, time-out) have no counterpart in the
    ''' message box and are not used.
    ''' </summary>
    Public Shared Function XMsgBox(prompt As String, title As String, Optional flags As Integer = 0, Optional defaultButton As Integer = 0,
                                   Optional left As Integer = 0, Optional top As Integer = 0, Optional text1 As String = Nothing,
                                   Optional text2 As String = Nothing, Optional buttonText As String = Nothing,
                                   Optional owner As IWin32Window = Nothing, Optional timeOut As Integer = 0) As MsgBoxResult
        Dim buttons As MessageBoxButtons = CType(flags And &H7, MessageBoxButtons)
        Dim icon As MessageBoxIcon = CType(flags And &H70, MessageBoxIcon)
        Dim defaultChoice As MessageBoxDefaultButton = CType((flags Or defaultButton) And &H300, MessageBoxDefaultButton)
        Return CType(MessageBox.Show(owner, prompt, title, buttons, icon, defaultChoice), MsgBoxResult)
    End Function

    ''' <summary>
    ''' Collects unused objects and runs their finalizers.
    ''' </summary>
    Public Shared Sub FlushMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

End Class
