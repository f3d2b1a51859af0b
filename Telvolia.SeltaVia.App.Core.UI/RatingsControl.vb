
''' <summary>
''' A row of NumberOfStars stars in the preview, of which the first Value are filled. It is redrawn
''' whenever one of its properties changes.
''' </summary>
Public Class RatingsControl
    Inherits UserControl

    ''' <summary>
    ''' Value starts at 0, so a new control shows every star empty. Each of these properties
    ''' registers OnRatingChanged, so any change rebuilds the whole row.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Integer), GetType(RatingsControl),
        New FrameworkPropertyMetadata(0, AddressOf OnRatingChanged))
    ''' <summary>
    ''' Five stars by default. Redraw clamps the count at 0, so a negative count draws no stars
    ''' instead of failing.
    ''' </summary>
    Public Shared ReadOnly NumberOfStarsProperty As DependencyProperty = DependencyProperty.Register("NumberOfStars", GetType(Integer), GetType(RatingsControl),
        New FrameworkPropertyMetadata(5, AddressOf OnRatingChanged))
    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = DependencyProperty.Register("BackgroundColor", GetType(Brush), GetType(RatingsControl),
        New FrameworkPropertyMetadata(Brushes.Transparent, AddressOf OnRatingChanged))
    Public Shared ReadOnly StarForegroundColorProperty As DependencyProperty = DependencyProperty.Register("StarForegroundColor", GetType(Brush), GetType(RatingsControl),
        New FrameworkPropertyMetadata(Brushes.Gold, AddressOf OnRatingChanged))
    Public Shared ReadOnly StarOutlineColorProperty As DependencyProperty = DependencyProperty.Register("StarOutlineColor", GetType(Brush), GetType(RatingsControl),
        New FrameworkPropertyMetadata(Brushes.Gray, AddressOf OnRatingChanged))

    ''' <summary>
    ''' The one panel that holds the stars. Redraw empties and refills its children instead of
    ''' keeping star elements between changes.
    ''' </summary>
    Private ReadOnly _stars As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = _stars
        ' Change callbacks do not fire for default values, so without this call the control would
        ' stay empty until a property is set.
        Redraw()
    End Sub

    Public Property Value As Integer
        Get
            Return CInt(GetValue(ValueProperty))
        End Get
        Set(value As Integer)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property NumberOfStars As Integer
        Get
            Return CInt(GetValue(NumberOfStarsProperty))
        End Get
        Set(value As Integer)
            SetValue(NumberOfStarsProperty, value)
        End Set
    End Property

    Public Property BackgroundColor As Brush
        Get
            Return CType(GetValue(BackgroundColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(BackgroundColorProperty, value)
        End Set
    End Property

    Public Property StarForegroundColor As Brush
        Get
            Return CType(GetValue(StarForegroundColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(StarForegroundColorProperty, value)
        End Set
    End Property

    Public Property StarOutlineColor As Brush
        Get
            Return CType(GetValue(StarOutlineColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(StarOutlineColorProperty, value)
        End Set
    End Property

    Private Shared Sub OnRatingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The callback is shared by all five properties. It casts the owner back to this control
        ' and redraws it.
        CType(d, RatingsControl).Redraw()
    End Sub

    ''' <summary>
    ''' Filled stars use StarForegroundColor, empty ones show only their outline.
    ''' </summary>
    Private Sub Redraw()
        ' Clearing first keeps stars from the previous drawing from piling up.
        _stars.Children.Clear()
        _stars.Background = BackgroundColor
        ' With NumberOfStars 5 and Value 3, stars 1 to 3 are filled and 4 to 5 are outlines. A
        ' Value above the count fills every star; a Value of 0 or less fills none.
        For i As Integer = 1 To Math.Max(NumberOfStars, 0)
            Dim filled As Boolean = i <= Value
            _stars.Children.Add(New TextBlock With {
                .Text = If(filled, "★", "☆"),
                .FontSize = 24,
                .Margin = New Thickness(2),
                .Foreground = If(filled, StarForegroundColor, StarOutlineColor)})
        Next
    End Sub
End Class
