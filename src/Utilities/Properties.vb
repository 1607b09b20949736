Namespace Utilities
    ''' <summary>
    ''' Base class of the view models: tells the bindings which property changed.
    ''' </summary>
    Public Class Properties
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
    End Class
End Namespace
