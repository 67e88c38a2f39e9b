Partial Public Class ucConnectionInfo

    Friend WithEvents LayoutRoot_ConnectionPanel As Global.System.Windows.Controls.Grid

    Friend WithEvents ChildConnectionPanel As Global.System.Windows.Controls.Grid

    Friend WithEvents txtDeviceCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtConnectedCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents Image1 As Global.System.Windows.Controls.Image

    Friend WithEvents txtDisconnectedCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents Image2 As Global.System.Windows.Controls.Image

    Friend WithEvents txtReadyCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtNotReadyCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtBusyCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtIdleCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtTimeCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TimePanel As Global.System.Windows.Controls.Grid

    Friend WithEvents Lcd1 As Global.SyriNor.cuLcdItem

    Friend WithEvents Lcd2 As Global.SyriNor.cuLcdItem

    Friend WithEvents HourLcdGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents LcdPt1 As Global.System.Windows.Controls.Image

    Friend WithEvents Lcd3 As Global.SyriNor.cuLcdItem

    Friend WithEvents Lcd4 As Global.SyriNor.cuLcdItem

    Friend WithEvents LcdPt2 As Global.System.Windows.Controls.Image

    Friend WithEvents Lcd5 As Global.SyriNor.cuLcdItem

    Friend WithEvents Lcd6 As Global.SyriNor.cuLcdItem

    Friend WithEvents txtFrequencyCaption As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtWaveForm As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtFrequency As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BatteryHistory As Global.System.Windows.Controls.Grid

    Friend WithEvents imgBatteryHistory1 As Global.System.Windows.Controls.Image

    Friend WithEvents imgBatteryHistory2 As Global.System.Windows.Controls.Image

    Friend WithEvents btnSetup As Global.System.Windows.Controls.Button

    Friend WithEvents BatteryGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents ProtectedGrid1 As Global.System.Windows.Controls.Grid

    Friend WithEvents txtStateCounter1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents txtStateCounter2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents ProcessingGrid1 As Global.System.Windows.Controls.Grid

    Friend WithEvents txtProcessing1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents ProcessingGrid2 As Global.System.Windows.Controls.Grid

    Friend WithEvents txtProcessing2 As Global.System.Windows.Controls.TextBlock
End Class
