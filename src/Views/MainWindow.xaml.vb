Namespace Views
    ''' <summary>
    ''' The main window; closing is cancelled when the view model refuses it.
    ''' </summary>
    Partial Public Class MainWindow
        Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs)
            e.Cancel = Not CType(DataContext, ViewModels.MainWindowViewModel).CloseWindow()
        End Sub
    End Class
End Namespace
