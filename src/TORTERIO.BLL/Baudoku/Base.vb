Namespace Global.TORTERIO.BLL.Baudoku
    Public Class Base
        ''' <summary>
        ''' Whether a CAD block is a 360° camera: its name begins with 360KAMERA (in any case).
        ''' </summary>
        Public Shared Function Check360KameraBlockName(blockName As String) As Boolean
            Return blockName.StartsWith("360KAMERA", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
