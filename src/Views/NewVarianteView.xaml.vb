Namespace Views
    ''' <summary>
    ''' Dialog to choose a scenario; it closes when its view model asks.
    ''' </summary>
    Partial Public Class NewVarianteView
        Public WriteOnly Property CambiaDatacotext As ViewModels.NewVarianteViewModel
            Set(value As ViewModels.NewVarianteViewModel)
                DataContext = value
                AddHandler value.Cerrar, Sub(sender, e) Close()
            End Set
        End Property
    End Class
End Namespace
