Namespace T32NIY
''' <summary>
''' Adds nothing to ConversionStep; all behavior comes from the base class.
''' </summary>
Class ConversionStepLogCopy
    Inherits ConversionStep

End Class
End Namespace
