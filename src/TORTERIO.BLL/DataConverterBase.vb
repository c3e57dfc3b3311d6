Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' A converter of stored field values to the text shown, reading the database; a type table field names one by its
    ''' type name (TORTERIO_DOX.TYPE_TABLE_FIELDS.LISTVALUE_CONVERTER_TYPE), and it implements IValueConverter.
    ''' </summary>
    Public MustInherit Class DataConverterBase
        Public Property Ds As TORTERIODataSource
    End Class

    ''' <summary>
    ''' Shows a personnel number as the person's name (T_FMS_Person.IDENT); an unknown one as it is.
    ''' </summary>
    Public Class PersonNameConverter
        Inherits DataConverterBase
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim name = Ds.GetValue("select IDENT from T_FMS_Person where PNR = @pnr", Ds.GetNewParameter("@pnr", value))
            Return If(name Is Nothing OrElse IsDBNull(name), value, name)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
