Imports System.IO.Compression

Namespace Global.TORTERIO.BLL.Documents
    ''' <summary>
    ''' A document: its key (RKV id or HID), category and word, the fields of T_DOC_EXT, the file and its thumbnail.
    ''' </summary>
    Public Class Document
        Private m_Ext As String

        Public Property Id As Integer
        Public Property Key As String
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property DataType As DocumentHelper.DocumentDataType
        Public Property Category As Integer
        Public Property Word As Integer
        ''' <summary>
        ''' The ProvidedName of the document's category: the rights that guard it.
        ''' </summary>
        Public Property ProvidedName As String
        Public Property Name As String
        Public Property Label As String
        Public Property FileSize As Integer
        Public Property SourceFile As String
        Public Property Bezeichnung As String
        Public Property Kurzinfo As String
        Public Property Aktenzeichnung As String
        Public Property EMail1 As String
        Public Property EMail2 As String
        Public Property EMail3 As String
        Public Property Person1 As String
        Public Property Firma As Integer?
        Public Property Schlagwoerter As String
        Public Property Schlagwoerter2 As String
        Public Property DatumVertrag As Date?
        Public Property DatumBegin As Date?
        Public Property DatumEnde As Date?
        Public Property DatumErinnerung As Date?
        Public Property LaufzeitVon As Date?
        Public Property LaufzeitBis As Date?
        Public Property FileCreateDate As Date?
        Public Property FileChangeDate As Date?
        ''' <summary>
        ''' Where the file came to be stored (the web: "Web"), and the key below the document's key it belongs to.
        ''' </summary>
        Public Property DestFile As String
        Public Property Sub_Key_Type As String
        Public Property Sub_Key_Value As String
        Public Property Data As Byte()
        Public Property Thumbnail As Byte()
        ''' <summary>
        ''' Whether the data is stored compressed.
        ''' </summary>
        Friend Compress As Boolean

        ''' <summary>
        ''' The file extension without its leading dot.
        ''' </summary>
        Public Property Ext As String
            Get
                Return m_Ext
            End Get
            Set(value As String)
                m_Ext = value?.TrimStart("."c)
            End Set
        End Property

        Public ReadOnly Property MimeType As String
            Get
                Return MimeMappings.GetMimeType(Ext)
            End Get
        End Property

        ''' <summary>
        ''' Takes the file's bytes; setFileSize takes the size from them; compress stores them compressed (files that
        ''' are compressed already, such as JPEGs, gain nothing from it).
        ''' </summary>
        Public Sub SetNewDocumentData(data As Byte(), setFileSize As Boolean, Optional compress As Boolean = True)
            Me.Data = data
            Me.Compress = compress
            If setFileSize Then FileSize = If(data?.Length, 0)
        End Sub

        ''' <summary>
        ''' The document of its XML (as ToXmlString writes it), Nothing when the text is no such XML.
        ''' </summary>
        Public Shared Function FromXmlString(xml As String) As Document
            Try
                Using reader As New StringReader(xml)
                    Return CType(New Xml.Serialization.XmlSerializer(GetType(Document)).Deserialize(reader), Document)
                End Using
            Catch ex As InvalidOperationException
                Return Nothing
            End Try
        End Function

        Public Function ToXmlString() As String
            Using writer As New StringWriter()
                Call New Xml.Serialization.XmlSerializer(GetType(Document)).Serialize(writer, Me)
                Return writer.ToString()
            End Using
        End Function

        Friend Shared Function Zip(data As Byte()) As Byte()
            Using ms As New MemoryStream()
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    gz.Write(data, 0, data.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Friend Shared Function Unzip(data As Byte()) As Byte()
            Using gz As New GZipStream(New MemoryStream(data), CompressionMode.Decompress), ms As New MemoryStream()
                gz.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace
