Namespace Global.TORTERIO.BLL.Documents
    ''' <summary>
    ''' What a document or a comment is assigned to besides its key.
    ''' </summary>
    Public Enum DocumentAssignType
        Mangel = 1
        _2_wordId = 2
        Hid = 3
    End Enum

    ''' <summary>
    ''' An assignment of a document (T_DOC_ASSIGN), its key an Integer, a String or a Guid.
    ''' </summary>
    Public Class DocumentAssign
        Public Property DocId As Integer
        Public Property AssignType As DocumentAssignType
        Public Property AssignKeyInt As Integer?
        Public Property AssignKeyStr As String
        Public Property AssignKeyUid As Guid?

        ''' <summary>
        ''' The key as the assign type keeps it: a Guid for a defect, else a String.
        ''' </summary>
        Public Shared Function GetKeyValueTyped(assignType As DocumentAssignType, key As Object) As Object
            If assignType = DocumentAssignType.Mangel Then Return If(TypeOf key Is Guid, key, New Guid(key.ToString()))
            Return key.ToString()
        End Function
    End Class
End Namespace
