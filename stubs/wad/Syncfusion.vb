' Stand-in for the third-party Windows Forms package's button appearance enum
' (Syncfusion.Windows.Forms.ButtonAppearance); the package is not served here.

Namespace Syncfusion.Windows.Forms

    ''' <summary>Drawing style of a button. The designers set it as CType(1, ButtonAppearance).</summary>
    Public Enum ButtonAppearance
        Classic = 0
        Office2003 = 1
        Office2007 = 2
        Metro = 3
    End Enum

End Namespace
