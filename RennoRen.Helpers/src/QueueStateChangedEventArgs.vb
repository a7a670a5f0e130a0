''' <summary>
''' QueueStateChangedEventArgs beskriver förändringar av ändliga kötillstånd.
''' </summary>
Public Class QueueStateChangedEventArgs
    Inherits CYNORIXFiniteStateChangedEventArgs
    #Region "Datadeklarationer"
    ' Tillstånd
    Public Enum FiniteStateEnum
        ''' <summary>
        ''' Members take implicit values 0 to 4 in declaration order. Inserting or reordering
        ''' members changes their numeric values.
        ''' </summary>
        Unstarted
        Waiting
        Suspended
        Running
        Stopped
    End Enum

    ' Åtgärder på kön
    Public Enum FiniteStateActionEnum
        ''' <summary>
        ''' Value 0 and the default for an unset action. It is allowed in no state of the table
        ''' below.
        ''' </summary>
        None                '<-- Startläge
        StartWait
        SuspendPause
        RunResume
        StopAbort
    End Enum

    'Vilka åtgärder som är tillåtna i vilka kötillstånd buffras i följande instansvariabel
    Private _dicFiniteStateActions As Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())
    #End Region 'Datadeklarationer

    #Region "Funktioner"
    #Region "Publika funktioner"

    ''' <summary>
    ''' Table of allowed actions per state. Unstarted and Stopped allow only StartWait. Waiting and
    ''' Suspended allow RunResume or StopAbort. Running allows StartWait or StopAbort. No state
    ''' allows SuspendPause.
    ''' </summary>
    Public Sub New()
        Dim dicFiniteStateActions As New Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())
        ' Dictionary.Add throws on a duplicate key, so each state may be listed only once.
        dicFiniteStateActions.Add(FiniteStateEnum.Unstarted, {FiniteStateActionEnum.StartWait})
        dicFiniteStateActions.Add(FiniteStateEnum.Waiting, {FiniteStateActionEnum.RunResume, FiniteStateActionEnum.StopAbort})
        dicFiniteStateActions.Add(FiniteStateEnum.Suspended, {FiniteStateActionEnum.RunResume, FiniteStateActionEnum.StopAbort})
        dicFiniteStateActions.Add(FiniteStateEnum.Running, {FiniteStateActionEnum.StartWait, FiniteStateActionEnum.StopAbort})
        dicFiniteStateActions.Add(FiniteStateEnum.Stopped, {FiniteStateActionEnum.StartWait})
        Me.dicFiniteStateActions = dicFiniteStateActions
    End Sub
    #End Region 'Publika funktioner

    #Region "Privata funktioner"
    ''' <summary>
    ''' Förteckning över vilka åtgärder som får utföras i vilka köstillstånd.
    ''' </summary>
    ''' <returns>Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())</returns>
    Private Property dicFiniteStateActions As Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())
        Get
            Return _dicFiniteStateActions
        End Get
        Set(value As Dictionary(Of FiniteStateEnum, FiniteStateActionEnum()))
            _dicFiniteStateActions = value
        End Set
    End Property
    #End Region 'Privata funktioner
    #End Region 'Funktioner

    #Region "Egenskaper"
    ''' <summary>
    ''' Lista med åtgärder som får utföras i varje kötillstånd.
    ''' </summary>
    ''' <returns>Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())</returns>
    Public ReadOnly Property FiniteStateActions As Dictionary(Of FiniteStateEnum, FiniteStateActionEnum())
        Get
            ' Returns this instance's own dictionary, not a copy. A caller that changes it changes
            ' the allowed actions for this instance.
            Return Me.dicFiniteStateActions
        End Get
    End Property
    #End Region 'Egenskaper
End Class
