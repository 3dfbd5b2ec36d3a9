''' <summary>
''' Wraps a generic list of BusinessObject behind the non-generic IList interface so that each
''' change made through it also calls the two overridable hooks. Add, Insert and the indexer setter
''' call OnItemAdded after the list has changed. Clear, Remove, RemoveAt and the indexer setter call
''' OnItemRemoved, so a derived class can attach or detach per-item state. Each IList member that
''' takes an Object casts it to BusinessObject, so a value of another type throws
''' InvalidCastException before the list changes. Items returns the same list instance, and changes
''' made directly on it do not call either hook.
''' </summary>
Public Class BusinessObjectCollection
    '---------------------------------------------------------------------
    ' Usage: Collection for working with Business Objects
    '---------------------------------------------------------------------

    Implements Collections.IList



    ''' <summary>
    ''' Backing store for every member here; Items hands out this same instance rather than a copy
    ''' of its contents.
    ''' </summary>
    Dim m_colDataObjects As New Generic.List(Of BusinessObject)

    Public ReadOnly Property Items() As Generic.List(Of BusinessObject)
        Get
            Return m_colDataObjects
        End Get
    End Property

#Region "IList Shared Implementation"
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' The Array argument must really be a BusinessObject array or an array of a derived type;
        ' any other array type makes the cast throw before anything is copied.
        m_colDataObjects.CopyTo(CType(array, BusinessObject()), index)
    End Sub
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return m_colDataObjects.Count
        End Get
    End Property
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "IEnumerable Shared Implementation"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return DirectCast(m_colDataObjects.GetEnumerator, System.Collections.IEnumerator)
    End Function
#End Region

#Region "IList Explicit Implementation"
    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        m_colDataObjects.Add(CType(value, BusinessObject))
        ' The hook runs only after the item is stored, so an override already sees it in the list
        ' and counted in Count.
        OnItemAdded(CType(value, BusinessObject))
        ' Returns the new item's position: adding to a list of 3 items makes Count 4, so the
        ' result is 3.
        Return m_colDataObjects.Count - 1
    End Function
    Public Sub Clear() Implements System.Collections.IList.Clear
        ' Snapshot the items first so OnItemRemoved is called for each former item after the list
        ' is already empty, and so an override that changes the live list cannot disturb the loop.
        Dim vbuf As New Generic.List(Of BusinessObject)
        vbuf.AddRange(m_colDataObjects)
        m_colDataObjects.Clear()
        For Each currItem As BusinessObject In vbuf
            OnItemRemoved(currItem)
        Next
    End Sub
    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return m_colDataObjects.Contains(CType(value, BusinessObject))
    End Function
    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return m_colDataObjects.IndexOf(CType(value, BusinessObject))
    End Function
    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        m_colDataObjects.Insert(index, CType(value, BusinessObject))
        OnItemAdded(CType(value, BusinessObject))
    End Sub
    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property
    Default Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return m_colDataObjects(index)
        End Get
        Set(ByVal Value As Object)
            ' Keep the displaced item so OnItemRemoved can be called for it after the swap,
            ' followed by OnItemAdded for the new value; an out-of-range index throws here, before
            ' any change.
            Dim obj As BusinessObject = m_colDataObjects(index)
            m_colDataObjects(index) = CType(Value, BusinessObject)
            OnItemRemoved(obj)
            OnItemAdded(CType(Value, BusinessObject))
        End Set
    End Property
    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        m_colDataObjects.Remove(CType(value, BusinessObject))
        OnItemRemoved(CType(value, BusinessObject))
    End Sub
    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        ' Read the item before removal because the index no longer points at it afterwards; an
        ' out-of-range index throws here and leaves the list unchanged.
        Dim obj As BusinessObject = m_colDataObjects(index)
        m_colDataObjects.RemoveAt(index)
        OnItemRemoved(obj)
    End Sub

#End Region
    ' Overridable extensibility points for derived classes, called when items are added or removed
    Protected Overridable Sub OnItemAdded(ByVal item As BusinessObject)
    End Sub
    ''' <summary>
    ''' Both hooks do nothing by default; the typed collection overrides them to attach and detach
    ''' items.
    ''' </summary>
    Protected Overridable Sub OnItemRemoved(ByVal item As BusinessObject)
    End Sub

End Class
