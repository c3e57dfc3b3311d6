Namespace Global.DOX.Framework.Core
    ''' <summary>
    ''' The hierarchical id of a DOX element.
    ''' </summary>
    Partial Public Class HID
        Public ReadOnly Property Value As String

        Public Sub New(hid As String)
            Value = hid
        End Sub
    End Class
End Namespace
