Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the TAPI host for the tests: the stand-in server on a free loopback port with the
''' settings pointing at it, a callback that records every message, and caller memory.
''' </summary>
Public Class Host
    Implements IDisposable

    Public Const Key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi"
    Public Structure Msg
        Public hDevice, dwMsg, dwInstance As UInteger
        Public p1, p2, p3 As ULong
    End Structure

    Public Server As UCServer.Server
    Public ReadOnly Messages As New List(Of Msg)
    Private ReadOnly m_Callback As Interfaces.MasterLineEvent_Delegate64
    Private ReadOnly m_Memory As New List(Of IntPtr)
    Private ReadOnly m_Apps As New List(Of Tapi32)
    Private ReadOnly m_Port As Integer

    Public Sub New(Optional sPassword As String = "secret")
        ' A new process's mask: an ADP application clears its TRUNK bit for the whole process.
        TapiDef.LINECALLINFOSTATE_ALL = TapiDef.LINECALLINFOSTATE_ALL Or TapiDef.LINECALLINFOSTATE_TRUNK
        Server = New UCServer.Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UCServer.dat"))
        Server.Start(0)
        m_Port = Server.Port
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\UcTapi")
            For Each sName As String In k.GetValueNames
                k.DeleteValue(sName)
            Next
        End Using
        Registry.SetValue(Key, "Server", "localhost:" & m_Port)
        Registry.SetValue(Key, "User", "tapi")
        Registry.SetValue(Key, "Password", Tapi32.EncodeTextAes(sPassword, "UC"))
        m_Callback = Sub(hDevice, dwMsg, dwInstance, p1, p2, p3)
                         SyncLock Messages
                             Messages.Add(New Msg With {.hDevice = hDevice, .dwMsg = dwMsg, .dwInstance = dwInstance, .p1 = p1.ToUInt64, .p2 = p2.ToUInt64, .p3 = p3.ToUInt64})
                         End SyncLock
                     End Sub
    End Sub

    ''' <summary>Stops the server; with a data file, starts a new one from it on the same port.</summary>
    Public Sub Restart(Optional sDataFile As String = Nothing)
        Server.Stop()
        If sDataFile Is Nothing Then Return
        Server = New UCServer.Server(sDataFile)
        Server.Start(m_Port)
    End Sub

    Public ReadOnly Property Callback As Long
        Get
            Return Marshal.GetFunctionPointerForDelegate(m_Callback).ToInt64
        End Get
    End Property

    ''' <summary>A new application: lineInitializeEx with the callback; returns the device count.</summary>
    Public Function Start(Optional sAppName As String = "Tests", Optional iOptions As Integer = 0) As Tapi32
        Dim tapi As New Tapi32
        m_Apps.Add(tapi)
        Dim params As IntPtr = Alloc(32)
        Marshal.WriteInt32(params, 12, iOptions)
        Dim lpNum As IntPtr = Alloc(8)
        Assert.Equal(0, tapi.lineInitializeEx(False, Alloc(8).ToInt64, 0, Callback, sAppName, lpNum.ToInt64, Alloc(8).ToInt64, params.ToInt64))
        NumDevs = Marshal.ReadInt32(lpNum)
        Return tapi
    End Function

    Public NumDevs As Integer

    ''' <summary>Zeroed caller memory with dwTotalSize set to its size.</summary>
    Public Function Alloc(iSize As Integer) As IntPtr
        Dim p As IntPtr = Marshal.AllocHGlobal(iSize)
        Marshal.Copy(New Byte(iSize - 1) {}, 0, p, iSize)
        If iSize >= 4 Then Marshal.WriteInt32(p, iSize)
        m_Memory.Add(p)
        Return p
    End Function

    Public Shared Function Int(p As IntPtr, iOffset As Integer) As Integer
        Return Marshal.ReadInt32(p, iOffset)
    End Function

    ''' <summary>The ANSI string whose size and offset stand at these offsets of the structure.</summary>
    Public Shared Function Text(p As IntPtr, iSizeAt As Integer) As String
        Dim iSize As Integer = Int(p, iSizeAt)
        If iSize = 0 Then Return Nothing
        Return Marshal.PtrToStringAnsi(p + Int(p, iSizeAt + 4), iSize - 1)
    End Function

    ''' <summary>Opens a line, its handle is returned; dwCallbackInstance is the device index + 100 unless given.</summary>
    Public Function Open(tapi As Tapi32, iDevice As Integer, Optional iInstance As Integer = -1) As Integer
        Dim lph As IntPtr = Alloc(8)
        Assert.Equal(0, tapi.lineOpen(False, 1, iDevice, lph.ToInt64, &H20001, 0, If(iInstance = -1, iDevice + 100, iInstance), 4, 4, 0, 0))
        Return Marshal.ReadInt32(lph)
    End Function

    ''' <summary>Polls until done is True or iSeconds pass; returns done's last answer.</summary>
    Public Shared Function Until(done As Func(Of Boolean), Optional iSeconds As Integer = 5) As Boolean
        Dim limit As Date = Now.AddSeconds(iSeconds)
        Do Until done()
            If Now > limit Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>Waits up to iSeconds for a message that fits.</summary>
    Public Function WaitFor(fits As Func(Of Msg, Boolean), Optional iSeconds As Integer = 5) As Msg
        Dim found As Msg
        If Not Until(Function()
                         SyncLock Messages
                             Dim i As Integer = Messages.FindIndex(Function(m) fits(m))
                             If i >= 0 Then found = Messages(i)
                             Return i >= 0
                         End SyncLock
                     End Function, iSeconds) Then Assert.Fail("The message did not come")
        Return found
    End Function

    ''' <summary>Applications on the first devices (201, 202, 203, 300), a line open on each.</summary>
    Public Function Lines(iCount As Integer, Optional sAppName As String = "Tests", Optional iInstance As Integer = 100) As Line()
        Return Enumerable.Range(0, iCount).Select(Function(i)
                                                      Dim tapi As Tapi32 = Start(sAppName)
                                                      Return New Line With {.Host = Me, .Tapi = tapi, .Handle = Open(tapi, i, iInstance + i), .Instance = iInstance + i}
                                                  End Function).ToArray
    End Function

    ''' <summary>An application's open line. Handles are the application's own, so its messages are
    ''' told apart by the callback instance.</summary>
    Public Class Line
        Public Host As Host
        Public Tapi As Tapi32
        Public Handle, Instance As Integer

        Public Function WaitFor(fits As Func(Of Msg, Boolean), Optional iSeconds As Integer = 5) As Msg
            Return Host.WaitFor(Function(m) m.dwInstance = Instance AndAlso fits(m), iSeconds)
        End Function

        ''' <summary>Waits for the call state on the call handle.</summary>
        Public Sub State(hCall As Integer, iState As Integer, Optional iSeconds As Integer = 5)
            WaitFor(Function(m) m.hDevice = hCall AndAlso m.dwMsg = 2 AndAlso m.p1 = iState, iSeconds)
        End Sub

        ''' <summary>Waits for LINE_APPNEWCALL; returns the new call's handle.</summary>
        Public Function NewCall() As Integer
            Return CInt(WaitFor(Function(m) m.hDevice = Handle AndAlso m.dwMsg = 23).p2)
        End Function

        ''' <summary>lineMakeCall; returns the call's handle.</summary>
        Public Function MakeCall(sDestination As String) As Integer
            Dim lph As IntPtr = Host.Alloc(8)
            Assert.True(Tapi.lineMakeCall(-1, False, Handle, 0, lph.ToInt64, sDestination, 0, 0) > 0)
            Return Marshal.ReadInt32(lph)
        End Function
    End Class

    Public Function Has(fits As Func(Of Msg, Boolean)) As Boolean
        SyncLock Messages
            Return Messages.Any(fits)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each tapi As Tapi32 In m_Apps
            tapi.lineShutdown(1)
        Next
        Server.Stop()
        For Each p As IntPtr In m_Memory
            Marshal.FreeHGlobal(p)
        Next
    End Sub
End Class
