''' <summary>
''' The class body adds no members or event handlers of its own to this window.
''' </summary>
Public Class EditCmdConfigWindow

End Class
