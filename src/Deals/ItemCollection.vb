' Collection of deal slots that raises CollectionChanging before each change and CollectionChanged
' after it, both with the same event data. A throw from a Changing handler stops the change before
' it happens. A throw from a Changed handler undoes the change through the base methods, which
' raise no further events, and is then rethrown.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace Deals

    Public Class ItemCollection
        Inherits Collection(Of Item)
        Implements INotifyCollectionChanged
        ''' <summary>
        ''' Called prior to notification of a modification to this collection.
        ''' </summary>
        Public Event CollectionChanging As NotifyCollectionChangedEventHandler

        ''' <summary>
        ''' Raises the <see cref="CollectionChanging"/> event.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanging(ByVal e As NotifyCollectionChangedEventArgs)
            RaiseEvent CollectionChanging(Me, e)
        End Sub

        ''' <summary>
        ''' Notifies listeners of a modification to this collection.
        ''' </summary>
        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        ''' <summary>
        ''' Raises the <see cref="CollectionChanged"/> event.
        ''' </summary>
        Protected Overridable Sub OnCollectionChanged(ByVal e As NotifyCollectionChangedEventArgs)
            RaiseEvent CollectionChanged(Me, e)
        End Sub

        Protected Overrides Sub ClearItems()
            ' An empty collection gives a zero-length array here, so the rollback loop then does
            ' nothing.
            Dim oldItems(Me.Count - 1) As Item
            Me.Items.CopyTo(oldItems, 0)
            ' Reset carries no item list, so listeners that need the old items must read them
            ' during CollectionChanging.
            Dim e As NotifyCollectionChangedEventArgs = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset)
            OnCollectionChanging(e)
            MyBase.ClearItems()
            Try
                OnCollectionChanged(e)
            Catch
                For i As Integer = 0 To oldItems.Length - 1
                    MyBase.InsertItem(i, oldItems(i))
                Next
                Throw
            End Try
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Item)
            ' Add events carry the new item and its index.
            Dim e As NotifyCollectionChangedEventArgs = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index)
            OnCollectionChanging(e)
            MyBase.InsertItem(index, item)
            Try
                OnCollectionChanged(e)
            Catch
                MyBase.RemoveItem(index)
                Throw
            End Try
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Dim item As Item = Me.Items(index)
            Dim e As NotifyCollectionChangedEventArgs = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index)
            OnCollectionChanging(e)
            MyBase.RemoveItem(index)
            Try
                OnCollectionChanged(e)
            Catch
                MyBase.InsertItem(index, item)
                Throw
            End Try
        End Sub

        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Item)
            Dim oldItem As Item = Me.Items(index)
            ' Replace events carry both items, so a listener can undo the old item and then apply
            ' the new one.
            Dim e As NotifyCollectionChangedEventArgs = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, item, oldItem, index)
            OnCollectionChanging(e)
            MyBase.SetItem(index, item)
            Try
                OnCollectionChanged(e)
            Catch ex As Exception
                ' Puts the old item back without raising events.
                MyBase.SetItem(index, oldItem)
                Throw
            End Try
        End Sub
    End Class

End Namespace
