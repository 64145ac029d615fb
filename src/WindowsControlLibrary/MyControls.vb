Namespace MyControls

    ''' <summary>The group box that frames the window's controls.</summary>
    Public Class YGroupBox
        Inherits GroupBox
    End Class

    ''' <summary>The window's image buttons (确定, 取消).</summary>
    Public Class YNButton
        Inherits Button
    End Class
End Namespace
