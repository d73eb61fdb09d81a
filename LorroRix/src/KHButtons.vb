Namespace Global.KHButtons

    ''' <summary>
    ''' Button with its image on the left of its text, drawn with the usual button border.
    ''' </summary>
    Public Class BorderedLeftImageButton
        Inherits Button
    End Class

    ''' <summary>
    ''' The same button drawn without border or background, as placed in list column headers.
    ''' </summary>
    Public Class BorderlessLeftImageButton
        Inherits Button

        Public Sub New()
            Me.BorderThickness = New Thickness(0)
            Me.Background = Brushes.Transparent
        End Sub
    End Class

End Namespace
