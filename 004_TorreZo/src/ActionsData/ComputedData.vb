Namespace ActionsData
''' <summary>
''' Holder for data computed while a request runs; no step reads or writes it yet.
''' </summary>
Public Class ComputedData
End Class
End Namespace
