Imports System.Net.NetworkInformation
Imports Microsoft.Win32
''' <summary>
''' Turns system network, session and power notifications into a single Status event carrying a
''' State value.
''' </summary>
Public Class clsNetwork
    Implements IDisposable

    ''' <summary>
    ''' None is 0 and is never raised here; each other member matches one notification case below.
    ''' </summary>
    Public Enum State
        None = 0
        [Resume]
        StatusChange
        Suspend
        LogOff
        SystemShutdown
        NetworkConnected
        NetworkDisconnected
    End Enum

#Region "Events"

    ''' <summary>
    ''' Raised from the system notification handlers, so subscribers may receive it on a thread
    ''' other than their own.
    ''' </summary>
    Public Event Status(state As State)

#End Region

    ''' <summary>
    ''' These are Shared events that keep a reference to this instance. It keeps raising Status
    ''' until Dispose removes the handlers.
    ''' </summary>
    Public Sub New()

        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityChanged
        AddHandler SystemEvents.SessionEnding, AddressOf SessionEndingChanged
        AddHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged

    End Sub

    Private Sub NetworkAvailabilityChanged(sender As Object, e As NetworkAvailabilityEventArgs)
        If e.IsAvailable Then
            RaiseEvent Status(State.NetworkConnected)
        Else
            RaiseEvent Status(State.NetworkDisconnected)
        End If
    End Sub

    ''' <summary>
    ''' Only Logoff and SystemShutdown are translated; any other reason raises nothing.
    ''' </summary>
    Public Sub SessionEndingChanged(sender As Object, e As SessionEndingEventArgs)
        If e.Reason = SessionEndReasons.Logoff Then
            RaiseEvent Status(State.LogOff)
        ElseIf e.Reason = SessionEndReasons.SystemShutdown Then
            RaiseEvent Status(State.SystemShutdown)
        End If
    End Sub

    Private Sub PowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        ' PowerModes has just these three values, so each one maps to exactly one State.
        If e.Mode = PowerModes.Resume Then
            RaiseEvent Status(State.Resume)
        ElseIf e.Mode = PowerModes.StatusChange Then
            RaiseEvent Status(State.StatusChange)
        ElseIf e.Mode = PowerModes.Suspend Then
            RaiseEvent Status(State.Suspend)
        End If
    End Sub


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue ensures the handlers are removed only once, however often Dispose is
        ' called.
        If Not Me.disposedValue Then
            If disposing Then
                ' AddressOf on the same method of the same instance matches the delegate added in
                ' the constructor, so RemoveHandler detaches it.
                RemoveHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityChanged
                RemoveHandler SystemEvents.SessionEnding, AddressOf SessionEndingChanged
                RemoveHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged

            End If

            Me.disposedValue = True
        End If
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' There is no finalizer, so the handlers are removed only when Dispose is called.
        Dispose(True)
    End Sub
#End Region


End Class
