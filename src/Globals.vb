''' <summary>
''' Keeps one shared database data object for the program and checks its connection on every read of
''' KHD, replacing it when it is no longer usable. Callers get Nothing when no open connection can
''' be had. The class also hides the minimize or maximize box of a WPF window by clearing the
''' matching bit in its native window style.
''' </summary>
Class Globals
    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal prmlngWindowHandle As Integer, ByVal prmlngIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const GWL_Style As Integer = (-16)
    ''' <summary>
    ''' This is the cached instance returned by KHD to every caller. It is set to Nothing whenever a
    ''' check finds it unusable, so that a fresh one is built further down.
    ''' </summary>
    Private Shared moKHD As EvlavelData.KHData
    Shared ReadOnly Property KHD() As EvlavelData.KHData
        Get
            'check for fault cleanup
            If moKHD IsNot Nothing Then
                ' Three checks run in turn, each only if the earlier ones kept the object:
                ' ConnectionIsOpen being false, then EvlavelConnection being Nothing, then its
                ' State not being Open. The State test reads EvlavelConnection, so it depends on
                ' the Nothing test running before it.
                If (Not moKHD.ConnectionIsOpen) Then
                    'connection was closed cleanly
                    'close it down
                    Try
                        ' Close and Dispose each have their own empty Try, so a failure in Close
                        ' still lets Dispose run, and neither failure stops the object from being
                        ' dropped.
                        moKHD.CloseConnection()
                    Catch
                    End Try
                    Try
                        moKHD.Dispose()
                    Catch
                    End Try
                    moKHD = Nothing
                End If
                'check for fault cleanup
                If (moKHD IsNot Nothing) Then
                    If moKHD.EvlavelConnection Is Nothing Then
                        'connection is broken
                        'close it down
                        Try
                            moKHD.CloseConnection()
                        Catch
                        End Try
                        Try
                            moKHD.Dispose()
                        Catch
                        End Try
                        moKHD = Nothing
                    End If
                End If
                'check for fault cleanup
                If (moKHD IsNot Nothing) Then
                    If moKHD.EvlavelConnection.State <> ConnectionState.Open Then
                        'connection is broken
                        'close it down
                        Try
                            moKHD.CloseConnection()
                        Catch
                        End Try
                        Try
                            moKHD.Dispose()
                        Catch
                        End Try
                        moKHD = Nothing
                    End If
                End If
            End If
            ' A non-Nothing object is returned here only after it passed all three checks.
            If moKHD IsNot Nothing Then
                Return moKHD
            End If
            ' If the constructor fails, moKHD stays Nothing and the check below handles that case.
            Try
                moKHD = New EvlavelData.KHData()
            Catch
            End Try
            ' Callers must handle a Nothing result. A new object is not kept if it has no
            ' connection object.
            If moKHD Is Nothing OrElse moKHD.EvlavelConnection Is Nothing Then
                'connection is broken
                'close it down
                Try
                    moKHD.CloseConnection()
                Catch
                End Try
                Try
                    moKHD.Dispose()
                Catch
                End Try
                moKHD = Nothing
                'return nothing - inablility to connect
                'to the database is fatal
                Return Nothing
            Else
                ' A new object is kept only when its connection reports Open, so the next read
                ' returns it from the cache.
                If moKHD.EvlavelConnection.State <> ConnectionState.Open Then
                    'connection is broken
                    'close it down
                    Try
                        moKHD.CloseConnection()
                    Catch
                    End Try
                    Try
                        moKHD.Dispose()
                    Catch
                    End Try
                    moKHD = Nothing
                    'return nothing - inablility to connect
                    'to the database is fatal
                    Return Nothing
                Else
                    Return moKHD
                End If
            End If
        End Get
    End Property

    Public Shared Sub DisableMinimizeButton(oWin As System.Windows.Window)
        Dim h As IntPtr
        ' Disables the minimize button
        'hide minimize button 
        h = (New System.Windows.Interop.WindowInteropHelper(oWin)).Handle
        Dim i As Integer
        i = GetWindowLong(h, GWL_Style)
        ' Setting the bit with Or and then subtracting it always clears it. For a style of
        ' &H20000, Or gives &H20000 and the subtraction gives 0; for 0, Or gives &H20000 and the
        ' subtraction again gives 0.
        i = i Or WS_MINIMIZEBOX
        i = i - WS_MINIMIZEBOX
        ' The changed style is written back into the same slot that GWL_Style (-16) selected for
        ' the read.
        SetWindowLong(h, GWL_Style, i)
    End Sub
    Public Shared Sub DisableMaximizeButton(oWin As System.Windows.Window)
        Dim h As IntPtr
        ' Disables the maximize button
        'hide maximize button 
        h = (New System.Windows.Interop.WindowInteropHelper(oWin)).Handle
        Dim i As Integer
        i = GetWindowLong(h, GWL_Style)
        ' This uses the same Or-then-subtract clearing as the minimize case, here for the &H10000
        ' bit.
        i = i Or WS_MAXIMIZEBOX
        i = i - WS_MAXIMIZEBOX
        SetWindowLong(h, GWL_Style, i)
    End Sub
End Class
