''' <summary>
''' Trace levels of the plug-in's own, compared with ObjSettings.ErrorLevel.
''' </summary>
Friend Enum DebugLevel
    ' Errors raised while handling a game event, such as building an item's description.
    EventErrors = TraceLevel.Error
End Enum
