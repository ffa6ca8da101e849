Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Visibility
Imports Xunit

''' <summary>
''' Tests the control's step converters against real item containers produced by laying out the
''' control, not hand-built inputs.
''' </summary>
Public Class UC_TextProgressBar_Tests
    ' On an STA thread: lays out four steps at Value, converts each step's presenter with the Value.
    Private Shared Function ConvertSteps(value As Integer, conv As Func(Of Object, Object, Object)) As Object()
        ' The lambda fills these captured locals, so the caller can read its result or rethrow its
        ' exception after the thread ends.
        Dim result As Object() = Nothing, failure As Exception = Nothing
        Dim sta As New Thread(
            Sub()
                Try
                    Dim bar As New UC_TextProgressBar With {.Value = value, .ItemsSource = {"A", "B", "C", "D"}}
                    ' Measure and Arrange run layout, which creates the item containers that
                    ' ContainerFromIndex returns.
                    bar.Measure(New Size(400, 50))
                    bar.Arrange(New Rect(0, 0, 400, 50))
                    ' Assumes the control's first visual child is the inner ItemsControl; if it is
                    ' not, the exception comes back through the rethrow below.
                    Dim inner As ItemsControl = Media.VisualTreeHelper.GetChild(bar, 0)
                    result = Enumerable.Range(0, 4).Select(Function(i) conv(inner.ItemContainerGenerator.ContainerFromIndex(i), bar.Value)).ToArray()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ' WPF elements must be created and used on an STA thread.
        sta.SetApartmentState(ApartmentState.STA)
        sta.Start()
        ' Join makes sure result or failure is set before either is read.
        sta.Join()
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    <Fact>
    Public Sub MarkersAndSegmentsShowDoneSteps()
        Dim conv As New UC_TextProgressBar_ConvIsProgressed()
        ' At Value 60 the expected results treat steps 0–1 as done and step 2 as in progress; the
        ' "False" parameter also shows the current step, while "True" does not.
        Assert.Equal({Visible, Visible, Visible, Collapsed}, ConvertSteps(60, Function(p, v) conv.Convert({p, v}, Nothing, "False", Nothing)))
        Assert.Equal({Visible, Visible, Collapsed, Collapsed}, ConvertSteps(60, Function(p, v) conv.Convert({p, v}, Nothing, "True", Nothing)))
    End Sub

    <Fact>
    Public Sub OnlyTheStepInProgressIsActive()
        Dim conv As New UC_TextProgressBar_ConvIsActiveItem()
        Assert.Equal({False, False, True, False}, ConvertSteps(60, Function(p, v) conv.Convert({p, v}, Nothing, Nothing, Nothing)))
        Assert.DoesNotContain(True, ConvertSteps(25, Function(p, v) conv.Convert({p, v}, Nothing, Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub OnlyTheLastStepIsLast()
        Dim conv As New UC_TextProgressBar_ConvIsLastItem()
        ' This converter takes the presenter alone rather than a presenter and Value array.
        Assert.Equal({False, False, False, True}, ConvertSteps(60, Function(p, v) conv.Convert(p, Nothing, Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub UnboundInputsGiveCollapsedOrFalse()
        Dim unset = DependencyProperty.UnsetValue
        ' The lambdas ignore the generated containers; only item 0's result is checked.
        Assert.Equal(Collapsed, ConvertSteps(0, Function(p, v) New UC_TextProgressBar_ConvIsProgressed().Convert({unset, unset}, Nothing, "False", Nothing))(0))
        Assert.False(ConvertSteps(0, Function(p, v) New UC_TextProgressBar_ConvIsActiveItem().Convert({p, unset}, Nothing, Nothing, Nothing))(0))
        ' A ContentPresenter that is not in any ItemsControl is expected to count as not last.
        Assert.False(ConvertSteps(0, Function(p, v) New UC_TextProgressBar_ConvIsLastItem().Convert(New ContentPresenter(), Nothing, Nothing, Nothing))(0))
    End Sub
End Class
