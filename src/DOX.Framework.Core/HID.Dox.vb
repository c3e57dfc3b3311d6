Namespace Global.DOX.Framework.Core
    Partial Public Class HID
        Public Shared Widening Operator CType(hid As HID) As String
            Return hid.Value
        End Operator
    End Class
End Namespace
