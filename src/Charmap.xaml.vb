' When it loads, the character map window places itself near the bottom-right corner of the
' primary screen.
Imports System.Runtime.InteropServices
Imports System.Windows

Public Class Charmap

    Private Sub Charmap_Loaded(ByVal sender As Object, _
                           ByVal e As System.Windows.RoutedEventArgs) Handles Charmap.Loaded

        ' The margin is 60 units, so a 1920-wide screen with a 300-wide window gives Left 1560.
        Me.Left = SystemParameters.PrimaryScreenWidth - Me.Width - 60
        Me.Top = SystemParameters.PrimaryScreenHeight - Me.Height - 60

    End Sub

End Class
