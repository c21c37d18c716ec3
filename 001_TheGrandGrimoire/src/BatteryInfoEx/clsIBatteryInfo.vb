Namespace BatteryInfoEx
    ''' <summary>
    ''' Declares a parameterless Boolean check and a parameterless StartSetting call with no result.
    ''' </summary>
    Public Interface clsIBatteryInfo
        Function CheckIsEnableBatteryOptimizations() As Boolean
        Sub StartSetting()
    End Interface
End Namespace
