' Connects to a UCClient server session using registry settings, loads the device entities into
' m_DeviceList, and keeps a handle table (TapiObjects) that maps integer line and call handles to
' server packets. Init must run first: it reads the settings, connects (retrying while a local
' server reports NOTREADY), calls PostSessionConnect to load devices and options, and then queues
' MainLoop on the thread pool. MainLoop checks the session every 30 seconds. After a reconnect it
' reruns PostSessionConnect and registers the device and connection monitors again for each object
' in the table. AddObject, FetchObject and RemoveObject share the table under m_ObjectsSync, and
' AddNextData packs strings into a character buffer with terminators.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports UCClient

Partial Public Class Tapi32

    'variable for client server interface
    Private WithEvents m_Session As New Session
    ''' <summary>
    ''' Holds the device entities from the last PostSessionConnect; when the first connect fails,
    ''' Init fills it with one placeholder entity whose Name carries the error text.
    ''' </summary>
    Private WithEvents m_Entities As Entities = Nothing
    Private gLocations As New dbPacket

    ''' <summary>
    ''' One entry per device entity in ShortName order, built on the first connect; on reconnects
    ''' entries keep their position and only Index changes, with -1 marking a device the server no
    ''' longer returns.
    ''' </summary>
    Private m_DeviceList() As Device

    ''' <summary>
    ''' Handle table whose last slot is always kept empty: every loop stops at UBound - 1, and
    ''' AddObject grows the array one past the slot it fills.
    ''' </summary>
    Private TapiObjects() As TapiObject
    ' ReDim Preserve puts a new array in TapiObjects, so its locks take this object, which stays.
    Private m_ObjectsSync As New Object
    ''' <summary>
    ''' Incremented before use, so line handles run from &amp;H1001 up to &amp;H5FFE and then wrap
    ''' to &amp;H1000, and call handles run from &amp;H6001 to &amp;HFFFE and then &amp;H6000,
    ''' keeping the two ranges apart.
    ''' </summary>
    Private m_NextLineHandle As Integer = &H1000
    Private m_NextCallHandle As Integer = &H6000
    Private m_NextRequestId As Integer = 1
    Private m_HiddenWindow As frmHidden
    Private m_UseWindow As Integer = 0
    Private m_UseEvent As Boolean = False
    Private m_Event As New ManualResetEvent(False)
    Private m_Instance As Integer = 0
    Private m_LineApp As Integer = 0
    Private m_ProviderID As UIntPtr = 0
    Private m_hProvider As UIntPtr = 0

    ''' <summary>
    ''' Read from the AppName registry value in Init and compared against the special constants
    ''' below to switch behaviour.
    ''' </summary>
    Private m_Special As String = ""
    Const specialAgenda5 As String = "Agenda5"
    Const specialJulmar As String = "Julmar"
    Const specialPureCT As String = "PureCT"
    Const specialGenesis As String = "genesisWorld"
    Const specialCodas As String = "Codas"
    Const specialDivalto As String = "Divalto"
    Const specialEncore As String = "Encore"
    Const specialAutoCab As String = "AutoCab"
    Const specialCantech As String = "Cantech"
    Const specialCam As String = "Cam"
    Const specialBlank As String = "Blank"

    Private m_SpecialNumberName As Boolean = False
    Private m_SpecialRePresentTransfer As Boolean = True
    Private m_SpecialOptions As String = ""

    Private m_Messages As New Queue
    Private m_AsyncProc As Interfaces.AsyncCompletion_Delegate = Nothing

    Private m_RegKey As Microsoft.Win32.RegistryKey
    Private m_WriteKey As Microsoft.Win32.RegistryKey

    ''' <summary>
    ''' Setting it makes MainLoop leave its 30-second wait and exit; Init replaces it with a fresh
    ''' unsignalled event before queuing the loop.
    ''' </summary>
    Private m_Quit As New ManualResetEvent(False)
    ''' <summary>
    ''' PostSessionConnect resets these to 0 and 1 on every connect.
    ''' </summary>
    Private m_LicenseReq As Integer = 0
    Private m_LicenseRes As Integer = 0

    Private m_StartServer As Boolean = False

    Private m_Port As Integer = 21050
    ''' <summary>
    ''' Default server; Init overrides it from the Server value, then from a per-provider Server
    ''' value, and maps LOCAL to the loopback address.
    ''' </summary>
    Private gServer As String = "127.0.0.1"
    Private gUser As String
    Private gPassword As String
    Private gDeviceId As String = ""
    Private gUcPath As String = ""

    Private mrSync As New Object 'global syncobject
    ''' <summary>
    ''' Loaded from and written back to the NextCallId DWORD under the current user's UcTapi key in
    ''' Init.
    ''' </summary>
    Private gNextCallId As Long = 268435457
    Private gCallIds(0) As CallId
    Private m_CallIdsSync As New Object ' the same for gCallIds

    Public Sub New()
        ' Every method uses this pattern: normal entry jumps over the handler to lNext, and a
        ' runtime error is logged through HandleError and execution resumes at the statement after
        ' the one that failed, so a method runs on past a failed step.
        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.New", Err)
        Resume Next
lNext:
        ' One spare slot and no live entries; the device list likewise holds one empty entry until
        ' the first connect.
        ReDim TapiObjects(0)
        ReDim m_DeviceList(0) 'nog geen devices

    End Sub

    Public Sub Init()

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.Init", Err)
        Resume Next
lNext:

        ' Settings come from the machine-wide key opened read-only; writable state goes under the
        ' current user's key, which the SetValue call below creates if it is missing.
        m_RegKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\UcTapi", False)

        gDebug = Val(m_RegKey.GetValue("Debug", "0"))
        DebugOutput(1, "##Init")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\UcTapi", "", "")
        DebugOutput(1, "##Init1")
        m_WriteKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\UcTapi", True)
        DebugOutput(1, "##Init2")

        ' Read the stored seed, defaulting to 268435457, and write it straight back so the value
        ' exists as a DWORD.
        gNextCallId = m_WriteKey.GetValue("NextCallId", 268435457)
        DebugOutput(1, "##Init3")
        m_WriteKey.SetValue("NextCallId", gNextCallId, RegistryValueKind.DWord)
        DebugOutput(1, "##Init4")

        gServer = "127.0.0.1"
        DebugOutput(1, "##Init5")
        gServer = m_RegKey.GetValue("Server", gServer)
        ' A value named Server followed by m_ProviderID overrides the general Server value for
        ' this provider.
        gServer = m_RegKey.GetValue("Server" & m_ProviderID.ToString(), gServer)

        DebugOutput(1, "Server:" & gServer)
        gUser = m_RegKey.GetValue("User", "")
        gPassword = DecodeTextAes(m_RegKey.GetValue("Password", ""), "UC")
        DebugOutput(1, "##Init6")
        gDeviceId = m_RegKey.GetValue("DeviceId", "")
        DebugOutput(1, "##Init7")
        m_Special = m_RegKey.GetValue("AppName", m_Special)
        DebugOutput(1, "##Init8")

        gUcPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "UcPath", "")

        gSuppressCallInfo = IsTrue(m_RegKey.GetValue("SupressCallInfo", ""))
        DebugOutput(1, "SuppressCallInfo:" & gSuppressCallInfo)

        DebugOutput(1, "Path:" & gUcPath)
        DebugOutput(1, "Start:" & m_StartServer)

        ' A configured UcPath means the server runs locally: start the UCServer service if it is
        ' stopped or stopping and give it 5 seconds before connecting.
        If Len(gUcPath) > 0 Then
            m_StartServer = True
            If Right(gUcPath, 1) <> "\" Then
                gUcPath &= "\"
            End If
            Dim t1 As New System.ServiceProcess.ServiceController("UCServer")
            If t1.Status = ServiceProcess.ServiceControllerStatus.Stopped OrElse t1.Status = ServiceProcess.ServiceControllerStatus.StopPending Then
                t1.Start()
                System.Threading.Thread.Sleep(5000)
            End If
            t1.Dispose()
        End If
        DebugOutput(1, "Version: {0}, Special {1}", modVersion.GetVersionFull(), m_Special)

        If UCase(gServer) = "LOCAL" Then gServer = "127.0.0.1"

        m_Messages = New Queue
        m_Session = New Session
        Dim cRes As dbResult = m_Session.AutoConnect(gServer, "Tapi client", gUser, gPassword, "TAPI")
        ' A local server that is still starting answers NOTREADY; retry up to 11 more times at
        ' 5-second intervals, about 55 seconds in all, stopping as soon as the error code changes.
        If cRes.ErrorCode = "NOTREADY" = True And gServer = "127.0.0.1" Then
            For icount As Integer = 1 To 11
                Thread.Sleep(5000)
                cRes = m_Session.AutoConnect(gServer, "Tapi client", gUser, gPassword, "TAPI")
                If cRes.ErrorCode = "NOTREADY" = False Then Exit For
            Next
        End If

        If cRes.Success = True Then
            Call PostSessionConnect(True)
        Else
            ' Placeholder entity so callers still see one entry, with the connect error shown as
            ' its Name.
            m_Entities = New Entities
            Dim cEntity As New dbPacket("Entity")
            cEntity.Value("Id", Nothing) = "eeeeeeee-eeee-eeee-eeee-eeeeeeeeeeee"
            cEntity.Value("ShortName", Nothing) = "###"
            cEntity.Value("Name", Nothing) = cRes.ErrorText
            m_Entities.Add(cEntity)

        End If

        ' The event must be unsignalled before the loop starts, or MainLoop would exit on its
        ' first wait.
        m_Quit = New ManualResetEvent(False)
        ThreadPool.QueueUserWorkItem(AddressOf MainLoop)

    End Sub

    Public Sub MainLoop(ByVal state As Object)

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.MainLoop", Err)
        Resume Next
lNext:

        Do
            ' WaitOne returns True only when m_Quit is set; a 30-second timeout runs one
            ' connection check.
            If m_Quit.WaitOne(30000) Then Exit Do
            If m_Session.Connected = False Then
                ' A dropped session is not reused: it is disposed and replaced before reconnecting
                ' with the same credentials.
                m_Session.Dispose()
                m_Session = New Session
                Dim cRes As dbResult = m_Session.AutoConnect(gServer, "Tapi client", gUser, gPassword, "TAPI")
                If cRes.Success Then
                    DebugOutput(1, "Reconnected")
                    ' Passing False reconciles the device list instead of rebuilding it, so
                    ' m_DeviceList positions stay the same.
                    PostSessionConnect(False)
                    ' Monitors belong to the old session, so each live object gets its monitors
                    ' again, named with its handle, for example UC-DEV-4097 and UC-CONN-4097 for
                    ' handle &H1001.
                    SyncLock m_ObjectsSync
                        For icount As Integer = 0 To UBound(TapiObjects) - 1
                            If TapiObjects(icount) IsNot Nothing Then
                                Dim lHandle As Integer = TapiObjects(icount).Handle
                                Dim cObject As dbPacket = TapiObjects(icount).oObject
                                ' In this mode only the connection monitor is set up, and without
                                ' initial values.
                                If m_Special = specialAM Then
                                    cRes = m_Session.dbMonitor("CONNECTION", "UC-CONN-" & lHandle, New dbFilter("DeviceId", cObject.Id), Nothing, New dbFields("All,Call\All"), Nothing, "IGNORE", Nothing)
                                Else
                                    cRes = m_Session.dbMonitor("DEVICE", "UC-DEV-" & lHandle, New dbFilter("Id", cObject.Id), Nothing, New dbFields("State"), New dbOptions("InitialValues"), "IGNORE", Nothing)
                                    cRes = m_Session.dbMonitor("CONNECTION", "UC-CONN-" & lHandle, New dbFilter("DeviceId", cObject.Id), Nothing, New dbFields("All,Call\All"), New dbOptions("InitialValues"), "IGNORE", Nothing)
                                End If

                            End If
                        Next
                    End SyncLock
                Else
                    DebugOutput(2, "Reconnect failed")
                End If
            End If
        Loop

    End Sub

    Public Sub PostSessionConnect(ByVal bInitial As Boolean)

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.PostSessionConnect", Err)
        Resume Next
lNext:

        Dim cRes As dbResult
        Dim cFilter As New dbFilter

        m_LicenseReq = 0
        m_LicenseRes = 1
        ' A configured DeviceId limits loading to that one device; otherwise class DE is loaded,
        ' plus DA and DV unless m_Special equals specialADP.
        If Len(gDeviceId) > 0 Then
            ' Only 1 device requested
            cFilter = New dbFilter("Id", gDeviceId)
        Else
            ' Normal operation
            cFilter = New dbFilter("ClassType", "DE")   ' device entity
            If m_Special <> specialADP Then
                cFilter.Add("ClassType", "DA")          ' Line
            End If
            If m_Special <> specialADP Then
                cFilter.Add("ClassType", "DV")          ' virtual line
            End If
        End If
        m_Entities = m_Session.dbGetEntities("DEVICE", cFilter, New dbFields("Id,ShortName,Name,Department,DndState,ForwardState,AgentState,Equipment\Name,Equipment\PBXFullType,Equipment\LocationAreaId"), True)
        ' If the query returns nothing, the device list and options stay as they were.
        If m_Entities Is Nothing Then Exit Sub
        m_Entities.Sort("ShortName", True)
        ' First connect: position i of the device list holds sorted entity i.
        If bInitial = True Then
            ReDim m_DeviceList(m_Entities.Count - 1)
            For icount As Integer = 0 To m_Entities.Count - 1
                m_DeviceList(icount).Index = icount
                m_DeviceList(icount).DeviceIndex = icount
                m_DeviceList(icount).Id = m_Entities(icount).Id
                m_DeviceList(icount).ShortName = CStr(m_Entities(icount).Value("ShortName", Nothing))
                m_DeviceList(icount).Name = CStr(m_Entities(icount).Value("Name", Nothing))
            Next
        Else
            ' Reconnect: mark every live entry -2, give each one still returned its new entity
            ' index, report unmatched entities through m_Entities_Added, and report entries still
            ' at -2 through m_Entities_Removed, setting them to -1. Example: list A,B with server
            ' now returning B,C gives A removed (-1), B index 0, C added. Entries already at -1
            ' fail the >= 0 test, so a removed device is reported once.
            For icount As Integer = 0 To UBound(m_DeviceList)
                If m_DeviceList(icount).Index >= 0 Then m_DeviceList(icount).Index = -2
            Next
            For icount As Integer = 0 To m_Entities.Count - 1
                For ix As Integer = 0 To UBound(m_DeviceList)
                    If m_DeviceList(ix).Id = m_Entities(icount).Id Then
                        m_DeviceList(ix).Index = icount
                        'device kan opnieuw aangemeld zijn
                        m_DeviceList(ix).ShortName = CStr(m_Entities(icount).Value("ShortName", Nothing))
                        m_DeviceList(ix).Name = CStr(m_Entities(icount).Value("Name", Nothing))
                        ' Skip the Added call once a matching device is found.
                        GoTo lNextEntity
                    End If
                Next
                m_Entities_Added(m_Entities(icount).Id, m_Entities(icount))
lNextEntity:
            Next
            For icount As Integer = 0 To UBound(m_DeviceList)
                If m_DeviceList(icount).Index = -2 Then
                    If Len(m_DeviceList(icount).Id) > 0 Then m_Entities_Removed(m_DeviceList(icount).Id)
                    m_DeviceList(icount).Index = -1
                End If
            Next
        End If

        ' Options from the TAPIOPTIONS system page; a missing value falls back to the current
        ' setting, which is passed as the default.
        cRes = m_Session.dbGet("SYSTEMPAGE", New dbFilter("Id", "TAPIOPTIONS"))
        m_SpecialNumberName = IsTrue(cRes.FirstEntity.Value("NumberAsName", m_SpecialNumberName))
        m_SpecialRePresentTransfer = IsTrue(cRes.FirstEntity.Value("NewTransfer", m_SpecialRePresentTransfer))

        cRes = m_Session.dbCommand("SESSION", "GetLocations", Nothing)
        ' Cache the Locations sub-packet from the session's GetLocations command.
        gLocations = cRes.Packet.SubPacket("Locations", False)

    End Sub

    ''' <summary>
    ''' Registers a packet and returns its handle. A non-line object is matched by Id first: an
    ''' entry with that Id whose State is not COMPLETED is reused, its line fields and EventProc are
    ''' replaced, and its existing handle is returned, so one active call keeps one handle. A Line
    ''' always gets a new entry. The first free slot found is reused; otherwise the array grows by
    ''' one. Example: with slots 0 and 1 filled and spare slot 2, iNew becomes 2, the array grows to
    ''' 0..3, and 3 is the new spare.
    ''' </summary>
    Public Function AddObject(ByVal sType As String, ByVal xPacket As dbPacket, ByVal iLineHandle As Integer, ByVal iLineIndex As Integer, ByVal iLineInstance As Integer, Optional ByVal EventProc As Interfaces.LineEvent_Delegate64 = Nothing) As Integer

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.AddObject", Err)
        Resume Next
lNext:

        Dim sId As String = xPacket.Id
        Dim iInd As Integer
        Dim iNew As Integer = -1
        Dim cTapiObject As TapiObject
        SyncLock m_ObjectsSync
            If sType <> "Line" Then
                For iInd = 0 To UBound(TapiObjects) - 1
                    If TapiObjects(iInd) Is Nothing Then
                        If iNew = -1 Then iNew = iInd 'found a free spot
                    ElseIf TapiObjects(iInd).Id = sId Then
                        If TapiObjects(iInd).oObject.Value("State", Nothing) <> "COMPLETED" Then
                            TapiObjects(iInd).LineHandle = iLineHandle
                            TapiObjects(iInd).LineIndex = iLineIndex
                            TapiObjects(iInd).LineInstance = iLineInstance
                            TapiObjects(iInd).EventProc = EventProc
                            Return TapiObjects(iInd).Handle
                        End If
                    End If

                Next
            End If
            If iNew = -1 Then
                'no free spot found, we will add to list
                iNew = UBound(TapiObjects)
                ReDim Preserve TapiObjects(iNew + 1)
            End If
            'add new one
            cTapiObject = New TapiObject

            If sType = "Line" Then
                m_NextLineHandle += 1
                If m_NextLineHandle >= &H5FFF Then
                    m_NextLineHandle = &H1000
                End If
                cTapiObject.Handle = m_NextLineHandle
            Else
                m_NextCallHandle += 1
                If m_NextCallHandle >= &HFFFF Then
                    m_NextCallHandle = &H6000
                End If
                cTapiObject.Handle = m_NextCallHandle
            End If
            cTapiObject.Type = sType
            cTapiObject.Id = sId
            cTapiObject.LineHandle = iLineHandle
            cTapiObject.LineIndex = iLineIndex
            cTapiObject.LineInstance = iLineInstance
            cTapiObject.oObject = xPacket
            cTapiObject.EventProc = EventProc
            TapiObjects(iNew) = cTapiObject

            Return cTapiObject.Handle
        End SyncLock

        Return -1

    End Function

    ''' <summary>
    ''' Linear search of the live entries; returns the first entry with the handle, or Nothing.
    ''' </summary>
    Public Function FetchObject(ByVal iHandle As Integer) As TapiObject

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.FetchObject", Err)
        Resume Next
