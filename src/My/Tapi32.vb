' Holds the shared application settings instance, version-string helpers and a hidden native
' window that receives WM_COPYDATA messages, copies six integers from the payload and passes them
' to the gEventProc delegate. Version strings are built from a fixed "3.2." prefix plus Minor and
' Revision.
Imports System.Runtime.InteropServices
Imports UCClient

Namespace My
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single instance so settings reads and writes from several threads are
    ''' serialized.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class
End Namespace

Public Module modVersion
    '// Application Major Version
    Public Const Major As String = "3.2"

    '// Application Minor Version
    Public Const Minor As Integer = 1

    '// Application Revision Version
    Public Const Revision As Integer = 18587

    Public Function GetVersion() As String
        Return "3.2." & Minor
    End Function

    Public Function GetVersionFull() As String
        ' With Minor 1 and Revision 18587 this returns "3.2.1.18587".
        Return "3.2." & Minor & "." & Revision
    End Function
End Module

Friend Class frmHidden

    Inherits NativeWindow

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        On Error GoTo errHandler
        ' Six slots, indices 0 to 5, match the six values copied and passed to the delegate.
        Dim EventBuffer(5) As Integer


        If m.Msg = WM_COPYDATA Then
            Dim cdXfer As CopyData = m.GetLParam(GetType(CopyData))
            ' Only payloads tagged &H38D are decoded; any other copy-data message is ignored and
            ' never reaches the base handler.
            If cdXfer.dwData = &H38D Then
                Marshal.Copy(cdXfer.lpData, EventBuffer, 0, 6)
                DebugOutput(2, "WndEvent: " & (EventBuffer(0)) & ", Msg: " & EventBuffer(1) & ", Inst: " & EventBuffer(2) & ", P1: " & EventBuffer(3) & ", P2: " & EventBuffer(4) & ", P3: " & EventBuffer(5) & ", ThreadId: " & System.Threading.Thread.CurrentThread.ManagedThreadId)
                ' Masking with &HFFFFFFFFL widens each signed Integer to Long and keeps its low 32
                ' bits, so -1 becomes 4294967295; without the mask, CUInt(-1) would overflow.
                gEventProc.DynamicInvoke(CUInt(EventBuffer(0) And &HFFFFFFFFL), CUInt(EventBuffer(1) And &HFFFFFFFFL), CUInt(EventBuffer(2) And &HFFFFFFFFL), CType(CULng(EventBuffer(3) And &HFFFFFFFFL), UIntPtr), CType(CULng(EventBuffer(4) And &HFFFFFFFFL), UIntPtr), CType(CULng(EventBuffer(5) And &HFFFFFFFFL), UIntPtr))
            End If

        Else
            MyBase.WndProc(m)
        End If

        Exit Sub

errHandler:
        HandleError("frmHidden.WndProc", Err)
        ' Resume Next continues after the failing line, so an error is logged instead of
        ' propagating out of the window procedure.
        Resume Next
    End Sub
End Class
