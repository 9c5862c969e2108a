' The example host: it does what a TAPI application does through the native shim.
'   Example <extension> [number]   opens the line of that extension, calls the number when one is
'                                  given, prints every message, answers an offered call, and
'                                  closes when Enter is pressed
'   Example config                 opens the configuration dialog, as TAPI's control panel does

Module Program
    Private ReadOnly m_Tapi As New Tapi32
    Private ReadOnly m_Callback As Interfaces.MasterLineEvent_Delegate64 = AddressOf OnMessage

    Sub Main(args() As String)
        If args.Length = 1 AndAlso args(0) = "config" Then
            m_Tapi.lineConfigDialog(False, 0, 0, "tapi/line")
            Return
        End If
        If args.Length = 0 Then
            Console.WriteLine("Example <extension> [number] | Example config")
            Return
        End If

        Dim params As IntPtr = Alloc(32), num As IntPtr = Alloc(4), lph As IntPtr = Alloc(4), caps As IntPtr = Alloc(1000)
        Dim callback As Long = Marshal.GetFunctionPointerForDelegate(m_Callback).ToInt64
        m_Tapi.lineInitializeEx(False, lph.ToInt64, 0, callback, "Example", num.ToInt64, Alloc(4).ToInt64, params.ToInt64)
        Dim iLine As Integer = -1
        For i As Integer = 0 To Marshal.ReadInt32(num) - 1
            Marshal.WriteInt32(caps, 1000)
            m_Tapi.lineGetAddressCaps(False, 1, i, 0, &H20001, 0, caps.ToInt64)
            Dim sExtension As String = Text(caps, 16)
            m_Tapi.lineGetDevCaps(False, 1, i, &H20001, 0, caps.ToInt64)
            Console.WriteLine("Device {0}: {1} {2}", i, sExtension, Text(caps, 32))
            If sExtension = args(0) Then iLine = i
        Next
        If iLine < 0 Then
            Console.WriteLine("No device for extension " & args(0))
        ElseIf m_Tapi.lineOpen(False, 1, iLine, lph.ToInt64, &H20001, 0, 0, 4, 4, 0, 0) = 0 Then
            Dim hLine As Integer = Marshal.ReadInt32(lph)
            Console.WriteLine("Line {0} open; Enter closes it", hLine)
            If args.Length > 1 Then m_Tapi.lineMakeCall(-1, False, hLine, 0, Alloc(4).ToInt64, args(1), 0, 0)
            Console.ReadLine()
            m_Tapi.lineClose(hLine)
        End If
        m_Tapi.lineShutdown(1)
    End Sub

    Private Sub OnMessage(hDevice As UInteger, dwMsg As UInteger, dwInstance As UInteger, p1 As UIntPtr, p2 As UIntPtr, p3 As UIntPtr)
        Dim sText As String = String.Format("Message {0} on {1}: {2:X}, {3:X}, {4:X}", dwMsg, hDevice, p1.ToUInt64, p2.ToUInt64, p3.ToUInt64)
        If dwMsg = 2 Then
            ' LINE_CALLSTATE: the parties from the call's info.
            Dim info As IntPtr = Alloc(1000)
            If m_Tapi.lineGetCallInfo(False, CInt(hDevice), info.ToInt64) = 0 Then
                sText &= String.Format(" ({0}) from {1} {2} to {3} {4}", StateName(p1.ToUInt64), Text(info, 112), Text(info, 120), Text(info, 132), Text(info, 140))
            End If
            Marshal.FreeHGlobal(info)
            If p1.ToUInt64 = 2 Then m_Tapi.lineAnswer(-1, CInt(hDevice), 0, 0)
        End If
        Console.WriteLine(sText)
    End Sub

    Private Function StateName(iState As ULong) As String
        Dim names() As String = {"IDLE", "OFFERING", "ACCEPTED", "DIALTONE", "DIALING", "RINGBACK", "BUSY", "SPECIALINFO", "CONNECTED",
                                 "PROCEEDING", "ONHOLD", "CONFERENCED", "ONHOLDPENDCONF", "ONHOLDPENDTRANSFER", "DISCONNECTED", "UNKNOWN"}
        For i As Integer = 0 To names.Length - 1
            If iState = (1UL << i) Then Return names(i)
        Next
        Return CStr(iState)
    End Function

    ''' <summary>Zeroed memory with its size as the first DWORD (dwTotalSize).</summary>
    Private Function Alloc(iSize As Integer) As IntPtr
        Dim p As IntPtr = Marshal.AllocHGlobal(iSize)
        Marshal.Copy(New Byte(iSize - 1) {}, 0, p, iSize)
        Marshal.WriteInt32(p, iSize)
        Return p
    End Function

    ''' <summary>The string whose size and offset stand at these offsets of the structure.</summary>
    Private Function Text(p As IntPtr, iSizeAt As Integer) As String
        Dim iSize As Integer = Marshal.ReadInt32(p, iSizeAt)
        If iSize = 0 Then Return ""
        Return Marshal.PtrToStringAnsi(p + Marshal.ReadInt32(p, iSizeAt + 4), iSize - 1)
    End Function
End Module
