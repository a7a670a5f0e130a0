Option Strict On
Option Explicit On

Namespace LogService

    ''' <summary>
    ''' Client proxy for ILogService; the endpoint comes from the application configuration.
    ''' </summary>
    Partial Public Class LogServiceClient
        Inherits System.ServiceModel.ClientBase(Of LogService.ILogService)
        Implements LogService.ILogService

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Hands all six arguments unchanged to the channel and returns its answer, so a channel
        ''' that cannot be reached surfaces as an exception from this call.
        ''' </summary>
        Public Function Log(ByVal password As String, ByVal customerNumber As String, ByVal clientNumber As Integer, ByVal versionNumber As String, ByVal serviceType As ServiceType, ByVal message As String) As Boolean Implements LogService.ILogService.Log
            Return MyBase.Channel.Log(password, customerNumber, clientNumber, versionNumber, serviceType, message)
        End Function
    End Class

End Namespace
