' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the device's soft keyboard (a device part):
' there is no soft keyboard here, so Enabled only keeps whether it should be shown.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class

End Namespace
