' Wraps a partner DataTable so that a bound view is notified when the table is replaced. The
' constructor stores the table without raising any event, and only the property setter raises
' PropertyChanged with the name "TablicaPartneri".
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class GDPR
    Implements INotifyPropertyChanged

    Private _TablicaPartneri As DataTable

    Public Sub New(m_tablica_partneri As DataTable)

        Me._TablicaPartneri = m_tablica_partneri

    End Sub

    Private Function InicijalizirajTablicu() As Byte

        If Not Me._TablicaPartneri.Columns.Contains("GDPR") Then
        Else
        End If

        Return 0

    End Function

    Public Property TablicaPartneri As DataTable
        Get
            Return Me._TablicaPartneri
        End Get

        Set(value As DataTable)
            Me._TablicaPartneri = value

            Me.NotifyPropertyChanged("TablicaPartneri")

        End Set

    End Property

    ' this event is used for dynamics binding , view -> data source
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with whatever name is passed, so callers must supply the exact property
    ''' name for the binding to refresh.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
