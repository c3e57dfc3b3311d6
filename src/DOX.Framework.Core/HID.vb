Namespace Global.DOX.Framework.Core
    Public Class HID
        ''' <summary>
        ''' Widening, so a HID turns into its Value text implicitly wherever a String is expected.
        ''' </summary>
        Public Shared Widening Operator CType(hid As HID) As String
            Return hid.Value
        End Operator

        Public ReadOnly Property Value As String

        Public Sub New(hid As String)
            Value = hid
        End Sub
    End Class
End Namespace
