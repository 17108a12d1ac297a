Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls

Class MainWindow

    ''' <summary>
    ''' The date control's picker exists once the window has loaded, so the blackout range is
    ''' added here: stepping from March 1 skips March 2 to 4.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        DateBox.AddBlackoutDates(New List(Of CalendarDateRange) From {New CalendarDateRange(New Date(2026, 3, 2), New Date(2026, 3, 4))})
    End Sub

End Class
