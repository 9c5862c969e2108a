' Stand-in for the maker's UCClient library, which can't be had here (see README): the packet
' types that Tapi32 calls. A dbPacket holds named values and named sub-packets, addressed with
' "\"-separated paths, and travels to and from the stand-in server in stubs/UCServer.

Public Class dbPacket
    Private ReadOnly m_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Subs As New Dictionary(Of String, dbPacket)(StringComparer.OrdinalIgnoreCase)

    Public Property Name As String = ""

    Public Sub New()
    End Sub

    Public Sub New(sName As String)
        Name = sName
    End Sub

    ''' <summary>Takes the values from "Id=..,State=..,DeviceId=.." pairs.</summary>
    Public Sub New(sName As String, sValues As String)
        Name = sName
        For Each sPair As String In sValues.Split(","c)
            Dim i As Integer = sPair.IndexOf("="c)
            If i > 0 Then Value(sPair.Substring(0, i)) = sPair.Substring(i + 1)
        Next
    End Sub

    ''' <summary>The value at a "\" path, or oDefault when it is missing. Setting Nothing removes it.</summary>
    Public Property Value(sPath As String, Optional oDefault As Object = Nothing) As Object
        Get
            Dim parts() As String = sPath.Split("\"c)
            Dim owner As dbPacket = Walk(parts, parts.Length - 1, False)
            Dim s As String = Nothing
            If owner IsNot Nothing Then
                SyncLock owner.m_Values
                    If owner.m_Values.TryGetValue(parts(parts.Length - 1), s) Then Return s
                End SyncLock
            End If
            Return oDefault
        End Get
        Set(value As Object)
            Dim parts() As String = sPath.Split("\"c)
            Dim owner As dbPacket = Walk(parts, parts.Length - 1, True)
            SyncLock owner.m_Values
                If value Is Nothing Then
                    owner.m_Values.Remove(parts(parts.Length - 1))
                Else
                    owner.m_Values(parts(parts.Length - 1)) = CStr(value)
                End If
            End SyncLock
        End Set
    End Property

    Public Property Id As String
        Get
            Return CStr(Value("Id", ""))
        End Get
        Set(value As String)
            Me.Value("Id") = value
        End Set
    End Property

    ''' <summary>True when the packet holds anything.</summary>
    Public ReadOnly Property Valid As Boolean
        Get
            Return Names.Count > 0 OrElse SubPackets.Count > 0
        End Get
    End Property

    Public Function SubPacket(sPath As String, bCreate As Boolean) As dbPacket
        Dim parts() As String = sPath.Split("\"c)
        Return Walk(parts, parts.Length, bCreate)
    End Function

    ''' <summary>Puts oPacket in as the sub-packet named by its Name, replacing one of that name.</summary>
    Public Sub SetSubPacket(oPacket As dbPacket)
        SyncLock m_Subs
            m_Subs(oPacket.Name) = oPacket
        End SyncLock
    End Sub

    Public Function Names() As List(Of String)
        SyncLock m_Values
            Return New List(Of String)(m_Values.Keys)
        End SyncLock
    End Function

    Public Function SubPackets() As List(Of dbPacket)
        SyncLock m_Subs
            Return New List(Of dbPacket)(m_Subs.Values)
        End SyncLock
    End Function

    Private Function Walk(parts() As String, iCount As Integer, bCreate As Boolean) As dbPacket
        Dim p As dbPacket = Me
        For i As Integer = 0 To iCount - 1
            Dim child As dbPacket = Nothing
            SyncLock p.m_Subs
                If Not p.m_Subs.TryGetValue(parts(i), child) Then
                    If Not bCreate Then Return Nothing
                    child = New dbPacket(parts(i))
                    p.m_Subs(parts(i)) = child
                End If
            End SyncLock
            p = child
        Next
        Return p
    End Function

    ''' <summary>Copies every value and sub-packet of oPacket into this one.</summary>
    Public Sub CopyFrom(oPacket As dbPacket)
        For Each sName As String In oPacket.Names
            Value(sName) = oPacket.Value(sName)
        Next
        For Each oSub As dbPacket In oPacket.SubPackets
            SetSubPacket(oSub.Clone)
        Next
    End Sub

    Public Function Clone() As dbPacket
        Dim p As New dbPacket(Name)
        p.CopyFrom(Me)
        Return p
    End Function

    Public Function DebugOutput(Optional sIndent As String = "") As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(sIndent).Append("[").Append(Name).AppendLine("]")
        For Each sName As String In Names()
            sb.Append(sIndent).Append("  ").Append(sName).Append("=").AppendLine(CStr(Value(sName)))
        Next
        For Each oSub As dbPacket In SubPackets()
            sb.Append(oSub.DebugOutput(sIndent & "  "))
        Next
        Return sb.ToString
    End Function

    ''' <summary>The wire form: name, values, then sub-packets.</summary>
    Public Sub Write(w As BinaryWriter)
        Dim sNames As List(Of String) = Names()
        Dim oSubs As List(Of dbPacket) = SubPackets()
        w.Write(Name)
        w.Write(sNames.Count)
        For Each sName As String In sNames
            w.Write(sName)
            w.Write(CStr(Value(sName, "")))
        Next
        w.Write(oSubs.Count)
        For Each oSub As dbPacket In oSubs
            oSub.Write(w)
        Next
    End Sub

    Public Shared Function Read(r As BinaryReader) As dbPacket
        Dim p As New dbPacket(r.ReadString())
        For i As Integer = 1 To r.ReadInt32()
            Dim sName As String = r.ReadString()
            p.m_Values(sName) = r.ReadString()
        Next
        For i As Integer = 1 To r.ReadInt32()
            p.SetSubPacket(Read(r))
        Next
        Return p
    End Function
End Class

Public Class dbValues
    Inherits dbPacket
End Class

Public Class Entity
    Inherits dbPacket

    Public Sub New(oPacket As dbPacket)
        MyBase.New(oPacket.Name)
        CopyFrom(oPacket)
    End Sub
End Class

''' <summary>Field = value conditions; a field given twice matches either value.</summary>
Public Class dbFilter
    Private ReadOnly m_Packet As New dbPacket("Filter")

    Public Sub New()
    End Sub

    Public Sub New(sField As String, oValue As Object)
        Add(sField, oValue)
    End Sub

    Public Sub Add(sField As String, oValue As Object)
        Dim p As New dbPacket(CStr(m_Packet.SubPackets.Count))
        p.Value("Field") = sField
        p.Value("Value") = CStr(oValue)
        m_Packet.SetSubPacket(p)
    End Sub

    Friend ReadOnly Property Packet As dbPacket
        Get
            Return m_Packet
        End Get
    End Property
End Class

''' <summary>A comma-separated list of field names.</summary>
Public Class dbFields
    Friend ReadOnly List As String

    Public Sub New(sList As String)
        List = sList
    End Sub
End Class

''' <summary>A comma-separated list of options, such as InitialValues.</summary>
Public Class dbOptions
    Friend ReadOnly List As String

    Public Sub New(sList As String)
        List = sList
    End Sub
End Class

Public Class dbResult
    Public Property Success As Boolean
    Public Property Pending As Boolean
    Public Property ErrorCode As String = ""
    Public Property ErrorText As String = ""
    Public Property Packet As New dbPacket("Result")
    Friend ReadOnly EntityList As New List(Of dbPacket)

    ''' <summary>The first entity found, or an empty packet when there is none.</summary>
    Public ReadOnly Property FirstEntity As dbPacket
        Get
            If EntityList.Count = 0 Then Return New dbPacket
            Return EntityList(0)
        End Get
    End Property

    Public ReadOnly Property Value(sName As String, Optional oDefault As Object = Nothing) As Object
        Get
            Return Packet.Value(sName, oDefault)
        End Get
    End Property

    Public Function DebugOutput() As String
        Return "Success=" & Success & ", ErrorCode=" & ErrorCode & ", ErrorText=" & ErrorText & vbCrLf & Packet.DebugOutput("  ")
    End Function
End Class
