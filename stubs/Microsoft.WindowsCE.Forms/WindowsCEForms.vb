' Stand-in for the Compact Framework's Microsoft.WindowsCE.Forms, which only exists on Windows CE.
' It holds just the members that ADP600 uses: the soft keyboard (InputPanel, which has no keyboard
' to show here, so it only keeps its Enabled state) and the LogFont weight and quality values that
' ADP600's CreateFont takes.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Inherits System.ComponentModel.Component

        Public Property Enabled As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub
    End Class

    Public Enum LogFontWeight
        Normal = 400
        Regular = 400
        Bold = 700
    End Enum

    Public Enum LogFontQuality
        ClearType = 5
    End Enum

End Namespace
