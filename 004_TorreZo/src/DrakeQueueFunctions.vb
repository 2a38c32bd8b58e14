''' <summary>
''' Built-in handler for steps whose Classe is "DRAKE". No DRAKE operation is known, so it has
''' only what QueueFunctionTpl gives; a step naming an operation here ends with -1 from CallFunction.
''' </summary>
Public Class DrakeQueueFunctions
    Inherits QueueFunctionTpl
End Class
