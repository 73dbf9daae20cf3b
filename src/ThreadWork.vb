Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports dotNetRefManager.Utils.FromZRX

Namespace MetroStyleBusyIndicator
    ''' <summary>
    ''' A small busy window on a thread of its own, with its own dispatcher, so it keeps moving
    ''' while the UI thread reads drawings.
    ''' </summary>
    Public Class ThreadWork
        Public Shared m_NeedShow As Boolean
        Private Shared m_Loading As Window

        Public Shared Sub ShowLoading()
            If Not m_NeedShow OrElse m_Loading IsNot Nothing Then Exit Sub
            Dim shown As New ManualResetEvent(False)
            Dim worker As New Thread(
                Sub()
                    Dim panel As New StackPanel With {.Margin = New Thickness(12)}
                    panel.Children.Add(New ProgressBar With {.IsIndeterminate = True, .Height = 14})
                    panel.Children.Add(New TextBlock With {.Text = LoadRes(413, "Loading..."), .Margin = New Thickness(0, 6, 0, 0)})
                    m_Loading = New Window With {.Content = panel, .Width = 220, .SizeToContent = SizeToContent.Height,
                        .WindowStyle = WindowStyle.ToolWindow, .ResizeMode = ResizeMode.NoResize, .Topmost = True,
                        .ShowInTaskbar = False, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
                    m_Loading.Show()
                    shown.Set()
                    Dispatcher.Run()
                End Sub)
            worker.SetApartmentState(ApartmentState.STA)
            worker.IsBackground = True
            worker.Start()
            shown.WaitOne()
        End Sub

        ''' <summary>
        ''' Closes the busy window and ends its thread; does nothing when none is shown.
        ''' </summary>
        Public Shared Sub CloseLoading()
            If m_Loading Is Nothing Then Exit Sub
            Dim loading As Window = m_Loading
            m_Loading = Nothing
            loading.Dispatcher.Invoke(Sub() loading.Close())
            loading.Dispatcher.InvokeShutdown()
        End Sub
    End Class
End Namespace
