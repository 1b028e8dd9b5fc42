''' <summary>
''' Axia GPIO settings of the service.
''' </summary>
Public Class AxiaGPIO
    Public useAxia As Boolean = False
End Class

Public Class AxiaControl
    ''' <summary>
    ''' The two kinds of Axia GPIO port: inputs (GPI) and outputs (GPO).
    ''' </summary>
    Public Enum ControlType
        GPI
        GPO
    End Enum
End Class

Public Class AxiaStatus
    ''' <summary>
    ''' A GPIO pin's state: 'l' (low) or 'h' (high) in the Axia GPI/GPO lines.
    ''' </summary>
    Public Enum Status
        Low
        High
    End Enum
End Class
