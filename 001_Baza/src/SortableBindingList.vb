Imports System.ComponentModel

''' <summary>
''' A BindingList that a grid can sort by clicking a column: the list is sorted by the value of
''' the chosen property, ascending or descending.
''' </summary>
Public Class SortableBindingList(Of T)
    Inherits BindingList(Of T)

    ''' <summary>
    ''' All three are set together in ApplySortCore; RemoveSortCore clears the flag and the property
    ''' but keeps the last direction.
    ''' </summary>
    Private _Sortirano As Boolean
    Private _SmjerSortiranja As ListSortDirection
    Private _PropertySortiranja As PropertyDescriptor

    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        Get
            Return _Sortirano
        End Get
    End Property

    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            Return _SmjerSortiranja
        End Get
    End Property

    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            Return _PropertySortiranja
        End Get
    End Property

    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
        ' The cast needs the backing store to be a List(Of T), as it is for a list built with the
        ' parameterless constructor; sorting it in place raises no per-item change events.
        Dim lista As List(Of T) = CType(Items, List(Of T))
        lista.Sort(Function(a As T, b As T)
                       ' Comparer.Default compares the two property values, with Nothing ordering
                       ' first; negating flips the order, so values 3 and 5 give -1 ascending but
                       ' 1 descending, putting 5 first.
                       Dim rez As Integer = Comparer.Default.Compare(prop.GetValue(a), prop.GetValue(b))
                       Return If(direction = ListSortDirection.Descending, -rez, rez)
                   End Function)
        _PropertySortiranja = prop
        _SmjerSortiranja = direction
        _Sortirano = True
        ' Reset makes bound controls reread the whole list, since any item may have moved.
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub

    Protected Overrides Sub RemoveSortCore()
        _Sortirano = False
        _PropertySortiranja = Nothing
    End Sub

End Class
