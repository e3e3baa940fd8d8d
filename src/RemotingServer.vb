''' <summary>
''' Keeps server status, start time and processing state in shared fields of a class that cannot be
''' instantiated. RemotingServerMethods, a MarshalByRefObject, exposes these fields read-only, so
''' callers reaching it through a proxy see the values the host process last set through these
''' setters.
''' </summary>
Public MustInherit Class RemotingServerData
    Private Shared _status As String
    Public Shared Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    Private Shared _startTime As Date
    Public Shared Property StartTime() As Date
        Get
            Return _startTime
        End Get
        Set(ByVal value As Date)
            _startTime = value
        End Set
    End Property

    Private Shared _isProcessing As String
    Public Shared Property IsProcessing() As String
        Get
            Return _isProcessing
        End Get
        Set(ByVal value As String)
            _isProcessing = value
        End Set
    End Property
End Class

Public Class RemotingServerMethods
    Inherits MarshalByRefObject

    Public Event Notify(ByVal message As String)

    Public ReadOnly Property Status() As String
        Get
            Return RemotingServerData.Status
        End Get
    End Property

    Public ReadOnly Property StartTime() As Date
        Get
            Return RemotingServerData.StartTime
        End Get
    End Property

    Public ReadOnly Property IsProcessing() As String
        Get
            Return RemotingServerData.IsProcessing
        End Get
    End Property

    ''' <summary>
    ''' Callers use this to send a message to the host, which receives it as the Notify event. When
    ''' no handler is attached, RaiseEvent does nothing.
    ''' </summary>
    Public Sub NotifyServer(ByVal message As String)
        RaiseEvent Notify(message)
    End Sub
End Class
