Namespace T32NIY
''' <summary>
''' Adds nothing to ConversionStep; it serves as NIYConverter10's only step.
''' </summary>
Class ConversionStepNIY
    Inherits ConversionStep


End Class
End Namespace
