' Hooks for shutdown, synchronisation, resetting to defaults and queueing status commands.
Namespace cyneLin
Interface IAppSupportObject

    Sub Shutdown()

    Sub Synchronize()

    Sub ResetToDefaults()

    Sub QueueStatusCommands()

End Interface


End Namespace
