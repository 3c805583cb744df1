Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' Wraps a Dictionary and raises CollectionChanged on add, replace, remove and clear so bound views
''' refresh. PropertyChanged is never raised here. Most flag, sync and IEditableCollectionView
''' members throw NotSupportedException.
''' </summary>
Public Class observableDictionary(Of TKey, TValue)
    Implements IDictionary
    Implements INotifyCollectionChanged
    Implements INotifyPropertyChanged
    Implements ICollection(Of KeyValuePair(Of TKey, TValue))
    Implements IEditableCollectionView

    ''' <summary>
    ''' CollectionChanged is raised only through OnCollectionChanged, and always after the backing
    ''' dictionary has changed, so a handler that reads this collection sees the new state.
    ''' </summary>
    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' The setter and Add call each other. Add passes an existing key here, and this setter passes
    ''' a missing key to Add, so each assignment ends in exactly one event and never loops.
    ''' </summary>
    Public Property Item(ByVal key As Object) As Object Implements IDictionary.Item
        Get
            ' key is converted to TKey. A missing key throws KeyNotFoundException.
            Return [base](key)
        End Get
        Set(ByVal value As Object)
            ' A key not yet present is added, with an Add event.
            If Not [base].ContainsKey(key) Then
                ' Add checks the key again and raises its own Add event. Exit Property stops the
                ' Replace event below from also firing.
                Add(key, value)
                Exit Property
            End If
            ' The old value must be read before the assignment overwrites it, because the Replace
            ' event reports both pairs. For example, setting key "a" from 1 to 2 raises Replace
            ' with new item ("a",2) and old item ("a",1).
            Dim oldValue As TValue = [base](key)
            [base](key) = value
            ' No index is passed, so listeners get only the new and old pairs and must find the
            ' entry by key.
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, New KeyValuePair(Of TKey, TValue)(key, value), New KeyValuePair(Of TKey, TValue)(key, oldValue)))
        End Set
    End Property

    ''' <summary>
    ''' Returns the dictionary's own key collection, not a snapshot, so it reflects later adds and
    ''' removes.
    ''' </summary>
    Public ReadOnly Property Keys As ICollection Implements IDictionary.Keys
        Get
            Return [base].Keys
        End Get
    End Property

    ''' <summary>
    ''' Like Keys, this is the dictionary's live value collection, in the same order as Keys.
    ''' </summary>
    Public ReadOnly Property Values As ICollection Implements IDictionary.Values
        Get
            Return [base].Values
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements IDictionary.IsReadOnly
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property IsFixedSize As Boolean Implements IDictionary.IsFixedSize
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    ''' <summary>
    ''' key and value are converted to TKey and TValue when they are handed to the dictionary. A
    ''' failed conversion throws before any event is raised.
    ''' </summary>
    Public Sub Add(key As Object, value As Object) Implements IDictionary.Add
        ' An existing key goes through Item, which raises a Replace event and no Add event.
        If Not [base].Keys.Contains(key) Then
            [base].Add(key, value)
            ' The event item is a KeyValuePair, the same shape enumeration yields, so listeners
            ' can match added items against enumerated ones.
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, New KeyValuePair(Of TKey, TValue)(key, value)))
        Else
            Item(key) = value
        End If
    End Sub

    Public Sub Clear() Implements IDictionary.Clear
        ' The dictionary is emptied before Reset is raised, so a handler that rereads the
        ' collection finds it empty.
        [base].Clear()
        ' Reset carries no items, so listeners must reread the whole collection.
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Sub Remove(key As Object) Implements IDictionary.Remove
        ' A missing key removes nothing and raises no event.
        If Not [base].ContainsKey(key) Then Exit Sub
        ' The value is fetched before removal so the Remove event can report the full pair. After
        ' removal the lookup would throw KeyNotFoundException.
        Dim value As TValue = [base].Item(key)
        Dim removed As Boolean = [base].Remove(key)
        ' Like Replace, the Remove event carries no index.
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, New KeyValuePair(Of TKey, TValue)(key, value)))
    End Sub

    ''' <summary>
    ''' Tests the key only. The KeyValuePair overload of Contains also compares the value.
    ''' </summary>
    Public Function Contains(key As Object) As Boolean Implements IDictionary.Contains
        Return [base].ContainsKey(key)
    End Function

    Public Function GetEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
        ' Dictionary's enumerator implements IDictionaryEnumerator. Its untyped Current yields
        ' KeyValuePair entries, not DictionaryEntry.
        Return DirectCast([base].GetEnumerator, IDictionaryEnumerator)
    End Function

    ''' <summary>
    ''' Both Count members read the same dictionary, so the non-generic and generic interfaces
    ''' always agree.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            Return [base].Count
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    ''' <summary>
    ''' Private members like this one can be reached only through a cast to the interface they
    ''' implement.
    ''' </summary>
    Private ReadOnly Property GenericCollection_Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
        Get
            Return [base].Count
        End Get
    End Property

    Private ReadOnly Property GenericCollection_IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    ''' <summary>
    ''' The editing members from here on are not supported. A view or grid that edits through them
    ''' gets NotSupportedException.
    ''' </summary>
    Public Property NewItemPlaceholderPosition As NewItemPlaceholderPosition Implements IEditableCollectionView.NewItemPlaceholderPosition
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As NewItemPlaceholderPosition)
            Throw New NotSupportedException()
        End Set
    End Property

    Public ReadOnly Property CanAddNew As Boolean Implements IEditableCollectionView.CanAddNew
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property IsAddingNew As Boolean Implements IEditableCollectionView.IsAddingNew
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property CurrentAddItem As Object Implements IEditableCollectionView.CurrentAddItem
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property CanRemove As Boolean Implements IEditableCollectionView.CanRemove
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property CanCancelEdit As Boolean Implements IEditableCollectionView.CanCancelEdit
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property IsEditingItem As Boolean Implements IEditableCollectionView.IsEditingItem
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property CurrentEditItem As Object Implements IEditableCollectionView.CurrentEditItem
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    ''' <summary>
    ''' Goes through the untyped Add, so a pair whose key already exists replaces the stored value
    ''' and raises Replace, instead of throwing as Dictionary.Add would.
    ''' </summary>
    Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
        Add(item.Key, item.Value)
    End Sub

    ''' <summary>
    ''' Both CopyTo overloads throw, so any code that copies this collection must enumerate it
    ''' instead.
    ''' </summary>
    Public Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
        Throw New NotSupportedException()
    End Sub

    Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Calling Clear through the generic interface still raises the single Reset event.
    ''' </summary>
    Private Sub GenericCollection_Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
        Clear()
    End Sub

    Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
        ' True only when the key is present and its stored value equals the given value.
        Return [base].Contains(item)
    End Function

    ''' <summary>
    ''' Example: with ("a",1) stored, Remove(("a",2)) returns False and leaves the entry in place.
    ''' Remove(("a",1)) removes it and raises a Remove event.
    ''' </summary>
    Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
        ' Only a pair whose key and value are both stored is removed; otherwise False.
        If Not Contains(item) Then Return False
        ' Delegates to the key overload so the Remove event is built in one place. The Contains
        ' check above guarantees the key is present there.
        Remove(item.Key)
        Return True
    End Function

    Private Function GenericEnumerable_GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        ' The boxed Dictionary enumerator also implements IEnumerator(Of KeyValuePair), so this
        ' cast succeeds.
        Return DirectCast(GetEnumerator(), IEnumerator(Of KeyValuePair(Of TKey, TValue)))
    End Function

    ''' <summary>
    ''' Non-generic enumeration uses the same dictionary enumerator, so it also yields boxed
    ''' KeyValuePair items.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Only changes made through this class raise notifications on this store.
    ''' </summary>
    Private [base] As New Dictionary(Of TKey, TValue)
    ''' <summary>
    ''' Every change notification passes through here. RaiseEvent does nothing when no handler is
    ''' attached, so changes made before any view binds are not reported.
    ''' </summary>
    Private Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        RaiseEvent CollectionChanged(Me, e)
    End Sub

    Public Function AddNew() As Object Implements IEditableCollectionView.AddNew
        Throw New NotSupportedException()
    End Function

    Public Sub CommitNew() Implements IEditableCollectionView.CommitNew
        Throw New NotSupportedException()
    End Sub

    Public Sub CancelNew() Implements IEditableCollectionView.CancelNew
        Throw New NotSupportedException()
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IEditableCollectionView.RemoveAt
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' This member is private, so calling Remove on the class itself picks the key or KeyValuePair
    ''' overload. Only callers holding an IEditableCollectionView reach this throwing version.
    ''' </summary>
    Private Sub IEditableCollectionView_Remove(item As Object) Implements IEditableCollectionView.Remove
        Throw New NotSupportedException()
    End Sub

    Public Sub EditItem(item As Object) Implements IEditableCollectionView.EditItem
        Throw New NotSupportedException()
    End Sub

    Public Sub CommitEdit() Implements IEditableCollectionView.CommitEdit
        Throw New NotSupportedException()
    End Sub

    Public Sub CancelEdit() Implements IEditableCollectionView.CancelEdit
        Throw New NotSupportedException()
    End Sub

End Class
