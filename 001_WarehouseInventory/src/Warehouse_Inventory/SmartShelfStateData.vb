' Holds a smart shelf's battery percentage and its battery alarm level, both as Short values.
Namespace Warehouse_Inventory
Public Class SmartShelfStateData
    Public Property CurrentBatteryPercentageLevel As Short
    Public Property CurrentBatteryAlarmLevel As Short
End Class
End Namespace
