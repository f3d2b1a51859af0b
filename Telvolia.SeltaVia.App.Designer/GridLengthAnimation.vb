' Animates a GridLength from From to To, interpolating linearly on the clock's progress and always
' yielding pixel lengths. From and To are dependency properties that the constructor registers
' once, on the first instance, so the shared fields stay Nothing until then.
Imports System.Windows.Media.Animation
Imports System.Windows

Public Class GridLengthAnimation
  Inherits AnimationTimeline

  Public Shared FromProperty As DependencyProperty
  Public Shared ToProperty As DependencyProperty

  Public Property From As GridLength
    Get
      Return CType(GetValue(FromProperty), GridLength)
    End Get
    Set(ByVal value As GridLength)
      SetValue(FromProperty, value)
    End Set
  End Property
  Public Property [To] As GridLength
    Get
      Return CType(GetValue(ToProperty), GridLength)
    End Get
    Set(ByVal value As GridLength)
      SetValue(ToProperty, value)
    End Set
  End Property

#Region "TargetPropertyType"

  Public Overrides ReadOnly Property TargetPropertyType As System.Type
    Get
      Return GetType(GridLength)
    End Get
  End Property

  Protected Overrides Function CreateInstanceCore() As System.Windows.Freezable
    ' Freezable cloning asks for this blank instance before copying values into it.
    Return New GridLengthAnimation()
  End Function

  ''' <summary>
  ''' Solo se require la propiedad CurrentValue
  ''' </summary>
  Public Overrides Function GetCurrentValue(defaultOriginValue As Object, defaultDestinationValue As Object, animationClock As System.Windows.Media.Animation.AnimationClock) As Object
    Dim returnValue As Object
    Dim fromValue As Double
    Dim toValue As Double

    ' Only Value is read and the unit is dropped, so a Star or Auto length counts as pixels; both
    ' default values are ignored.
    fromValue = CType(GetValue(FromProperty), GridLength).Value
    toValue = CType(GetValue(ToProperty), GridLength).Value

    ' Both branches trace one line: From 200, To 50, progress 0.4 gives 0.6*150+50 = 140; From 50,
    ' To 200 gives 0.4*150+50 = 110.
    If fromValue > toValue Then
      returnValue = New GridLength(((1 - animationClock.CurrentProgress.Value) * (fromValue - toValue)) + toValue, GridUnitType.Pixel)
    Else
      returnValue = New GridLength(animationClock.CurrentProgress.Value * (toValue - fromValue) + fromValue, GridUnitType.Pixel)
    End If

    Return returnValue

  End Function

#End Region

  Public Sub New()
    ' Registering one name twice on the same owner throws, so later instances skip this.
    If FromProperty Is Nothing Then
      FromProperty = DependencyProperty.Register("From", GetType(GridLength), GetType(GridLengthAnimation))
    End If
    If ToProperty Is Nothing Then
      ToProperty = DependencyProperty.Register("To", GetType(GridLength), GetType(GridLengthAnimation))
    End If
  End Sub

End Class
