' Shows a row of text steps with a percent Value and supplies converters that style each step from
' its item container. Each converter takes the item's ContentPresenter, finds its ItemsControl
' with ItemsControlFromItemContainer, and gets the item's index from the ItemContainerGenerator.
' The progress converters read the step count from the UC_TextProgressBar that is that
' ItemsControl's TemplatedParent, so the items must be rendered inside this control's own
' template. Step i of n covers i/n*100 to (i+1)/n*100 of Value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' A row of text steps (its Items) with a progress Value in percent.
''' </summary>
Public Class UC_TextProgressBar
    ''' <summary>
    ''' Registered as an Integer with default 0; the progress converters compare the step boundaries
    ''' against this number.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Integer), GetType(UC_TextProgressBar), New PropertyMetadata(0))

    Public Property Value As Integer
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Integer)
            SetValue(ValueProperty, value)
        End Set
    End Property
End Class

Public Class UC_TextProgressBar_ConvIsLastItem
    Implements IValueConverter

    ''' <summary>
    ''' True only for the container whose index equals Items.Count - 1; a presenter outside any
    ''' ItemsControl gives False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim Prstr As ContentPresenter = TryCast(value, ContentPresenter)
        Dim itC As ItemsControl = ItemsControl.ItemsControlFromItemContainer(Prstr)

        If itC Is Nothing Then
            Return False
        Else
            Dim Index As Integer = itC.ItemContainerGenerator.IndexFromContainer(Prstr)
            Dim LastIndex As Integer = itC.Items.Count - 1
            Return Index = LastIndex
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' 変換戻しは使用しないため、常にNothingを返します
        Return Nothing
    End Function
End Class

Public Class UC_TextProgressBar_ConvIsProgressed
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        If TypeOf values(0) IsNot ContentPresenter OrElse
                Not TypeOf values(1) Is Integer Then
            Return Visibility.Collapsed
        End If

        ' The parameter is read as text, so it must be given as True or False; True tests the
        ' step's upper boundary instead of its lower one.
        Dim DoPlusOne As Boolean = System.Convert.ToBoolean(parameter.ToString())
        Dim Prstr As ContentPresenter = TryCast(values(0), ContentPresenter)
        Dim ProgressValue As Integer = values(1)

        Dim itC As ItemsControl = ItemsControl.ItemsControlFromItemContainer(Prstr)
        If itC Is Nothing Then
            Return Visibility.Collapsed
        End If
        Dim Index As Integer = itC.ItemContainerGenerator.IndexFromContainer(Prstr)
        If DoPlusOne Then Index += 1

        Dim tb As UC_TextProgressBar = TryCast(itC.TemplatedParent, UC_TextProgressBar)
        ' With 4 steps and Value 60, and no shift, index 2 gives 50 < 60 and is Visible, while
        ' index 3 gives 75 and is Collapsed; with the shift, index 1 reaches 50 and is Visible.
        If CType(Index / tb.Items.Count * 100, Integer) < ProgressValue Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class UC_TextProgressBar_ConvIsActiveItem
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim Prstr As ContentPresenter = TryCast(values(0), ContentPresenter)
        If Not TypeOf values(1) Is Integer Then Return False
        Dim ProgressValue As Integer = values(1)

        Dim itC As ItemsControl = ItemsControl.ItemsControlFromItemContainer(Prstr)
        If itC Is Nothing Then
            Return False
        End If
        Dim tb As UC_TextProgressBar = TryCast(itC.TemplatedParent, UC_TextProgressBar)
        Dim Index As Integer = itC.ItemContainerGenerator.IndexFromContainer(Prstr)
        ' CType rounds the Double, so with 3 steps the boundaries are 0, 33, 67 and 100.
        Dim MinValue As Integer = CType(Index / tb.Items.Count * 100, Integer)
        Dim MaxValue As Integer = CType((Index + 1) / tb.Items.Count * 100, Integer)

        ' Both bounds are strict, so with 4 steps a Value of exactly 50 makes neither step 1 nor
        ' step 2 active, and a Value of 0 activates no step.
        If MinValue < ProgressValue And ProgressValue < MaxValue Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
