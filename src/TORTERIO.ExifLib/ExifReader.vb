Imports System.Globalization

Namespace Global.TORTERIO.ExifLib
    ''' <summary>
    ''' Reads the EXIF data of a JPEG (APP1 segment "Exif", a TIFF structure).
    ''' </summary>
    Public Class ExifReader
        Private Const ExifIfdPointer As Integer = &H8769
        Private Const DateTimeOriginal As Integer = &H9003

        ''' <summary>
        ''' When the picture was taken (EXIF DateTimeOriginal); Nothing when the JPEG does not say.
        ''' </summary>
        Public Shared Function GetImageDate(stream As Stream) As Date?
            Dim r As New BinaryReader(stream)
            If stream.Length < 4 OrElse r.ReadByte() <> &HFF OrElse r.ReadByte() <> &HD8 Then Return Nothing
            While stream.Position + 4 <= stream.Length
                Dim marker = r.ReadUInt16()
                ' each segment: FF xx, length (big-endian, with itself); scan data (DA) and end (D9) carry no EXIF
                If (marker And &HFF) <> &HFF OrElse (marker >> 8) = &HDA OrElse (marker >> 8) = &HD9 Then Return Nothing
                Dim segment = r.ReadBytes((CInt(r.ReadByte()) << 8 Or r.ReadByte()) - 2)
                If (marker >> 8) = &HE1 AndAlso segment.Length > 14 AndAlso Text.Encoding.ASCII.GetString(segment, 0, 6) = "Exif" & vbNullChar & vbNullChar Then
                    Return ReadDateTimeOriginal(segment, 6)
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' DateTimeOriginal ("yyyy:MM:dd HH:mm:ss") of the TIFF structure at start: IFD0 -> Exif IFD -> tag 0x9003.
        ''' </summary>
        Private Shared Function ReadDateTimeOriginal(b As Byte(), start As Integer) As Date?
            Dim little = b(start) = AscW("I"c)
            Dim read = Function(pos As Integer, size As Integer) As Integer
                           Dim v = 0
                           For i = 0 To size - 1
                               v = v Or CInt(b(start + pos + If(little, i, size - 1 - i))) << (8 * i)
                           Next
                           Return v
                       End Function
            Dim find = Function(ifd As Integer, tag As Integer) As Integer
                           For e = ifd + 2 To ifd + 2 + 12 * (read(ifd, 2) - 1) Step 12
                               If read(e, 2) = tag Then Return read(e + 8, 4)
                           Next
                           Return -1
                       End Function
            Try
                Dim exifIfd = find(read(4, 4), ExifIfdPointer)
                If exifIfd < 0 Then Return Nothing
                Dim offset = find(exifIfd, DateTimeOriginal)
                Dim d As Date
                If offset >= 0 AndAlso Date.TryParseExact(Text.Encoding.ASCII.GetString(b, start + offset, 19), "yyyy:MM:dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Catch ex As IndexOutOfRangeException
            Catch ex As ArgumentOutOfRangeException
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
