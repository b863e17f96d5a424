' Reports how many script processors exist and the global and local script sizes.
Namespace cyneLin.Scripting

    Friend Interface IScriptingCapabilities

        ReadOnly Property ScriptProcessorCount() As Integer

        ReadOnly Property ScriptGlobalSize() As Integer

        ReadOnly Property ScriptLocalSize() As Integer

    End Interface

End Namespace
