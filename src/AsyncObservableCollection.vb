''' <summary>
''' An ObservableCollection that raises its events on the SynchronizationContext that was current
''' when it was made, so a list filled from a worker thread tells the thread that owns it.
''' </summary>
Public Class AsyncObservableCollection(Of T)
    Inherits System.Collections.ObjectModel.ObservableCollection(Of T)

    Private ReadOnly m_Context As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

    Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseOnContext(Sub() MyBase.OnCollectionChanged(e))
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseOnContext(Sub() MyBase.OnPropertyChanged(e))
    End Sub

    Private Sub RaiseOnContext(raise As Action)
        ' Without a context, or already on it, the event is raised directly.
        If m_Context Is Nothing OrElse System.Threading.SynchronizationContext.Current Is m_Context Then
            raise()
        Else
            m_Context.Send(Sub(state) raise(), Nothing)
        End If
    End Sub
End Class
