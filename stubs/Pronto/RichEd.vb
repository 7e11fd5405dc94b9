' Stand-in for the shell's RichEd channel (Pronto.Applications.RichEd): IPComm joins the shell's RichEd
' client and the rich-edit server RichEdSrv, each a window of its own process, by window messages
' (the MessageWindow and coredll stand-ins deliver them between processes). A plain message is
' WM_APP + id with two numbers; a text message is WM_COPYDATA with the id as dwData and a block of six
' numbers and the text (UTF-16). Both are sent, and the receiver's answer comes back as their result.
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Namespace Pronto.Applications.RichEd

    Public Class RichEdMsgs
        Public Const MESSAGE_REGISTER As Short = 1
        Public Const MESSAGE_CREATECONTROL As Short = 2
        Public Const MESSAGE_DESTROYCONTROL As Short = 3
        Public Const MESSAGE_GOT_FOCUS As Short = 4
        Public Const MESSAGE_GETSEL As Short = 5
        Public Const MESSAGE_SETSEL As Short = 6
        Public Const MESSAGE_GETSEL_TEXT_UNICODE As Short = 7
        Public Const MESSAGE_GET_TEXT_LENGTH As Short = 8
        Public Const MESSAGE_CLEAR_SEL_TEXT As Short = 9
        Public Const MESSAGE_CUT_SEL_TEXT As Short = 10
        Public Const MESSAGE_COPY_SEL_TEXT As Short = 11
        Public Const MESSAGE_PASTE As Short = 12
        Public Const MESSAGE_SET_LIMIT_TEXT As Short = 13
        Public Const MESSAGE_REPLACE_SEL_TEXT As Short = 14
        Public Const MESSAGE_FIND As Short = 15
        Public Const MESSAGE_SAVE_FILE As Short = 16
        Public Const MESSAGE_SAVE_FILE_EX As Short = 17
        Public Const MESSAGE_READ_FILE As Short = 18
        Public Const MESSAGE_READ_FILE_EX As Short = 19
        Public Const MESSAGE_LINE_LENGTH As Short = 20
        Public Const MESSAGE_FIRSTCHARINLINE As Short = 21
        Public Const MESSAGE_LINEFROMCHAR As Short = 22
        Public Const MESSAGE_FIND_WORD_START As Short = 23
        Public Const MESSAGE_FIND_SENTENCE_START As Short = 24
        Public Const MESSAGE_SET_CHARFORMAT_EX As Short = 25
        Public Const MESSAGE_INIT As Short = 26
        Public Const MESSAGE_TERMINATE As Short = 27
        Public Const MESSAGE_GET_INSTANCE_CNT As Short = 28
        Public Const MESSAGE_GETFREERAM As Short = 29
    End Class

    Public Class IPComm
        Inherits MessageWindow

        Private Const WM_COPYDATA As Integer = &H4A
        Private Const WM_APP As Integer = &H8000

        Private Declare Function IsWindow Lib "coredll" (ByVal hwnd As IntPtr) As Boolean

        Private Structure COPYDATASTRUCT
            Dim dwData As Integer
            Dim cbData As Integer
            Dim lpData As IntPtr
        End Structure

        Public Event GotMsg(ByVal MsgID As Short, ByRef msg As Message)
        Public Event GotTextMsg(ByVal MsgID As Short, ByVal Text As String, ByVal Value1 As Integer, ByVal Value2 As Integer, ByVal Value3 As Integer, ByVal Value4 As Integer, ByVal Value5 As Integer, ByVal Value6 As Integer, ByRef result As Integer)

        ''' <summary>The partner's window; a partner that registers later is taken then.</summary>
        Public Partner As IntPtr

        Public Sub New(ByVal partner As IntPtr)
            Me.Partner = partner
        End Sub

        ''' <summary>Tells the partner this window.</summary>
        Public Sub Register()
            SendMsg(RichEdMsgs.MESSAGE_REGISTER, Hwnd.ToInt32, 0)
        End Sub

        Public Function PartnerIsAlive() As Boolean
            Return Partner <> IntPtr.Zero AndAlso IsWindow(Partner)
        End Function

        Public Function SendMsg(ByVal MsgID As Short, ByVal WParam As Integer, ByVal LParam As Integer) As Integer
            Dim m As Message = Message.Create(Partner, WM_APP + MsgID, New IntPtr(WParam), New IntPtr(LParam))
            MessageWindow.SendMessage(m)
            Return m.Result.ToInt32
        End Function

        Public Function SendTextMsg(ByVal MsgID As Short, ByVal Text As String, ByVal Value1 As Integer, ByVal Value2 As Integer, ByVal Value3 As Integer, ByVal Value4 As Integer, ByVal Value5 As Integer, ByVal Value6 As Integer) As Integer
            Dim block() As Integer = {Value1, Value2, Value3, Value4, Value5, Value6}
            Dim cds As COPYDATASTRUCT
            cds.dwData = MsgID
            cds.cbData = 24 + 2 * Text.Length
            cds.lpData = Marshal.AllocHGlobal(cds.cbData)
            Marshal.Copy(block, 0, cds.lpData, 6)
            Marshal.Copy(Text.ToCharArray, 0, New IntPtr(cds.lpData.ToInt64 + 24), Text.Length)
            Dim pcds As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
            Marshal.StructureToPtr(cds, pcds, False)
            Dim m As Message = Message.Create(Partner, WM_COPYDATA, Hwnd, pcds)
            MessageWindow.SendMessage(m)
            Marshal.FreeHGlobal(cds.lpData)
            Marshal.FreeHGlobal(pcds)
            Return m.Result.ToInt32
        End Function

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_COPYDATA Then
                Dim cds As COPYDATASTRUCT = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                Dim v(5) As Integer
                Marshal.Copy(cds.lpData, v, 0, 6)
                Dim text As String = Marshal.PtrToStringUni(New IntPtr(cds.lpData.ToInt64 + 24), (cds.cbData - 24) \ 2)
                Dim result As Integer = 0
                RaiseEvent GotTextMsg(CShort(cds.dwData), text, v(0), v(1), v(2), v(3), v(4), v(5), result)
                m.Result = New IntPtr(result)
            ElseIf m.Msg > WM_APP AndAlso m.Msg <= WM_APP + RichEdMsgs.MESSAGE_GETFREERAM Then
                If m.Msg = WM_APP + RichEdMsgs.MESSAGE_REGISTER Then Partner = m.WParam
                RaiseEvent GotMsg(CShort(m.Msg - WM_APP), m)
            End If
        End Sub

    End Class

End Namespace