lNext:

        SyncLock m_ObjectsSync
            For iInd As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(iInd) IsNot Nothing Then
                    If TapiObjects(iInd).Handle = iHandle Then
                        Return TapiObjects(iInd)
                    End If
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Looks up by server Id but skips entries whose State is COMPLETED, so a finished call is not
    ''' returned in place of an active one with the same Id.
    ''' </summary>
    Public Function FetchObject(ByVal sId As String) As TapiObject

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.FetchObject", Err)
        Resume Next
lNext:

        SyncLock m_ObjectsSync
            For iInd As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(iInd) IsNot Nothing Then
                    If TapiObjects(iInd).Id = sId Then
                        If TapiObjects(iInd).oObject.Value("State", Nothing) <> "COMPLETED" Then
                            Return TapiObjects(iInd)
                        End If
                    End If
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears the slot so AddObject can reuse it; the array never shrinks. Returns False when no
    ''' live entry has the handle.
    ''' </summary>
    Public Function RemoveObject(ByVal iHandle As Integer) As Boolean

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.RemoveObject", Err)
        Resume Next
lNext:

        SyncLock m_ObjectsSync
            For iInd As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(iInd) IsNot Nothing Then
                    If TapiObjects(iInd).Handle = iHandle Then
                        TapiObjects(iInd) = Nothing
                        Return True
                    End If
                End If
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears only the first live entry with the Id, whatever its State.
    ''' </summary>
    Public Function RemoveObject(ByVal sId As String) As Boolean

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.RemoveObject", Err)
        Resume Next
lNext:

        SyncLock m_ObjectsSync
            For iInd As Integer = 0 To UBound(TapiObjects) - 1
                If TapiObjects(iInd) IsNot Nothing Then
                    If TapiObjects(iInd).Id = sId Then
                        TapiObjects(iInd) = Nothing
                        Return True
                    End If
                End If
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes each character's UTF-16 code into mem from iOffset, then a 0, and returns the
    ''' starting offset; iOffset ends two past the terminator.
    ''' </summary>
    Public Function AddNextDataW_notused(ByRef mem() As Short, ByRef iOffset As Integer, ByVal sText As String) As Integer

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.AddNextData", Err)
        Resume Next
lNext:

        Dim iRet As Integer
        iRet = iOffset

        Dim iInd As Integer
        For iInd = 1 To Len(sText)
            mem(iOffset) = AscW(Mid(sText, iInd, 1))
            iOffset += 1
        Next
        mem(iOffset) = 0
        iOffset += 2

        Return iRet

    End Function

    ''' <summary>
    ''' Copies sText into mem at iOffset and terminates it, returning the offset where the string
    ''' starts and setting iSize to the chars written. With bWide each character is followed by
    ''' Chr(0) and the terminator takes two chars.
    ''' </summary>
    Public Function AddNextData(ByVal bWide As Boolean, ByRef mem() As Char, ByRef iOffset As Integer, ByRef iSize As Integer, ByVal sText As String, Optional ByVal iMax As Integer = 999) As Integer

        On Error GoTo lError
        GoTo lNext
lError:
        HandleError("Tapi32.AddNextData", Err)
        Resume Next
lNext:

        ' Two slots below iMax are held back for the terminator: text stops once iOffset reaches
        ' iMax - 2, and nothing is written if it already starts there, returning 0 with iSize 0.
        ' Example: bWide True, sText AB, iOffset 0 writes A,0,B,0,0,0, leaves iOffset and iSize at
        ' 6 and returns 0.
        iMax -= 2
        Dim iRet As Integer
        iRet = iOffset
        iSize = 0
        If iOffset >= iMax Then Return 0

        Dim iInd As Integer
        For iInd = 1 To Len(sText)
            If iOffset >= iMax Then Exit For
            mem(iOffset) = Mid(sText, iInd, 1)
            iOffset += 1
            iSize += 1
            If bWide Then
                mem(iOffset) = Chr(0)
                iOffset += 1
                iSize += 1
            End If
        Next
        mem(iOffset) = Chr(0)
        iOffset += 1
        iSize += 1
        If bWide Then
            mem(iOffset) = Chr(0)
            iOffset += 1
            iSize += 1
        End If

        Return iRet

    End Function

End Class
