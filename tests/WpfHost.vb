Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Xunit

' Each test shows a window of its own; one at a time keeps keyboard focus with that window.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts a control the way an application does: in a shown Window on an STA thread, with its
''' template from the library's Themes/Generic.xaml.
''' </summary>
Friend Module WpfHost

    ''' <summary>
    ''' Creates the control on a new STA thread, shows it in a window, runs the test there and
    ''' rethrows what the test threw.
    ''' </summary>
    Public Sub InWindow(Of T As Control)(create As Func(Of T), test As Action(Of T))
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim worker As New Thread(
            Sub()
                Dim host As Window = Nothing
                Try
                    host = New Window With {.Width = 300, .Height = 100}
                    Dim control As T = create()
                    host.Content = control
                    host.Show()
                    Settle()
                    test(control)
                Catch ex As Exception
                    failure = ExceptionDispatchInfo.Capture(ex)
                Finally
                    If host IsNot Nothing Then host.Close()
                    Dispatcher.CurrentDispatcher.InvokeShutdown()
                End Try
            End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        worker.Join()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>
    ''' Lets the dispatcher run the layout, Loaded events and bindings queued so far.
    ''' </summary>
    Public Sub Settle()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.ContextIdle, New Action(Sub() frame.Continue = False))
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Releases a key over the element, as the keyboard would.
    ''' </summary>
    Public Sub PressKey(target As UIElement, key As Input.Key)
        target.RaiseEvent(New Input.KeyEventArgs(Input.Keyboard.PrimaryDevice, PresentationSource.FromVisual(target), 0, key) With {.RoutedEvent = Input.Keyboard.PreviewKeyUpEvent})
    End Sub

    Public Function Part(Of TPart As FrameworkElement)(control As Control, name As String) As TPart
        Return DirectCast(control.Template.FindName(name, control), TPart)
    End Function

End Module
