' Stand-in for the maker's UCClient library, which can't be had here (see README): a list of
' entities from the server. A live list is kept up to date by its Session, which raises Added,
' Removed and Updated when the server reports a change to an entity that the list holds.

Public Class Entities
    Implements IDisposable

    Public Event Added(sEntityId As String, oEntity As dbPacket)
    Public Event Removed(sEntityId As String)
    Public Event Updated(sEntityId As String, oEntity As Entity, sChanges As String)

    Private ReadOnly m_Items As New List(Of dbPacket)
    Friend ListId As String = ""
    Friend Owner As Session

    Public Sub Add(oEntity As dbPacket)
        SyncLock m_Items
            m_Items.Add(oEntity)
        End SyncLock
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>The entity at this place, or Nothing past the end.</summary>
    Default Public ReadOnly Property Item(iIndex As Integer) As dbPacket
        Get
            SyncLock m_Items
                If iIndex < 0 OrElse iIndex >= m_Items.Count Then Return Nothing
                Return m_Items(iIndex)
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(sId As String) As dbPacket
        Get
            SyncLock m_Items
                Return m_Items.Find(Function(p) String.Equals(p.Id, sId, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Get
    End Property

    Public Sub Sort(sField As String, bAscending As Boolean)
        SyncLock m_Items
            Dim sorted As List(Of dbPacket) = If(bAscending,
                m_Items.OrderBy(Function(p) CStr(p.Value(sField, "")), StringComparer.Ordinal).ToList(),
                m_Items.OrderByDescending(Function(p) CStr(p.Value(sField, "")), StringComparer.Ordinal).ToList())
            m_Items.Clear()
            m_Items.AddRange(sorted)
        End SyncLock
    End Sub

    Friend Sub OnAdded(oEntity As dbPacket)
        Dim e As New Entity(oEntity)
        Add(e)
        RaiseEvent Added(e.Id, e)
    End Sub

    Friend Sub OnRemoved(sId As String)
        SyncLock m_Items
            m_Items.RemoveAll(Function(p) String.Equals(p.Id, sId, StringComparison.OrdinalIgnoreCase))
        End SyncLock
        RaiseEvent Removed(sId)
    End Sub

    ''' <summary>The entity is changed in place, so whoever holds it sees the new values.</summary>
    Friend Sub OnUpdated(oValues As dbPacket, sChanges As String)
        Dim e As dbPacket = Item(oValues.Id)
        If e Is Nothing Then Return
        e.CopyFrom(oValues)
        RaiseEvent Updated(e.Id, TryCast(e, Entity), sChanges)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Owner IsNot Nothing Then Owner.EndList(Me)
        Owner = Nothing
    End Sub
End Class
