''' <summary>
''' Callback signatures for plain, coloured, error and warning text messages.
''' </summary>
Delegate Sub pMsg(ByVal Text As String)
Delegate Sub pColor(ByVal Texto As String, ByVal col As System.ConsoleColor)
Delegate Sub PError(ByVal Text As String)
Delegate Sub PWarn(ByVal Text As String)
